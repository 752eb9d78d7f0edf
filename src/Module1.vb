' Computes an account's balance and a product's stock quantity as of a given date from an ADODB
' database, plus two small lookups. Both balance functions take the year start from the company
' table's yearfrom field, falling back to 1 April. They then add totals of transactions from that
' start to the day before the date onto stored opening figures. ReturnBalance opens and closes its
' own connection from jkconStr, while ReturnOpeningStock runs on the caller's connection but reads
' the company row through G_Con, which must already be open. Each public function runs under On
' Error Resume Next, so errors are skipped rather than raised.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Module Module1
    ''' <summary>
    ''' Shared connection used by ReturnOpeningStock for the company row and by DecimalUpto24Num for
    ''' the parameter row; neither opens it, so it must be open before either is called.
    ''' </summary>
    Public G_Con As ADODB.Connection
    ''' <summary>
    ''' Connection string for the connection ReturnBalance opens on each call; when it is empty,
    ''' OpenMarqueeConnection returns Nothing and ReturnBalance returns 0.
    ''' </summary>
    Public jkconStr As String

    Public jkRichTextBox As System.Windows.Forms.RichTextBox
    Public jkpath As String
    Public jkLoginOperator As String
    Public ActiveExpiryMarquee As ExpiryMarquee

    ''' <summary>
    ''' Finds a column by name in an open recordset and hands back its value in the current row. It
    ''' returns False, with value set to Nothing, when the recordset is Nothing, is not open, or has
    ''' no such column. A column that is present but holds DBNull still returns True with DBNull, so
    ''' callers can tell a missing column from a null one.
    ''' </summary>
    Private Function TryGetFieldValue(ByVal rs As ADODB.Recordset, ByVal fieldName As String, ByRef value As Object) As Boolean
        Dim i As Integer

        ' Cleared first so that every False path leaves value as Nothing rather than whatever the
        ' caller passed in.
        value = Nothing
        If rs Is Nothing Then Return False
        If rs.State <> ADODB.ObjectStateEnum.adStateOpen Then Return False

        ' Names are compared without regard to case and the scan stops at the first match, so
        ' "YearFrom" finds a yearfrom column.
        For i = 0 To rs.Fields.Count - 1
            If String.Equals(rs.Fields(i).Name, fieldName, StringComparison.OrdinalIgnoreCase) Then
                value = rs.Fields(i).Value
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Reads a field as Double, returning defaultValue (0 unless given) when the column is absent,
    ''' null or not numeric; for example, a value of "12.5" yields 12.5, while "n/a" yields the
    ''' default.
    ''' </summary>
    Private Function GetNumericFieldValue(ByVal rs As ADODB.Recordset, ByVal fieldName As String, Optional ByVal defaultValue As Double = 0.0) As Double
        Dim fieldValue As Object = Nothing

        If Not TryGetFieldValue(rs, fieldName, fieldValue) Then Return defaultValue
        If fieldValue Is Nothing OrElse IsDBNull(fieldValue) Then Return defaultValue
        If Not IsNumeric(fieldValue) Then Return defaultValue

        Return CDbl(fieldValue)
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetNumericFieldValue for dates: fallbackValue comes back for an
    ''' absent, null or non-date value, and anything else is converted with CDate.
    ''' </summary>
    Private Function GetDateFieldValue(ByVal rs As ADODB.Recordset, ByVal fieldName As String, ByVal fallbackValue As Date) As Date
        Dim fieldValue As Object = Nothing

        If Not TryGetFieldValue(rs, fieldName, fieldValue) Then Return fallbackValue
        If fieldValue Is Nothing OrElse IsDBNull(fieldValue) Then Return fallbackValue
        If Not IsDate(fieldValue) Then Return fallbackValue

        Return CDate(fieldValue)
    End Function

    ''' <summary>
    ''' Works out the financial year start for referenceDate. The fallback is 1 April of the
    ''' reference year from April onward, and 1 April of the prior year before April: 10 Apr 2025
    ''' gives 1 Apr 2025, and 15 Feb 2025 gives 1 Apr 2024. A yearfrom value in the recordset's
    ''' current row overrides the fallback.
    ''' </summary>
    Private Function GetFinancialYearStart(ByVal rs As ADODB.Recordset, ByVal referenceDate As Date) As Date
        Dim fallbackValue As Date

        If referenceDate.Month >= 4 Then
            fallbackValue = New Date(referenceDate.Year, 4, 1)
        Else
            fallbackValue = New Date(referenceDate.Year - 1, 4, 1)
        End If

        ' The stored yearfrom wins whenever it is present and a valid date, even when it does not
        ' fall on 1 April.
        Return GetDateFieldValue(rs, "yearfrom", fallbackValue)
    End Function

    ''' <summary>
    ''' Turns a comma-separated batch list into items for an SQL IN clause. Quoted entries keep
    ''' their text, unquoted entries that look like numbers stay bare, and the rest are wrapped in
    ''' single quotes with inner quotes doubled. Traced: 12, AB'1, "X,Y" becomes 12,'AB''1','X,Y',
    ''' because the comma inside the double quotes does not split the entry. An empty input returns
    ''' an empty string.
    ''' </summary>
    Private Function BuildBatchList(ByVal batchList As String) As String
        Dim items As New System.Collections.Generic.List(Of String)
        Dim i As Integer = 0
        Dim n As Integer = batchList.Length
        Dim nextComma As Integer

        ' Each pass consumes one entry plus its trailing comma. Leading whitespace is skipped
        ' first, and whitespace that runs to the end ends the loop without adding an entry.
        Do While i < n
            Do While i < n AndAlso Char.IsWhiteSpace(batchList(i))
                i += 1
            Loop
            If i >= n Then Exit Do
            Dim c As Char = batchList(i)
            ' An entry that opens with a single or double quote runs to the matching quote, so
            ' commas and spaces inside it are kept.
            If c = "'"c OrElse c = """"c Then
                Dim sb As New System.Text.StringBuilder()
                i += 1
                Do While i < n
                    If batchList(i) = c Then
                        ' A doubled quote character inside a quoted entry stands for one literal
                        ' quote, so 'AB''C' collects AB'C. Any other character, including the
                        ' other kind of quote, is copied as is.
                        If i + 1 < n AndAlso batchList(i + 1) = c Then
                            sb.Append(c)
                            i += 2
                        Else
                            i += 1
                            Exit Do
                        End If
                    Else
                        sb.Append(batchList(i))
                        i += 1
                    End If
                Loop
                ' Whatever quote style the input used, the output item is single-quoted with inner
                ' single quotes doubled, so "A'B" comes out as 'A''B'.
                items.Add("'" & sb.ToString().Replace("'", "''") & "'")
                ' Text between the closing quote and the next comma is not collected, so "A"x,2
                ' yields 'A' and 2.
                nextComma = batchList.IndexOf(","c, i)
            Else
                nextComma = batchList.IndexOf(","c, i)
                ' An unquoted entry runs to the next comma or to the end of the string, and
                ' surrounding spaces are trimmed.
                Dim raw As String = If(nextComma < 0, batchList.Substring(i), batchList.Substring(i, nextComma - i)).Trim()
                ' Only an optional sign, digits and an optional fraction with digits stay bare: -3
                ' and 4.50 pass, while 1e5, .5 and 12A are quoted as text.
                If System.Text.RegularExpressions.Regex.IsMatch(raw, "^[+-]?\d+(\.\d+)?$") Then
                    items.Add(raw)
                Else
                    ' An empty entry, such as the one between two adjacent commas, is quoted as
                    ' ''.
                    items.Add("'" & raw.Replace("'", "''") & "'")
                End If
            End If
            ' With no comma left, the index jumps to the end, so a trailing comma adds no empty
            ' entry.
            i = If(nextComma < 0, n, nextComma + 1)
        Loop

        ' Items are joined with bare commas, ready to sit inside the IN ( ) that
        ' ReturnOpeningStock builds.
        Return String.Join(",", items.ToArray())
    End Function

    ''' <summary>
    ''' Opens a fresh connection from jkconStr and returns it, or returns Nothing when the string is
    ''' empty or the open does not succeed. The caller owns the returned connection; ReturnBalance
    ''' closes it.
    ''' </summary>
    Private Function OpenMarqueeConnection() As ADODB.Connection
        On Error Resume Next

        If jkconStr = "" Then
            OpenMarqueeConnection = Nothing
            Exit Function
        End If

        Dim Con As New ADODB.Connection
        Con.ConnectionString = jkconStr
        Con.Open()
        ' On Error Resume Next skips any exception from Open, so this State check is what detects
        ' a failed open.
        If Con.State <> ADODB.ObjectStateEnum.adStateOpen Then
            OpenMarqueeConnection = Nothing
            Exit Function
        End If

        OpenMarqueeConnection = Con
    End Function

    ''' <summary>
    ''' Returns the balance of account acc at the start of cdtt: the party's dropening minus
    ''' cropening, plus this year's postings up to the day before cdtt. Party-level trade totals
    ''' apply only to account types 1 and 2, and account codes 2, 3, 4, 6 and 7 add company-wide
    ''' totals. Money, voucher, journal, footer and mjournal postings apply to every account. It
    ''' returns 0 when there is no connection, party row or company table, so callers cannot tell
    ''' those cases from a real zero.
    ''' </summary>
    Public Function ReturnBalance(ByVal acc As Integer, ByVal cdtt As Date)
        ' A failed query or field read is skipped, so its total stays at zero instead of stopping
        ' the function.
        On Error Resume Next
        Dim Rs As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset
        Dim rs10 As New ADODB.Recordset
        Dim rs11 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rs13 As New ADODB.Recordset
        Dim rs14 As New ADODB.Recordset
        Dim rs15 As New ADODB.Recordset
        Dim rs16 As New ADODB.Recordset
        Dim rs17 As New ADODB.Recordset
        Dim rs18 As New ADODB.Recordset
        Dim rs19 As New ADODB.Recordset
        Dim rs20 As New ADODB.Recordset
        Dim rs21 As New ADODB.Recordset
        Dim rs22 As New ADODB.Recordset
        Dim rs23 As New ADODB.Recordset
        Dim rstemp As New ADODB.Recordset
        Dim ypp As Date
        Dim ypp2 As Date
        Dim byear As Double
        Dim pym As Double
        Dim rcs As Double
        Dim pcs As Double
        Dim pym1 As Double
        Dim pym2 As Double
        Dim pym3 As Double
        Dim pym4 As Double
        Dim pym5 As Double
        Dim pym6 As Double
        Dim dropening As Double
        Dim purreturn As Double
        Dim salereturn As Double
        Dim purreturn1 As Double
        Dim cropening As Double = 0
        Dim JKcon As ADODB.Connection
        Dim mtot As Double
        Dim mtot1 As Double
        Dim mtot2 As Double
        Dim mtot3 As Double
        Dim mtot6 As Double
        Dim mtot8 As Double
        Dim mtot9 As Double
        Dim mtot10 As Double
        Dim mtot11 As Double
        Dim mtot12 As Double
        Dim jkbalance As Double
        cropening = 0
        pcs = 0
        rcs = 0
        pym = 0
        pym1 = 0
        pym2 = 0
        pym3 = 0
        pym4 = 0
        pym5 = 0
        pym6 = 0
        mtot = 0
        mtot1 = 0
        mtot3 = 0
        mtot2 = 0
        mtot6 = 0
        mtot8 = 0
        mtot9 = 0
        mtot10 = 0
        mtot11 = 0
        mtot12 = 0
        ' Each call opens its own connection rather than using G_Con; a Nothing result means no
        ' connection could be made.
        JKcon = OpenMarqueeConnection()
        If JKcon Is Nothing Then Return 0
        Dim typt As Long
        ' acc is an Integer, so it is concatenated as a bare number; the static cursor lets EOF
        ' show whether the party exists.
        rs19.Open("select * from party where pcode =" & acc, JKcon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs19.State <> ADODB.ObjectStateEnum.adStateOpen Then JKcon.Close() : Return 0
        ' An unknown account code yields a balance of 0, after the recordset and connection are
        ' released.
        If rs19.EOF Then
            If rs19.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs19.Close()
            End If
            JKcon.Close()
            Return 0
        End If
        ' accounttype is read as Double and narrowed to Long. A missing or null value becomes 0,
        ' which skips the party-level totals further down.
        typt = GetNumericFieldValue(rs19, "accounttype")
        ' Transactions are counted through the day before cdtt, so postings dated cdtt itself are
        ' excluded: for a cdtt of 10 Apr 2024, the range ends on 9 Apr 2024.
        ypp = cdtt.AddDays(-1)
        dropening = GetNumericFieldValue(rs19, "dropening")
        cropening = GetNumericFieldValue(rs19, "cropening")
        ' A missing opening column counts as 0. dropening 500 with no cropening gives byear 500,
        ' and dropening 200 with cropening 350 gives -150.
        byear = dropening - cropening
        If rs19.State = ADODB.ObjectStateEnum.adStateOpen Then
            rs19.Close()
        End If
        ' Only the company table's first row is read, and only for its yearfrom date.
        rstemp.Open("select * from Company", JKcon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rstemp.State <> ADODB.ObjectStateEnum.adStateOpen Then JKcon.Close() : Return 0
        ypp2 = GetFinancialYearStart(rstemp, cdtt)
        If rstemp.State = ADODB.ObjectStateEnum.adStateOpen Then
            rstemp.Close()
        End If
        ' For account code 4, the opening figure also gets the purchase value of all opening
        ' stock, the sum of (quantity + quantityfree) × purchaserate across prodstockopening. For
        ' example, 10 units plus 2 free at rate 5 add 60.
        If acc = 4 Then
            Rs.Open("select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening ", JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            If IsNumeric(Rs.Fields("ss2").Value) Then
                ' Format rounds to two decimals and returns a string, which Option Strict Off
                ' converts back when it is added, so 1234.567 adds as 1234.57.
                byear = byear + VB.Format(Rs.Fields("ss2").Value, "#########0.00")
            End If
        End If
        ' When cdtt is on or before the year start, the range is empty and the opening figure is
        ' the balance: with a year start of 1 Apr 2024, a cdtt of 1 Apr 2024 returns byear
        ' directly.
        If ypp2 >= cdtt Then
            jkbalance = byear
            JKcon.Close()
            Return (jkbalance)
        End If
        ' Only parties of account type 1 or 2 gather their own sale, transfer-out, purchase,
        ' transfer-in, debit-note and credit-note totals, each filtered by pcode. The transfer and
        ' note queries also require postinginaccount = true.
        If typt = 1 Or typt = 2 Then
            ' Each date literal is cut from the Date's string form with Mid, taking positions 4-5,
            ' then 1-2, then 7-10. This relies on dates being written as dd/MM/yyyy: 09/04/2024
            ' becomes #04-09-2024#, which a #-delimited literal reads month first as 9 April.
            ' BETWEEN includes both end dates.
            rs2.Open("select sum(sale.gross) as billtot from sale where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            rs3.Open("select sum(transferout.gross) as billtot from transferout where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and postinginaccount = true and pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            rs4.Open("select sum(purchase.invamt) as purtot from purchase where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            rs5.Open("select sum(transferin.invamt) as purtot from transferin where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and postinginaccount = true and pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            rs10.Open("select sum(credit.gross) as purtot from credit where creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and pcode = " & VB.LTrim(Str(acc)) & " and postinginaccount = true", JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            rs11.Open("select sum(debit.gross) as purtot from debit where creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and postinginaccount = true and pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)

            ' SUM over no matching rows returns null, which is taken as 0.
            If IsDBNull(rs2.Fields("billtot").Value) Then
                pcs = 0
            Else
                ' The two-decimal string from Format is converted back to Double on assignment;
                ' the remaining totals in this block are handled the same way.
                pcs = VB.Format(rs2.Fields("billtot").Value, "#########0.00")
            End If
            If IsDBNull(rs10.Fields("purtot").Value) Then
                rcs = 0
            Else
                rcs = VB.Format(rs10.Fields("purtot").Value, "#########0.00")
            End If
            If IsDBNull(rs11.Fields("purtot").Value) Then
                pym = 0
            Else
                pym = VB.Format(rs11.Fields("purtot").Value, "#########0.00")
            End If
            If IsDBNull(rs3.Fields("billtot").Value) Then
                pym1 = 0
            Else
                pym1 = VB.Format(rs3.Fields("billtot").Value, "#########0.00")
            End If
            If IsDBNull(rs4.Fields("purtot").Value) Then
                pym4 = 0
            Else
                pym4 = VB.Format(rs4.Fields("purtot").Value, "#########0.00")
            End If
            If IsDBNull(rs5.Fields("purtot").Value) Then
                pym5 = 0
            Else
                pym5 = VB.Format(rs5.Fields("purtot").Value, "#########0.00")
            End If
        End If


        ' purreturn and salereturn are reset here. purreturn1 is never set before this point, so
        ' it stays at its default 0 unless the code 2 branch assigns it.
        purreturn = 0
        salereturn = 0
        ' Account codes 2, 6, 7 and 3 each take one set of company-wide totals over all parties,
        ' without a pcode filter. At most one branch runs per call.
        If acc = 2 Then

            ' For code 2, this sums the purchase total plus exciseamt and kotamt less proddis over
            ' every purchase in the range. The next query does the same for posted transfers in,
            ' and both are added to the balance.
            rs14.Open("select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#", JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDBNull(rs14.Fields("puractot").Value) Then
                purreturn = VB.Format(rs14.Fields("puractot").Value, "#########0.00")
            End If
            rs16.Open("select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and postinginaccount = true ", JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDBNull(rs16.Fields("puractot").Value) Then
                purreturn1 = VB.Format(rs16.Fields("puractot").Value, "#########0.00")
            End If
        ElseIf acc = 6 Then
            ' For code 6, posted debit notes contribute amount less lessdiscount, and the purchase
            ' otheradj total is then added on top; the sum is subtracted from the balance.
            rs15.Open("select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and postinginaccount = true ", JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDBNull(rs15.Fields("puractot").Value) Then
                pym6 = VB.Format(rs15.Fields("puractot").Value, "#########0.00")
            End If
            ' rs15 is closed before it is reopened for the second query, because an open ADODB
            ' recordset cannot be opened again.
            rs15.Close()
            rs15.Open("select sum(purchase.otheradj) as puractot from purchase where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# ", JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDBNull(rs15.Fields("puractot").Value) Then
                ' The otheradj total is added as its absolute value, so a sum of -25 adds 25 just
                ' as +25 does, and this branch never lowers pym6.
                If rs15.Fields("puractot").Value > 0 Then
                    pym6 = pym6 + VB.Format(rs15.Fields("puractot").Value, "#########0.00")
                Else
                    pym6 = pym6 + VB.Format(rs15.Fields("puractot").Value * -1, "#########0.00")
                End If
            End If

        ElseIf acc = 7 Then

            ' For code 7, posted credit notes contribute amount less lessdiscount, which is added
            ' to the balance as pym2.
            rs13.Open("select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and postinginaccount = true", JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDBNull(rs13.Fields("saleactot").Value) Then
                pym2 = VB.Format(rs13.Fields("saleactot").Value, "#########0.00")
            End If
        ElseIf acc = 3 Then
            ' For code 3, the sale total less prodwisediscount and the posted transfer-out total
            ' less prodwisediscount are both subtracted from the balance.
            rs12.Open("select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#", JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDBNull(rs12.Fields("saleactot").Value) Then
                salereturn = VB.Format(rs12.Fields("saleactot").Value, "#########0.00")
            End If
            rs17.Open("select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "# and postinginaccount = true ", JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDBNull(rs17.Fields("saleactot").Value) Then
                pym3 = VB.Format(rs17.Fields("saleactot").Value, "#########0.00")
            End If
        End If
        ' These ten queries run for every account and take the cramount and dramount sides of
        ' money, voucher, journal, footer and mjournal entries for this pcode. Except for
        ' footerdetail, detail lines are joined to their header for its mdate. Because of the LEFT
        ' JOIN, a detail row with no header has a null mdate, fails the date test and is not
        ' counted.
        rs6.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and moneydetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        rs7.Open("select sum(moneydetail.dramount) as mtotot from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and moneydetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        rs8.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and voucherdetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        rs9.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and voucherdetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        rs22.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and journaldetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        rs23.Open("select sum(journaldetail.dramount) as vtotot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and journaldetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        ' footerdetail carries its own mdate, so its two totals need no join.
        rs18.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where (mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and footerdetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        ' rs19 was closed after the party lookup and is reopened here for the footer dramount
        ' total.
        rs19.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where (mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and footerdetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        rs20.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and mjournaldetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        rs21.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp, 4, 2) & "-" & Mid(ypp, 1, 2) & "-" & Mid(ypp, 7, 4) & "#) and mjournaldetail.pcode = " & VB.LTrim(Str(acc)), JKcon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Null sums become 0, and each non-null total is rounded to two decimals through Format
        ' before it is stored.
        If IsDBNull(rs6.Fields("mfromtot").Value) Then
            mtot = 0
        Else
            mtot = VB.Format(rs6.Fields("mfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rs8.Fields("vfromtot").Value) Then
            mtot2 = 0
        Else
            mtot2 = VB.Format(rs8.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rs7.Fields("mtotot").Value) Then
            mtot1 = 0
        Else
            mtot1 = VB.Format(rs7.Fields("mtotot").Value, "#########0.00")
        End If
        If IsDBNull(rs9.Fields("vtotot").Value) Then
            mtot3 = 0
        Else
            mtot3 = VB.Format(rs9.Fields("vtotot").Value, "#########0.00")
        End If
        If IsDBNull(rs22.Fields("vfromtot").Value) Then
            mtot6 = 0
        Else
            mtot6 = VB.Format(rs22.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rs23.Fields("vtotot").Value) Then
            mtot8 = 0
        Else
            mtot8 = VB.Format(rs23.Fields("vtotot").Value, "#########0.00")
        End If
        If IsDBNull(rs18.Fields("vfromtot").Value) Then
            mtot10 = 0
        Else
            mtot10 = VB.Format(rs18.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rs19.Fields("vtotot").Value) Then
            mtot9 = 0
        Else
            mtot9 = VB.Format(rs19.Fields("vtotot").Value, "##########0.00")
        End If
        If IsDBNull(rs20.Fields("vfromtot").Value) Then
            mtot11 = 0
        Else
            mtot11 = VB.Format(rs20.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rs21.Fields("vtotot").Value) Then
            mtot12 = 0
        Else
            mtot12 = VB.Format(rs21.Fields("vtotot").Value, "##########0.00")
        End If

        ' The balance adds the opening figure, the dramount totals, sale and transfer-out gross,
        ' debit-note gross and the code 2 and code 7 totals. It subtracts the cramount totals,
        ' purchase and transfer-in invamt, credit-note gross and the code 3 and code 6 totals.
        ' Example: byear 1000, sale gross 500 and money cramount 300 give 1000 + 500 - 300 = 1200.
        jkbalance = Val(mtot1) + Val(mtot3) + Val(mtot8) + Val(mtot9) + Val(mtot12) + Val(pcs) + Val(pym1) + Val(byear) + Val(pym) + Val(purreturn) + Val(purreturn1) + Val(pym2) - (Val(mtot) + Val(mtot2) + Val(mtot6) + Val(mtot10) + Val(mtot11) + Val(pym4) + Val(pym5) + Val(pym3) + Val(salereturn) + Val(rcs) + Val(pym6))

        If Rs.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs.Close()
            If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs2.Close()
            End If
        End If
        If rs3.State = ADODB.ObjectStateEnum.adStateOpen Then
            rs3.Close()
        End If
        If rs4.State = ADODB.ObjectStateEnum.adStateOpen Then
            rs4.Close()
            If rs5.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs5.Close()
            End If
        End If
        If rs10.State = ADODB.ObjectStateEnum.adStateOpen Then
            rs10.Close()
            If rs11.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs11.Close()
            End If
        End If
        If rs14.State = ADODB.ObjectStateEnum.adStateOpen Then
            rs14.Close()
            If rs16.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs16.Close()
                If rs15.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rs15.Close()
                    If rs13.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs13.Close()
                    End If
                End If
            End If
        End If
        If rs12.State = ADODB.ObjectStateEnum.adStateOpen Then
            rs12.Close()
            If rs17.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs17.Close()
                If rs6.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rs6.Close()
                    If rs7.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs7.Close()
                    End If
                End If
            End If
        End If
        If rs8.State = ADODB.ObjectStateEnum.adStateOpen Then
            rs8.Close()
            If rs9.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs9.Close()
                If rs22.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rs22.Close()
                    If rs23.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs23.Close()
                    End If
                End If
            End If
        End If
        If rs18.State = ADODB.ObjectStateEnum.adStateOpen Then
            rs18.Close()
            If rs19.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs19.Close()
                If rs20.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rs20.Close()
                    If rs21.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs21.Close()
                    End If
                End If
            End If
        End If
        ' rs19 is checked again on its own, since the nested block above reaches it only when rs18
        ' was open.
        If rs19.State = ADODB.ObjectStateEnum.adStateOpen Then
            rs19.Close()
        End If
        If rstemp.State = ADODB.ObjectStateEnum.adStateOpen Then
            rstemp.Close()
        End If
        ' The connection is owned by this call and is closed before each return.
        If Not JKcon Is Nothing Then
            If JKcon.State = ADODB.ObjectStateEnum.adStateOpen Then
                JKcon.Close() : End If : End If
        Return jkbalance
    End Function

    ''' <summary>
    ''' Returns the stock quantity of product pco at the start of cdtt: the stored opening quantity,
    ''' plus this year's tag '1' movements, minus tag '2' movements, up to the day before cdtt. When
    ''' given, Gname limits every stock query to one godownname, and BATCH_NO limits them to the
    ''' listed batches. All movement totals come back from one UNION ALL query. Errors are skipped,
    ''' so a failed query leaves the quantity at what had been summed so far.
    ''' </summary>
    Public Function ReturnOpeningStock(ByVal pco As Long, ByVal cdtt As Date, ByVal Con As ADODB.Connection, Optional ByVal Gname As String = "", Optional ByVal BATCH_NO As String = "") As Object

        On Error Resume Next

        Dim Rs1 As New ADODB.Recordset
        Dim Str1 As Object
        Dim Str3 As Object
        Dim Str2 As Object
        Dim Str4 As Object
        Dim Str5 As Object
        Dim Str6 As Object
        Dim Str7 As Object
        Dim Str7r As Object
        Dim Str8 As Object
        Dim Str9 As Object
        Dim Str9r As Object
        Dim Str10 As Object
        Dim Str11 As Object
        Dim Str12 As Object
        Dim Str13 As Object
        Dim Str14 As Object
        Dim Str20 As Object
        Dim Str15 As Object
        Dim Str16 As Object
        Dim Str17 As Object
        Dim Str18 As Object
        Dim Str19 As Object
        Dim BATCHCODE As String
        Dim supl As Double
        Dim ypp2 As Date
        Dim ypp22 As Date
        Dim Sql As Object

        ' BATCH_NO is parsed by BuildBatchList, so "B1, 7" becomes AND BATCHNO IN ('B1',7). The
        ' same text is appended to every stock query, so each queried table needs a BATCHNO column
        ' when a batch filter is given.
        If BATCH_NO <> "" Then
            BATCHCODE = " AND BATCHNO IN (" & BuildBatchList(BATCH_NO) & ") "
        Else
            BATCHCODE = ""
        End If
        ' Single quotes in the godown name are doubled once here, before the name is placed
        ' between quotes in the queries below.
        Gname = Replace(Gname, "'", "''")

        ' ypp22 is the last day counted, so movements dated cdtt itself are left out.
        ypp22 = cdtt.AddDays(-1)

        'Get Financial Year start date
        Dim rsCompany As New ADODB.Recordset


        Sql = "SELECT yearfrom, yearto,prefix From company"
        ' The company row comes from G_Con, not Con, so both connections must be open; yearfrom is
        ' read from the first row.
        rsCompany.Open(Sql, G_Con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ypp2 = GetFinancialYearStart(rsCompany, cdtt)
        ' The transaction range starts on the financial year start, since the opening quantity
        ' already holds the year before. With a year start of 1 Apr 2024 and cdtt of 10 Apr 2024,
        ' the range is 1 Apr 2024 to 9 Apr 2024, both ends inclusive.
        rsCompany.Close()

        ' The opening quantity is quantity plus quantityfree across all matching prodstockopening
        ' rows. Without a filter, those rows may span several batches or godowns.
        If Gname = "" Then
            Str1 = "select sum(quantity+quantityfree) as temp from prodstockopening where pno1 = " & LTrim(Str(pco)) & BATCHCODE
        Else
            Str1 = "select sum(quantity+quantityfree) as temp from prodstockopening where pno1 = " & LTrim(Str(pco)) & " And Godownname ='" & Gname & "'" & BATCHCODE
        End If
        Rs1.Open(Str1, Con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        supl = 0
        ' With no matching opening rows, the sum is null and supl stays 0.
        If IsDBNull(Rs1.Fields("Temp").Value) Then
        Else
            supl = supl + Rs1.Fields("Temp").Value
        End If
        Rs1.Close()

        ' This exits when cdtt is on or before the year start. With a year start of 1 Apr 2024, a
        ' cdtt of 1 Apr 2024 gives 31 Mar < 1 Apr and returns the opening quantity alone. A cdtt
        ' of 2 Apr 2024 runs the queries over the single day 1 Apr.
        If ypp22 < ypp2 Then
            ReturnOpeningStock = supl
            Exit Function
        End If

        ' Both branches build the same 21 queries; the second adds a godownname condition to each
        ' one.
        If Gname = "" Then
            ' Each query returns one row with a Type1 tag and a summed quantity. Tag '1' rows are
            ' added: purchases, credit notes, transfers in, surplus, replacements in, releases,
            ' challans, and sales, transfer-out and pack returns. Tag '2' rows are subtracted:
            ' holds, sales, samples, transfers out, debit notes, purchase and transfer-in returns,
            ' breakage, shortage, replacements out and packing.
            Str2 = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on purchasedetail.sno = purchase.sno where purchase.sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and purchasedetail.pno1 = " & RTrim(LTrim(Str(pco))) & "" & BATCHCODE
            Str3 = "select '1' as Type1, sum(quantity+quantityfree) as temp from creditdetail inner join credit on creditdetail.creditno = credit.creditno where credit.creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and (status='F' and creditdetail.pno1=" & RTrim(LTrim(Str(pco))) & ")" & BATCHCODE
            Str4 = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on transferindetail.sno = transferin.sno where (sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & BATCHCODE
            Str5 = "select '2' as Type1, sum(quantity+freequantity) as temp from holddetail inner join hold on holddetail.invno = hold.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & BATCHCODE
            Str18 = "select '1' as Type1, sum(quantity+freequantity) as temp from surplusdetail inner join surplus on surplusdetail.invno = surplus.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & BATCHCODE
            Str6 = "select '2' as Type1,sum(quantity+freequantity+repqty) as temp from saledetail inner join sale on saledetail.invno = sale.invno where sale.invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and saledetail.pno1 = " & RTrim(LTrim(Str(pco))) & "" & BATCHCODE
            Str7 = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from sampledetail inner join sample on sampledetail.invno = sample.invno where (invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & BATCHCODE
            Str7r = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and postinginreport=true and (pno1 = " & RTrim(LTrim(Str(pco))) & ")" & BATCHCODE
            Str8 = "select '2' as Type1, sum(quantity+quantityfree) as temp from debitdetail inner join debit on debitdetail.creditno = debit.creditno where creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")" & BATCHCODE
            ' Return rows have no date test of their own. A return counts when its parent
            ' purchase, transfer in, sale, transfer out or pack, matched through creditno, falls
            ' in the range.
            Str9 = "select '2' as Type1, sum(quantity+quantityfree) as temp from purreturndetail where (creditno in (select purchase.sno from purchase where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & BATCHCODE
            Str9r = "select '2' as Type1, sum(quantity+quantityfree) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & BATCHCODE
            Str10 = "select '2' as Type1, sum(quantity+freequantity) as temp from breakagedetail inner join breakage on breakagedetail.invno = breakage.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & BATCHCODE
            Str11 = "select '2' as Type1, sum(quantity+freequantity) as temp from shortagedetail inner join shortage on shortagedetail.invno = shortage.invno  where ((invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & ")" & BATCHCODE
            Str12 = "select '1' as Type1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno where creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")" & BATCHCODE
            Str13 = "select '2' as Type1, sum(quantity+freequantity) as temp from replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & BATCHCODE
            Str14 = "select '1' as Type1, sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & BATCHCODE
            ' Packing subtracts quantity plus freequantity plus repqty less convqty, and the
            ' challan query below adds qtybilled plus qtyfree less convqty.
            Str19 = "select '2' as Type1, sum(quantity+freequantity+repqty-convqty) as temp from packdetail inner join pack on packdetail.invno = pack.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & BATCHCODE
            Str15 = "select '1' as Type1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & "" & BATCHCODE
            Str16 = "select '1' as Type1, sum(quantity+quantityfree) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & BATCHCODE
            Str17 = "select '1' as Type1, sum(quantity+quantityfree) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & BATCHCODE
            ' Pack returns count only when the parent pack has convert = false.
            Str20 = "select '1' as Type1, sum(quantity+quantityfree) as temp from packreturndetail where (creditno in (select pack.invno from pack where (invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and convert=false) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & "))" & BATCHCODE
        Else
            ' In this branch, the godownname condition is appended after each query's own
            ' conditions and before the batch filter.
            Str2 = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from purchasedetail inner join purchase on purchasedetail.sno = purchase.sno where purchase.sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and purchasedetail.pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & BATCHCODE
            Str3 = "select '1' as Type1, sum(quantity+quantityfree) as temp from creditdetail inner join credit on creditdetail.creditno = credit.creditno where credit.creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and (status='F' and creditdetail.pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & BATCHCODE
            Str4 = "select '1' as Type1, sum(qtybilled+qtyfree+qtyrepl) as temp from transferindetail inner join transferin on transferindetail.sno = transferin.sno where (sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & BATCHCODE
            Str5 = "select '2' as Type1, sum(quantity+freequantity) as temp from holddetail inner join hold on holddetail.invno = hold.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & BATCHCODE
            Str18 = "select '1' as Type1, sum(quantity+freequantity) as temp from surplusdetail inner join surplus on surplusdetail.invno = surplus.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & BATCHCODE
            Str6 = "select '2' as Type1,sum(quantity+freequantity+repqty) as temp from saledetail inner join sale on saledetail.invno = sale.invno where sale.invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and saledetail.pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & BATCHCODE
            Str7 = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from sampledetail inner join sample on sampledetail.invno = sample.invno where (invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and postinginreport=true) and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & BATCHCODE
            Str7r = "select '2' as Type1, sum(quantity+freequantity+repqty) as temp from transferoutdetail inner join transferout on transferoutdetail.invno = transferout.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and postinginreport=true and (pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & BATCHCODE
            Str8 = "select '2' as Type1, sum(quantity+quantityfree) as temp from debitdetail inner join debit on debitdetail.creditno = debit.creditno where creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & BATCHCODE
            ' For the return queries, the godownname condition sits outside the parent subquery,
            ' so it filters the return detail rows rather than the parent documents.
            Str9 = "select '2' as Type1, sum(quantity+quantityfree) as temp from purreturndetail where (creditno in (select purchase.sno from purchase where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & BATCHCODE
            Str9r = "select '2' as Type1, sum(quantity+quantityfree) as temp from tinreturndetail where (creditno in (select transferin.sno from transferin where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & BATCHCODE
            Str10 = "select '2' as Type1, sum(quantity+freequantity) as temp from breakagedetail inner join breakage on breakagedetail.invno = breakage.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & BATCHCODE
            Str11 = "select '2' as Type1, sum(quantity+freequantity) as temp from shortagedetail inner join shortage on shortagedetail.invno = shortage.invno  where ((invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and pno1 = " & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & BATCHCODE
            Str12 = "select '1' as Type1,sum(quantity+quantityfree) as temp from replaceindetail inner join replacein on replaceindetail.creditno=replacein.creditno where creditdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ") And godownname='" & Gname & "'" & BATCHCODE
            Str13 = "select '2' as Type1, sum(quantity+freequantity) as temp from replaceoutdetail inner join replaceout on replaceoutdetail.invno = replaceout.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & BATCHCODE
            Str14 = "select '1' as Type1, sum(quantity+freequantity) as temp from releasedetail inner join release on releasedetail.invno=release.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & BATCHCODE
            Str19 = "select '2' as Type1, sum(quantity+freequantity+repqty-convqty) as temp from packdetail inner join pack on packdetail.invno = pack.invno where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & BATCHCODE
            Str15 = "select '1' as Type1,sum((qtybilled+qtyfree)-convqty) as temp from challandetail inner join challan on challandetail.sno = challan.sno where sdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "# and pno1 = " & RTrim(LTrim(Str(pco))) & " And godownname='" & Gname & "'" & BATCHCODE
            Str16 = "select '1' as Type1, sum(quantity+quantityfree) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & BATCHCODE
            Str17 = "select '1' as Type1, sum(quantity+quantityfree) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & BATCHCODE
            Str20 = "select '1' as Type1, sum(quantity+quantityfree) as temp from packreturndetail where (creditno in (select pack.invno from pack where (invdate between #" & Mid(ypp2, 4, 2) & "-" & Mid(ypp2, 1, 2) & "-" & Mid(ypp2, 7, 4) & "# and #" & Mid(ypp22, 4, 2) & "-" & Mid(ypp22, 1, 2) & "-" & Mid(ypp22, 7, 4) & "#) and convert=false) and (status='F' and pno1=" & RTrim(LTrim(Str(pco))) & ")) And godownname='" & Gname & "'" & BATCHCODE
        End If
        ' UNION ALL keeps every query's row even when two totals are identical; a plain UNION
        ' would merge equal rows and drop a quantity.
        Sql = Str2 & " Union All " & Str3 & " Union All " & Str4 & " Union All " & Str5 & " Union All " & Str18 & " Union All " & Str6 & " Union All " & Str7 & " Union All " & Str7r & " Union All " & Str8 & " Union All " & Str9 & " Union All " & Str9r & " Union All " & Str10 & " Union All " & Str11 & " Union All " & Str12 & " Union All " & Str13 & " Union All " & Str14 & " Union All " & Str19 & " Union All " & Str15 & " Union All " & Str16 & " Union All " & Str17 & " Union All " & Str20

        ' A static cursor gives a usable RecordCount for the check below.
        Rs1.Open(Sql, Con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If Rs1.RecordCount > 0 Then
            Rs1.MoveFirst()
            Do Until Rs1.EOF
                ' A query with no matching rows yields a null temp and is skipped.
                If Not IsDBNull(Rs1.Fields("temp").Value) Then
                    ' Example: an opening of 100, purchases of 50 (tag '1') and sales of 30 (tag
                    ' '2') give 100 + 50 - 30 = 120. A tag other than '1' or '2' would be ignored.
                    If Rs1.Fields("type1").Value = "1" Then
                        supl = supl + Rs1.Fields("temp").Value
                    ElseIf Rs1.Fields("type1").Value = "2" Then
                        supl = supl - Rs1.Fields("temp").Value
                    End If
                End If
                Rs1.MoveNext()
            Loop
        End If
        ReturnOpeningStock = supl
        If Rs1.State = ADODB.ObjectStateEnum.adStateOpen Then
            Rs1.Close()
        End If
        If rsCompany.State = ADODB.ObjectStateEnum.adStateOpen Then
            rsCompany.Close()
        End If

    End Function

    ''' <summary>
    ''' Formats target with the number of decimals set in the parameter table's decimalupto field:
    ''' 3, 4, 5 or 6 digits, and two for any other value. For example, 3.14159 with decimalupto 3
    ''' gives "3.142". The result is a string without thousands separators, and the parameter row is
    ''' read through G_Con on every call.
    ''' </summary>
    Public Function DecimalUpto24Num(ByVal target) As Object
        On Error Resume Next
        Dim Rstemp As New ADODB.Recordset
        Rstemp.Open("select * from parameter", G_Con, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Only the first parameter row is consulted, and its value is compared late-bound against
        ' each supported count in turn.
        If Rstemp.Fields("decimalupto").Value = 4 Then
            DecimalUpto24Num = VB.Format(target, "########0.0000")
        ElseIf Rstemp.Fields("decimalupto").Value = 3 Then
            DecimalUpto24Num = VB.Format(target, "########0.000")
        ElseIf Rstemp.Fields("decimalupto").Value = 5 Then
            DecimalUpto24Num = VB.Format(target, "########0.00000")
        ElseIf Rstemp.Fields("decimalupto").Value = 6 Then
            DecimalUpto24Num = VB.Format(target, "########0.000000")
        Else
            ' Any other setting, such as 2 or 0, falls back to two decimals, so 7 gives "7.00".
            DecimalUpto24Num = VB.Format(target, "########0.00")
        End If
        Rstemp.Close()
        Return DecimalUpto24Num
    End Function

    ''' <summary>
    ''' Looks up P_Intfield for the first row of P_Tblname whose P_Strfield equals P_STRvalue. It
    ''' returns Nothing when nothing matches or the query fails. With P_Intfield pcode and P_Tblname
    ''' party, it returns the pcode of the first party row whose text column matches.
    ''' </summary>
    Public Function JK_CodeInt(ByVal P_Strfield As String, ByVal P_Intfield As String, ByVal P_STRvalue As String, ByVal P_Tblname As String, ByVal P_Cnn As ADODB.Connection) As Object
        On Error Resume Next
        Dim rs1 As New ADODB.Recordset

        JK_CodeInt = Nothing
        Dim i As Long
        ' Only the value is quoted, with single quotes doubled; the field and table names go into
        ' the SQL as given.
        rs1.Open("Select " & P_Intfield & " , " & P_Strfield & " from " & P_Tblname & " Where  " & P_Strfield & "  = '" & Replace(P_STRvalue, "'", "''") & "' ", P_Cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' The static cursor makes RecordCount the actual row count, so 0 means no match.
        i = rs1.RecordCount
        If i > 0 Then
            ' Fields(0) is P_Intfield, because it is listed first in the select.
            JK_CodeInt = rs1.Fields(0).Value
        End If
        rs1.Close()
        Return JK_CodeInt
    End Function
End Module
