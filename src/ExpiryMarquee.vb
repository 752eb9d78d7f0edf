' Builds a scrolling marquee text from the database, writes it to the file at jkpath and shows it
' in jkRichTextBox through a ClstextboxScrollerjk. Timer3, each Timer1 tick or
' RefreshCurrentDisplay starts the BackgroundWorker, whose DoWork runs JK_extractExpMarqueeFile:
' it reads the parameter table, resolves a mode from 1 to 5 and calls the matching Scroll*
' builder. RunWorkerCompleted either reruns a request queued in marqueeRefreshQueuedWhileBusy or
' binds the text and enables Timer2, whose tick rebinds and re-arms Timer1. Progress flows from
' ReportWorkerProgress through ProgressChanged to WorkStateChanged and a text preview.
Imports System.Data
Imports System.IO
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms
''' <summary>
''' Builds the marquee text on a BackgroundWorker, writes it to jkpath and shows it in jkRichTextBox
''' through ClstextboxScrollerjk. Timer3 starts a build, Timer2 binds the result and arms Timer1,
''' and Timer1 triggers the periodic rebuild.
''' </summary>
Public Class ExpiryMarquee
    ''' <summary>
    ''' Periodic rebuild timer. Its interval is the parameter scrolltime in minutes times 60000, or
    ''' 1800000 ms (30 minutes) when scrolltime is not positive. JK_extractExpMarqueeFile keeps it
    ''' off during a build, and Timer2's tick turns it back on after binding.
    ''' </summary>
    Private WithEvents Timer1 As System.Timers.Timer
    ''' <summary>
    ''' One-shot bind timer: RunWorkerCompleted enables it, and its tick disables itself before
    ''' rebinding. JK_extractExpMarqueeFile sets its interval to 2000 ms.
    ''' </summary>
    Private WithEvents Timer2 As System.Timers.Timer
    ''' <summary>
    ''' Start-delay timer armed at 2000 ms by ProcessStart and extractExpMarqueeFile; its tick is
    ''' what actually starts the worker.
    ''' </summary>
    Private WithEvents Timer3 As System.Timers.Timer
    ''' <summary>
    ''' Declared WithEvents, so each new BackgroundWorker assigned here, including one made by
    ''' EnsureBackgroundWorker after ProcessClose, is wired to the Handles methods below
    ''' automatically.
    ''' </summary>
    Private WithEvents backgroundWorker1 As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Replaced on every bind and detached first, so only one scroller drives jkRichTextBox at a
    ''' time; ProcessClose leaves it Nothing until EnsureScroller or a bind recreates it.
    ''' </summary>
    Dim scClass As ClstextboxScrollerjk
    ''' <summary>
    ''' Set when a build is requested while the worker is busy; RunWorkerCompleted consumes it by
    ''' starting one more run instead of binding, then clears it.
    ''' </summary>
    Private marqueeRefreshQueuedWhileBusy As Boolean = False
    ''' <summary>
    ''' Shared across instances, so only one JK_extractExpMarqueeFile body runs at a time even with
    ''' several marquees; the builders all reassign and close the same G_Con connection.
    ''' </summary>
    Private Shared ReadOnly MarqueeWorkSyncRoot As New Object()
    Private _explicitScrollMode As Integer = 0  ' 0 = use parameter table, 1-5 = use this mode
    ''' <summary>
    ''' Written on the worker thread at the end of a build and read on the UI thread by
    ''' BindMarqueeToCurrentControl, which prefers it over the file at jkpath.
    ''' </summary>
    Private currentMarqueeText As String = ""  ' Stores the generated marquee content

    ' Debounce rapid successive calls to RefreshCurrentDisplay
    Private _lastRefreshRequestAt As DateTime = Date.MinValue
    ''' <summary>
    ''' The debounce key pairs time with the resolved mode, so a request for a different mode is
    ''' never dropped, however soon it follows.
    ''' </summary>
    Private _lastRefreshRequestedMode As Integer = 0
    ''' <summary>
    ''' Window in whole seconds measured with DateDiff; a repeat for the same mode inside it is
    ''' ignored by RefreshCurrentDisplay.
    ''' </summary>
    Private _refreshClickDebounceSeconds As Integer = 1

    ' Events for UI progress feedback
    Public Event WorkStateChanged(isBusy As Boolean, progressPercent As Integer, statusText As String)

    ' Safe method to raise the event with proper bounds checking
    Private Sub RaiseWorkStateChangedInternal(isBusy As Boolean, progressPercent As Integer, statusText As String)
        ' Clamp progress percent to valid range
        If progressPercent < 0 Then progressPercent = 0
        ' Example: 120 becomes 100 and -5 becomes 0 before subscribers see it.
        If progressPercent > 100 Then progressPercent = 100

        ' No thread marshaling is done here, so handlers run on whichever thread called this
        ' method, which may be a timer or worker thread.
        RaiseEvent WorkStateChanged(isBusy, progressPercent, statusText)

        ' Only busy states with text reach the preview; the idle (False, 100, "") call from
        ' completion or ProcessClose leaves the box for BindMarqueeToCurrentControl to fill.
        If isBusy AndAlso statusText <> "" Then
            UpdateProgressPreview(statusText)
        End If
    End Sub

    ' Updates jkRichTextBox text to show progress before/while generating the scroll content
    Private Sub UpdateProgressPreview(statusText As String)
        ' A disposed or missing control is skipped before InvokeRequired is touched.
        If Not IsRichTextBoxAvailable(jkRichTextBox) Then Return
        If jkRichTextBox.InvokeRequired Then
            ' Reposts itself to the UI thread with BeginInvoke, which does not wait, so the worker
            ' keeps building while the text is shown.
            jkRichTextBox.BeginInvoke(New Action(Of String)(AddressOf UpdateProgressPreview), statusText)
            Return
        End If

        ' The whole content is replaced by the status line, and Refresh paints it at once instead
        ' of waiting for the next paint cycle.
        jkRichTextBox.Clear()
        jkRichTextBox.Text = statusText
        jkRichTextBox.Refresh()
    End Sub

    ''' <summary>
    ''' Progress is best effort: a missing worker (after ProcessClose sets it to Nothing) or one
    ''' that does not report progress is skipped, and any exception from ReportProgress is swallowed
    ''' so it never stops a build.
    ''' </summary>
    Private Sub ReportWorkerProgress(progressPercent As Integer, statusText As String)
        Try
            If backgroundWorker1 Is Nothing Then Return
            If Not backgroundWorker1.WorkerReportsProgress Then Return
            backgroundWorker1.ReportProgress(progressPercent, statusText)
        Catch
        End Try
    End Sub

    ' Set explicit scroll mode
    Public Sub SetExplicitScrollMode(modeValue As Integer)
        ' Accept only 1-5 as valid modes; 0 means use parameter table
        If modeValue >= 1 AndAlso modeValue <= 5 Then
            _explicitScrollMode = modeValue
        Else
            ' Any value outside 1-5, for example 0 or 7, clears the override so the parameter
            ' table decides again.
            _explicitScrollMode = 0  ' fall back to parameter table
        End If
    End Sub

    ' Determine which scroll mode to use: explicit mode or from parameter table
    Private Function ResolveScrollMode(tableMode As Integer) As Integer
        ' Precedence: the explicit override first, then the table value, then mode 1. Example:
        ' override 0 with table 3 gives 3; override 0 with table 9 gives 1; override 2 always
        ' gives 2. RefreshCurrentDisplay passes the override itself as tableMode, so there it
        ' yields the override or 1.
        If _explicitScrollMode >= 1 AndAlso _explicitScrollMode <= 5 Then
            Return _explicitScrollMode
        End If

        If tableMode >= 1 AndAlso tableMode <= 5 Then
            Return tableMode
        End If

        Return 1
    End Function

    ' Returns user-friendly caption for scroll data loading
    Private Function GetScrollDataCaption(scrolldata As Integer) As String
        ' Callers pass a resolved mode, so the generic caption below is used only for values
        ' outside 1-5.
        If scrolldata = 1 Then
            Return "Preparing expiry highlighted point data..."
        ElseIf scrolldata = 2 Then
            Return "Preparing sales outstanding highlighted point data..."
        ElseIf scrolldata = 3 Then
            Return "Preparing purchase outstanding highlighted point data..."
        ElseIf scrolldata = 4 Then
            Return "Preparing shortlist highlighted point data..."
        ElseIf scrolldata = 5 Then
            Return "Preparing important date highlighted point data..."
        End If
        Return "Preparing highlighted point data..."
    End Function

    ''' <summary>
    ''' Wraps the value in single quotes and doubles embedded quotes, so AB'C becomes 'AB''C'.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(value As String) As String
        Return "'" & value.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Blank input is rejected before parsing; otherwise the invariant culture is tried first and
    ''' the current culture second, both with NumberStyles.Any, so text such as " 12.50 " counts as
    ''' numeric and A12 does not.
    ''' </summary>
    Private Shared Function IsNumericLike(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False

        Dim parsed As Double
        If Double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, parsed) Then Return True
        If Double.TryParse(value, NumberStyles.Any, CultureInfo.CurrentCulture, parsed) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Invariant formatting always uses a period for decimals, so 12.5 is written into SQL as 12.5
    ''' whatever the machine culture is.
    ''' </summary>
    Private Shared Function NormalizeSqlNumber(value As Double) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Produces two SQL literal forms of one product key: an unquoted number and a quoted, escaped
    ''' string. Example: 0042 gives numericFilter 42 and textFilter '0042'; X-7 gives an empty
    ''' numericFilter and textFilter 'X-7'. Returns False with both outputs empty for Nothing,
    ''' DBNull or blank input.
    ''' </summary>
    Private Shared Function BuildPno1FilterCandidates(rawValue As Object,
                                                      ByRef numericFilter As String,
                                                      ByRef textFilter As String) As Boolean
        numericFilter = String.Empty
        textFilter = String.Empty

        ' Both outputs are cleared above first, so a False return never leaves stale values from
        ' an earlier call in the caller's variables.
        If rawValue Is Nothing OrElse IsDBNull(rawValue) Then Return False

        ' CStr turns a numeric field value into text first, so numbers and strings follow the same
        ' path.
        Dim raw As String = CStr(rawValue).Trim()
        If String.IsNullOrWhiteSpace(raw) Then Return False

        ' The same two culture attempts as IsNumericLike are repeated so the value is parsed with
        ' the culture that accepted it.
        If IsNumericLike(raw) Then
            Dim parsed As Double
            If Double.TryParse(raw, NumberStyles.Any, CultureInfo.InvariantCulture, parsed) Then
                numericFilter = NormalizeSqlNumber(parsed)
            ElseIf Double.TryParse(raw, NumberStyles.Any, CultureInfo.CurrentCulture, parsed) Then
                numericFilter = NormalizeSqlNumber(parsed)
            End If
        End If

        ' textFilter is always filled on a True return, so callers can retry with the quoted form
        ' when the numeric form fails.
        textFilter = EscapeSqlLiteral(raw)
        Return True
    End Function

    ''' <summary>
    ''' Returns one literal, preferring the unquoted number: 15 gives 15, ABC gives 'ABC', and blank
    ''' or null input gives an empty string.
    ''' </summary>
    Private Shared Function BuildQueryFilter(rawValue As Object) As String
        Dim numericFilter As String = String.Empty
        Dim textFilter As String = String.Empty

        If Not BuildPno1FilterCandidates(rawValue, numericFilter, textFilter) Then
            Return String.Empty
        End If

        If String.IsNullOrWhiteSpace(numericFilter) Then
            Return textFilter
        End If

        Return numericFilter
    End Function

    ''' <summary>
    ''' Opens the query on the G_Con connection rather than a passed one, so G_Con must already be
    ''' open. Returns True only when Open raised no error, and clears Err before returning so the
    ''' caller's own error checks start fresh.
    ''' </summary>
    Private Shared Function TryOpenRecordset(rs As ADODB.Recordset, sqlText As String) As Boolean
        If rs Is Nothing Then Return False

        On Error Resume Next
        ' An open recordset cannot be opened again, so closing first lets the same object be
        ' reused for a fallback query.
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        Err.Clear()

        rs.Open(sqlText, G_Con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim isSuccess As Boolean = (Err.Number = 0)
        Err.Clear()
        Return isSuccess
    End Function

    ''' <summary>
    ''' Joins literals for an IN list after dropping blanks and ordinal duplicates, keeping
    ''' first-seen order: 42, 'A', 42 and an empty value give "42, 'A'". Returns an empty string
    ''' when nothing is left.
    ''' </summary>
    Private Shared Function BuildSqlInClause(values As IEnumerable(Of String)) As String
        Dim unique As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)

        For Each rawValue As String In values
            If String.IsNullOrWhiteSpace(rawValue) Then Continue For
            If Not seen.Add(rawValue) Then Continue For
            unique.Add(rawValue)
        Next

        If unique.Count = 0 Then Return ""
        Return String.Join(", ", unique.ToArray())
    End Function

    ''' <summary>
    ''' Fetches summed stock for every collected key in one grouped query instead of one query per
    ''' product. Keys are the trimmed text of pno1 as the database returns it, and the first row for
    ''' a key wins. Any failure is swallowed and whatever was read so far is returned, possibly an
    ''' empty dictionary.
    ''' </summary>
    Private Shared Function LoadShortListQtyLookup(con As ADODB.Connection,
                                                   filterValues As IEnumerable(Of String),
                                                   useQuantityFree As Boolean) As Dictionary(Of String, Double)
        Dim result As New Dictionary(Of String, Double)(StringComparer.Ordinal)
        Dim sqlInClause As String = BuildSqlInClause(filterValues)
        ' An empty IN list would make invalid SQL, so no query is sent and the empty dictionary is
        ' returned.
        If String.IsNullOrWhiteSpace(sqlInClause) Then Return result

        ' useQuantityFree adds the quantityfree column into the sum; callers pass False when the
        ' stock table lacks it.
        Dim qtyExpression As String = If(useQuantityFree,
                                       "sum(quantity + quantityfree)",
                                       "sum(quantity)")

        Dim rs As New ADODB.Recordset
        Dim sqlText As String = "select pno1, " & qtyExpression & " as stockqty from stock where pno1 in (" & sqlInClause & ") group by pno1"

        Try
            rs.Open(sqlText, con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rs.State <> ADODB.ObjectStateEnum.adStateOpen Then Return result
            If Not rs.EOF Then rs.MoveFirst()

            While Not rs.EOF
                ' Rows with a null key or a null sum are skipped, so those products stay out of
                ' the lookup and the caller queries them one by one.
                If rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not IsDBNull(rs.Fields("pno1").Value) AndAlso Not IsDBNull(rs.Fields("stockqty").Value) Then
                    Dim pno1Key As String = CStr(rs.Fields("pno1").Value).Trim()
                    Dim qtyValue As Double = CDbl(rs.Fields("stockqty").Value)
                    If Not result.ContainsKey(pno1Key) Then

                        result.Add(pno1Key, qtyValue)

                    End If
                End If
                rs.MoveNext()
            End While
        Catch
        Finally
            ' Runs even after the empty Catch, so the recordset is closed on every path.
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Loaded once per sales-outstanding build so each party's district becomes a dictionary lookup
    ''' instead of a query per party. A null name maps to an empty string, and the first row for a
    ''' district number wins.
    ''' </summary>
    Private Function LoadDistrictNameMap(con As ADODB.Connection) As Dictionary(Of Integer, String)
        Dim result As New Dictionary(Of Integer, String)()
        Dim rs As New ADODB.Recordset

        Try
            rs.Open("select districtno, districtname from district", con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If Not rs.EOF Then
                rs.MoveFirst()
                While Not rs.EOF
                    If Not IsDBNull(rs.Fields("districtno").Value) Then
                        ' Val converts the stored value to a number, so text that does not start
                        ' with digits becomes 0.
                        Dim districtno As Integer = Val(rs.Fields("districtno").Value)
                        If Not result.ContainsKey(districtno) Then
                            If Not IsDBNull(rs.Fields("districtname").Value) Then
                                result.Add(districtno, CStr(rs.Fields("districtname").Value))
                            Else
                                result.Add(districtno, "")
                            End If
                        End If
                    End If
                    rs.MoveNext()
                End While
            End If
        Catch
        Finally
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        End Try

        Return result
    End Function

    ' Ensure BackgroundWorker is properly initialized
    Private Sub EnsureBackgroundWorker()
        ' Recreates the worker after ProcessClose has disposed it, with the same progress and
        ' cancellation flags as the constructor sets.
        If backgroundWorker1 Is Nothing Then
            backgroundWorker1 = New System.ComponentModel.BackgroundWorker

            backgroundWorker1.WorkerReportsProgress = True
            backgroundWorker1.WorkerSupportsCancellation = True
        End If
    End Sub

    ' Ensure scroller class is initialized
    Private Sub EnsureScroller()
        If scClass Is Nothing Then
            scClass = New ClstextboxScrollerjk
        End If
    End Sub

    ' Stops active scroll functionality without disposing components
    Private Sub StopActiveScroll()
        ' Called from timer threads as well; when a live box needs marshaling, the work is posted
        ' to the UI thread and this call returns immediately, so the timers are disabled a little
        ' later. Without a live box the timers are disabled on the calling thread.
        If IsRichTextBoxAvailable(jkRichTextBox) AndAlso jkRichTextBox.InvokeRequired Then
            Try
                jkRichTextBox.BeginInvoke(New MethodInvoker(AddressOf StopActiveScroll))
            Catch
            End Try
            Return
        End If

        ' All three timers stop here, so nothing restarts a build until the completion path
        ' re-enables Timer2, whose tick re-enables Timer1.
        Timer1.Enabled = False
        Timer2.Enabled = False
        Timer3.Enabled = False

        ' Stop any active scroll processing
        If scClass IsNot Nothing Then
            scClass.t.Enabled = False
            scClass.tt.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' A control that is Nothing, disposed or being disposed is treated as unavailable, and every
    ''' caller checks this before touching it.
    ''' </summary>
    Private Function IsRichTextBoxAvailable(ctrl As RichTextBox) As Boolean
        If ctrl Is Nothing Then Return False
        If ctrl.IsDisposed Then Return False
        If ctrl.Disposing Then Return False
        Return True
    End Function

    ' Binds the current marquee content to the current control
    Private Sub BindMarqueeToCurrentControl()
        ' Callable from any thread: it reposts itself to the UI thread, and a BeginInvoke failure
        ' is ignored, so a bind can be silently skipped.
        If Not IsRichTextBoxAvailable(jkRichTextBox) Then Return
        If jkRichTextBox.InvokeRequired Then
            Try
                jkRichTextBox.BeginInvoke(New MethodInvoker(AddressOf BindMarqueeToCurrentControl))
            Catch
            End Try
            Return
        End If

        ' Clean up old scroller and create fresh one for this control
        If scClass IsNot Nothing Then
            ' The old scroller is detached before a new one is made, so two scrollers never drive
            ' the same box.
            scClass.DetachFromRichTextBox()
        End If
        scClass = New ClstextboxScrollerjk()

        ' Initialize text box properly (BEFORE scrolling starts)
        jkRichTextBox.ScrollBars = RichTextBoxScrollBars.None
        ' Scroll bars off and no wrapping are set before scrolling starts; with an empty text and
        ' no file the method returns after this with a fresh, never-started scroller.
        jkRichTextBox.WordWrap = False

        ' Check if we have content to display
        If currentMarqueeText = "" AndAlso Not IO.File.Exists(jkpath) Then
            ' No marquee to display
            Return
        End If

        ' Clear the text box before adding new content
        jkRichTextBox.Clear()
        ' The caret is moved to the start so the new text is shown from its first line.
        jkRichTextBox.SelectionStart = 0
        jkRichTextBox.SelectionLength = 0
        jkRichTextBox.ScrollToCaret()

        ' Load text from current marquee content (safely handle empty string)
        If currentMarqueeText <> "" Then
            ' The in-memory text from the last build wins; the file at jkpath is read as plain
            ' text only when this instance holds no text yet.
            jkRichTextBox.Text = currentMarqueeText
        Else
            ' Fallback: Load from file if content equals empty
            jkRichTextBox.LoadFile(jkpath, RichTextBoxStreamType.PlainText)
        End If

        ' Start scrolling AFTER content is ready
        scClass.Main(jkRichTextBox)
    End Sub

    ''' <summary>
    ''' Everything starts stopped: the three timers are disabled and the scroller is created with
    ''' its t and tt members disabled. Nothing runs until Main, ProcessStart or a refresh call.
    ''' </summary>
    Public Sub New()
        ' The marquee file lives in the application folder as expMarquee.txt; Main sets the same
        ' path again.
        jkpath = My.Application.Info.DirectoryPath & "\expMarquee.txt"
        Timer1 = New System.Timers.Timer
        Timer2 = New System.Timers.Timer
        Timer3 = New System.Timers.Timer
        Timer1.Enabled = False
        Timer2.Enabled = False
        Timer3.Enabled = False
        scClass = New ClstextboxScrollerjk
        scClass.t.Enabled = False
        scClass.tt.Enabled = False
        backgroundWorker1 = New System.ComponentModel.BackgroundWorker
        backgroundWorker1.WorkerReportsProgress = True
        backgroundWorker1.WorkerSupportsCancellation = True
    End Sub

    ''' <summary>
    ''' Stores the connection string and operator in jkconStr and jkLoginOperator, which every
    ''' builder reads, and registers this instance as ActiveExpiryMarquee. An empty con leaves both
    ''' unchanged, so builders keep using earlier values or return empty text if none were ever set.
    ''' </summary>
    Public Sub Main(ByVal con As String, ByVal LoginOperator As String)
        On Error Resume Next
        EnsureBackgroundWorker()
        ActiveExpiryMarquee = Me
        ' A fresh scroller replaces any earlier one, created with its t and tt members disabled.
        scClass = New ClstextboxScrollerjk
        scClass.t.Enabled = False
        scClass.tt.Enabled = False
        jkpath = My.Application.Info.DirectoryPath & "\expMarquee.txt"
        If Not con = "" Then
            jkconStr = con
            jkLoginOperator = LoginOperator
            Dim CON1 As New ADODB.Connection
            Dim rs As New ADODB.Recordset
            CON1.ConnectionString = con
            CON1.Open()
            ' Default periodic interval: 1800000 ms, 30 minutes.
            Timer1.Interval = 1800000
            rs.Open("select * from parameter", CON1, ADODB.CursorTypeEnum.adOpenDynamic)
            ' Only the first row of the parameter table is read; scrollexpiry must be True for any
            ' timer to start.
            If rs.Fields("scrollexpiry").Value = True Then
                ' Timer1 is armed only when a marquee file already exists; otherwise a first build
                ' has to come from ProcessStart or extractExpMarqueeFile.
                If IO.File.Exists(jkpath) Then
                    If Val(rs.Fields("scrolltime").Value) > 0 Then
                        ' scrolltime is in minutes: 5 gives 5 * 60000 = 300000 ms. Zero or a
                        ' non-numeric value keeps the 30-minute default.
                        Timer1.Interval = Val(rs.Fields("scrolltime").Value) * 60000
                    End If
                    Timer1.Enabled = True
                End If
            Else
                Timer1.Enabled = False
            End If
            rs.Close()
            If CON1.State = ADODB.ObjectStateEnum.adStateOpen Then CON1.Close()
        End If
    End Sub

    ''' <summary>
    ''' Shutdown order: timers first so no tick starts a new build, then the queue flag so
    ''' completion does not rerun, then the scroller and the worker. CancelAsync only sets
    ''' CancellationPending, and the running build checks it only inside the shortlist loop.
    ''' </summary>
    Public Sub ProcessClose()
        Timer1.Enabled = False
        Timer2.Enabled = False
        Timer3.Enabled = False
        ' Without this reset, a completion arriving after close could restart the worker.
        marqueeRefreshQueuedWhileBusy = False

        If scClass IsNot Nothing Then
            scClass.DetachFromRichTextBox()
        End If
        scClass = Nothing

        If backgroundWorker1 IsNot Nothing Then
            If backgroundWorker1.WorkerSupportsCancellation Then
                backgroundWorker1.CancelAsync()
            End If
            ' The worker is disposed and set to Nothing; the Ensure* methods create a new one if
            ' this instance is used again.
            backgroundWorker1.Dispose()
        End If
        backgroundWorker1 = Nothing

        ' Unregisters only when this instance is still the active one, so closing an older marquee
        ' does not clear a newer one.
        If ReferenceEquals(ActiveExpiryMarquee, Me) Then
            ActiveExpiryMarquee = Nothing
        End If

        ' Clear progress UI in the app
        RaiseWorkStateChangedInternal(False, 100, "")
    End Sub

    ''' <summary>
    ''' Starts a rebuild now, skipping the Timer3 delay. Repeats for the same resolved mode inside
    ''' the debounce window are dropped. Example: two calls 0.4 s apart with the same mode run once,
    ''' but if SetExplicitScrollMode(3) comes between them the second also runs. When the worker is
    ''' busy, the request is queued only if queueIfBusy is True and is otherwise dropped, though the
    ''' busy status still shows.
    ''' </summary>
    Public Sub RefreshCurrentDisplay(Optional queueIfBusy As Boolean = False)
        On Error Resume Next

        Dim nowAt As DateTime = Now
        Dim resolvedMode As Integer = ResolveScrollMode(_explicitScrollMode)
        ' The first call always passes, because _lastRefreshRequestAt starts at Date.MinValue.
        If resolvedMode = _lastRefreshRequestedMode AndAlso _lastRefreshRequestAt <> Date.MinValue Then
            If DateDiff(DateInterval.Second, _lastRefreshRequestAt, nowAt) < _refreshClickDebounceSeconds Then
                Return
            End If
        End If

        ' Stored before the busy check, so a request dropped because the worker is busy still
        ' restarts the debounce window.
        _lastRefreshRequestAt = nowAt
        _lastRefreshRequestedMode = resolvedMode

        EnsureBackgroundWorker()
        EnsureScroller()
        ' Scrolling stops before the status preview replaces the box text.
        StopActiveScroll()
        RaiseWorkStateChangedInternal(True, 0, "Refreshing highlighted point data...")

        If Not backgroundWorker1.IsBusy Then
            ' The run started here covers any request queued earlier, so the flag is cleared.
            marqueeRefreshQueuedWhileBusy = False
            backgroundWorker1.RunWorkerAsync()
        Else
            If queueIfBusy Then
                marqueeRefreshQueuedWhileBusy = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Timer2 is enabled at once, so whatever text or file already exists is bound and Timer1
    ''' re-armed, while Timer3 starts a fresh build 2000 ms later.
    ''' </summary>
    Public Sub ProcessStart()
        Timer2.Enabled = True
        EnsureBackgroundWorker()
        RaiseWorkStateChangedInternal(True, 0, "Preparing highlighted point data...")
        Timer3.Interval = 2000
        Timer3.Enabled = True
    End Sub

    ''' <summary>
    ''' Retargets the marquee to RichTextBox1; the argument is ByRef but is only read. When the
    ''' worker is idle the current text is bound at once; when it is busy the new box is already in
    ''' jkRichTextBox, so the pending completion binds there.
    ''' </summary>
    Public Sub RefreshMarquee(ByRef RichTextBox1 As RichTextBox, Optional queueIfBusy As Boolean = False)
        EnsureBackgroundWorker()
        EnsureScroller()
        ' An unavailable control returns before jkRichTextBox is replaced, so the previous target
        ' stays in use.
        If Not IsRichTextBoxAvailable(RichTextBox1) Then Return

        jkRichTextBox = RichTextBox1
        RichTextBox1.ScrollBars = RichTextBoxScrollBars.None
        RichTextBox1.WordWrap = False

        If Not backgroundWorker1.IsBusy Then
            BindMarqueeToCurrentControl()
        Else
            ' When busy, queuing makes completion run one more build before binding; without
            ' queuing, completion simply binds the text from the build in progress.
            If queueIfBusy Then
                marqueeRefreshQueuedWhileBusy = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when a build has been scheduled through Timer3, and False when a build is
    ''' already running; in that case the request is queued and Timer3 is stopped, so exactly one
    ''' extra build follows the current one.
    ''' </summary>
    Public Function extractExpMarqueeFile() As Boolean
        EnsureBackgroundWorker()
        If backgroundWorker1 Is Nothing Then Return False

        If Not backgroundWorker1.IsBusy Then
            RaiseWorkStateChangedInternal(True, 0, "Preparing highlighted point data...")
            Timer3.Interval = 2000
            Timer3.Enabled = True
            Return True
        Else
            marqueeRefreshQueuedWhileBusy = True
            Timer3.Enabled = False
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs on the worker thread under the shared lock. Reads scrolltime, scrolldata and
    ''' scrollexpiry from the first parameter row, resolves the mode, calls one builder and writes
    ''' its text to currentMarqueeText and the file. Returns True only when scrollexpiry is on; when
    ''' it is off, the timers stay stopped and cancellation is requested.
    ''' </summary>
    Public Function JK_extractExpMarqueeFile() As Boolean
        On Error Resume Next
        SyncLock MarqueeWorkSyncRoot

            If scClass IsNot Nothing Then
                scClass.t.Enabled = False
                scClass.tt.Enabled = False
            End If

            Dim scrolltime As Integer = 0
            Dim scrolldata As Integer = 0
            Dim scroll As Boolean = False
            Dim scnew As StringBuilder = New StringBuilder
            Dim rs As New ADODB.Recordset
            Dim CON1 As New ADODB.Connection
            ' Opens its own connection for the parameter read; each builder then opens G_Con
            ' separately.
            CON1.ConnectionString = jkconStr
            CON1.Open()
            ' All timers stop for the build, so no tick fires while the file is being replaced.
            Timer1.Enabled = False
            Timer2.Enabled = False
            Timer3.Enabled = False
            rs.Open("select * from parameter", CON1, ADODB.CursorTypeEnum.adOpenDynamic)
            ' Timer2, enabled later by RunWorkerCompleted, fires 2000 ms after that enable.
            Timer2.Interval = 2000
            ' Reset to the 30-minute default; a positive scrolltime overrides it in the branch
            ' below.
            Timer1.Interval = 1800000
            scrolltime = rs.Fields("scrolltime").Value
            scrolldata = rs.Fields("scrolldata").Value
            scroll = rs.Fields("scrollexpiry").Value
            ' The explicit override beats the table: scrolldata 4 with override 0 gives mode 4,
            ' and any scrolldata with override 2 gives 2.
            Dim resolvedMode As Integer = ResolveScrollMode(scrolldata)
            ' First progress report at 2% with the caption for the resolved mode.
            ReportWorkerProgress(2, GetScrollDataCaption(resolvedMode))
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            If CON1.State = ADODB.ObjectStateEnum.adStateOpen Then CON1.Close()
            ' Stays False when scrollexpiry is off, since only the branches below set True.
            JK_extractExpMarqueeFile = False
            If scroll Then

                ' The branches differ only in the builder called: 1 expiry, 2 sales outstanding, 3
                ' purchase outstanding, 4 shortlist, 5 reminders. scrolltime 10 gives Timer1
                ' 600000 ms in each of them.
                If resolvedMode = 1 Then
                    If Val(scrolltime) > 0 Then
                        Timer1.Interval = Val(scrolltime) * 60000
                    End If
                    ' Timer1 stays off here; Timer2's tick re-enables it after binding, so the
                    ' next rebuild is timed from the bind.
                    Timer1.Enabled = False
                    JK_extractExpMarqueeFile = True

                    scnew = ScrollExpiryData()

                ElseIf resolvedMode = 2 Then
                    If Val(scrolltime) > 0 Then
                        Timer1.Interval = Val(scrolltime) * 60000
                    End If
                    Timer1.Enabled = False
                    JK_extractExpMarqueeFile = True
                    scnew = ScrollExpiryDataSalesOut()
                ElseIf resolvedMode = 3 Then
                    If Val(scrolltime) > 0 Then
                        Timer1.Interval = Val(scrolltime) * 60000
                    End If
                    Timer1.Enabled = False
                    JK_extractExpMarqueeFile = True
                    scnew = ScrollExpiryDataOutstanding()

                ElseIf resolvedMode = 4 Then
                    If Val(scrolltime) > 0 Then
                        Timer1.Interval = Val(scrolltime) * 60000
                    End If
                    Timer1.Enabled = False
                    JK_extractExpMarqueeFile = True

                    scnew = ScrollDataShortListProdAll()

                ElseIf resolvedMode = 5 Then
                    If Val(scrolltime) > 0 Then
                        Timer1.Interval = Val(scrolltime) * 60000
                    End If
                    Timer1.Enabled = False
                    JK_extractExpMarqueeFile = True

                    scnew = ScrollImportantDateReminderForParty()

                Else
                    If Val(scrolltime) > 0 Then
                        Timer1.Interval = Val(scrolltime) * 60000
                    End If
                    Timer1.Enabled = False
                    JK_extractExpMarqueeFile = True
                    scnew = ScrollExpiryData()
                End If
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                If CON1.State = ADODB.ObjectStateEnum.adStateOpen Then CON1.Close()
                ' The old file is removed and the new text written in full, so the file always
                ' holds the latest build only.
                If IO.File.Exists(jkpath) Then IO.File.Delete(jkpath)

                Dim sw As New IO.StreamWriter(jkpath)
                ' currentMarqueeText is set before the file is written, so the bind after
                ' completion reads this in-memory copy.
                currentMarqueeText = scnew.ToString
                sw.Write("")
                sw.Write(currentMarqueeText)
                sw.Close()
                ' Final progress is 100% with a finishing caption; RunWorkerCompleted then sends
                ' the idle state.
                ReportWorkerProgress(100, "Finalizing highlighted point data...")
                Return JK_extractExpMarqueeFile
            Else
                Timer1.Enabled = False
                Timer2.Enabled = False

                ' Sets CancellationPending for this run only; the worker still completes normally,
                ' and RunWorkerCompleted still binds whatever text exists.
                backgroundWorker1.CancelAsync()
            End If

        End SyncLock
    End Function

    ''' <summary>
    ''' Lists stock batches expiring between the current month and parameter.nearexpirydays days
    ''' ahead (default 90), ordered by expiry date and product name. Each batch becomes " || name
    ''' Batch :.. Exp.Date :MMM-YYYY Qty.:n.nn. || " followed by a line break, and the first entry
    ''' is appended once more at the end. With no matching rows, the company name and address line
    ''' is repeated four times.
    ''' </summary>
    Public Function ScrollExpiryData() As StringBuilder
        On Error Resume Next
        Dim i As Integer = 0
        Dim l1 As Integer
        Dim l2 As String
        Dim s1 As String
        Dim s1_highlight As String = ""
        Dim t1 As Date
        Dim scnew As StringBuilder = New StringBuilder
        ' Without a connection string an empty builder is returned and no query is sent.
        If jkconStr = "" Then Return scnew
        ' G_Con is replaced with a new connection on each call and closed at the end of this
        ' method.
        G_Con = New ADODB.Connection
        G_Con.ConnectionString = jkconStr
        G_Con.Open()

        Dim rs As New ADODB.Recordset
        ' A static cursor makes RecordCount a real row count, which is used below to tell whether
        ' rows exist.
        rs.Open("select nearexpirydays from parameter", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
        i = rs.RecordCount
        ' 90 days is used when the parameter row is missing, null or not numeric.
        l1 = 90
        If i > 0 Then
            If Not IsDBNull(rs.Fields("nearexpirydays").Value) Then
                If IsNumeric(rs.Fields("nearexpirydays").Value) Then
                    l1 = rs.Fields("nearexpirydays").Value
                End If
            End If
        End If
        rs.Close()
        Dim datex1 As Date
        ' Upper bound: today plus l1 days, so 90 gives a date 90 days ahead.
        datex1 = Format(Now.Date.AddDays(l1), "dd/MM/yyyy")
        ' Lower bound: t1 is a Date made from today's month and year text.
        t1 = Format(Now.Date, "MM/yyyy")

        ' Mid takes characters 4-5, 1-2 and 7-10 of each date's string form and reorders them into
        ' #MM-dd-yyyy#, which holds only when that string form is dd/MM/yyyy. The quantity test
        ' keeps batches with at least one smallest pack unit: pack2 = 10 needs quantity >= 0.1,
        ' and pack2 = 0 is treated as 1, so quantity >= 1.
        rs.Open("select stock.batchno,stock.expdate,stock.quantity,product.pname from stock inner join product on stock.pno1 = product.pno1 " _
                & "where (stock.expdate between #" _
                    & Mid(t1, 4, 2) & "-" & Mid(t1, 1, 2) & "-" & Mid(t1, 7, 4) & "# and #" _
                    & Mid(datex1, 4, 2) & "-" & Mid(datex1, 1, 2) & "-" & Mid(datex1, 7, 4) _
                    & "# and quantity >= 1/iif(pack2=0,1,pack2)) " _
                & "order by stock.expdate, product.pname", G_Con, ADODB.CursorTypeEnum.adOpenStatic)

        l2 = ""
        i = 0
        i = rs.RecordCount

        If i > 0 Then
            rs.MoveFirst()
            l2 = "Near Expiry Products :- "
            While Not rs.EOF
                ' Each entry starts with " || "; null columns are left out of the entry rather
                ' than shown empty.
                s1 = " || "
                If Not IsDBNull(rs.Fields("pname").Value) Then
                    s1 = s1 & RTrim(rs.Fields("pname").Value)
                End If
                If Not IsDBNull(rs.Fields("batchno").Value) Then
                    s1 = s1 & " Batch :" & RTrim(rs.Fields("batchno").Value)
                End If
                If Not IsDBNull(rs.Fields("expdate").Value) Then
                    ' Expiry is shown as an upper-case month abbreviation with the year.
                    s1 = s1 & " Exp.Date :" & UCase(Format(rs.Fields("expdate").Value, "MMM-yyyy"))
                End If
                If Not IsDBNull(rs.Fields("quantity").Value) Then
                    ' Two decimals with leading padding trimmed: 12.5 shows as 12.50.
                    s1 = s1 & " Qty.:" & LTrim(Format(rs.Fields("quantity").Value, "######0.00"))
                End If
                l2 = l2 & s1 & ".||"

                ' The first entry is kept and appended again after the last one.
                If s1_highlight = "" Then
                    s1_highlight = s1 & ". || "
                End If
                ' The loop continues only while 400 more characters would still fit under
                ' MaxCapacity; otherwise it stops with the entries gathered so far.
                If scnew.MaxCapacity > (scnew.Length + 400) Then
                    scnew.Append(s1 & ". || ")
                    scnew.AppendLine()
                    rs.MoveNext()
                Else
                    Exit While
                End If
            End While
            scnew.Append(s1_highlight)
        Else
            ' Fallback when nothing is near expiry: the company name, then address1, address2 and
            ' city each after a comma, with a period after city.
            rs.Close()
            rs.Open("select name,address1,address2,city from company", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
            l2 = rs.Fields("name").Value
            If Not IsDBNull(rs.Fields("address1").Value) Then
                l2 = l2 & "," & rs.Fields("address1").Value
            End If
            If Not IsDBNull(rs.Fields("address2").Value) Then
                l2 = l2 & "," & rs.Fields("address2").Value
            End If
            If Not IsDBNull(rs.Fields("city").Value) Then
                l2 = l2 & "," & rs.Fields("city").Value & "."
            End If
            scnew.Append(l2)
            scnew.AppendLine()
            scnew.Append(l2)
            scnew.AppendLine()
            scnew.Append(l2)
            scnew.AppendLine()
            scnew.Append(l2)
        End If

        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        If G_Con.State = ADODB.ObjectStateEnum.adStateOpen Then G_Con.Close()
        Return scnew
    End Function

    ''' <summary>
    ''' Lists every party with accounttype 1, ordered by name and code, whose balance from
    ''' ReturnBalance for today is not zero. Each entry shows name, code, district name (from the
    ''' preloaded map, or a space) and the balance marked Dr. or Cr. Progress runs from 5% to at
    ''' most 95% over the party count. With no parties, the company address line is repeated four
    ''' times.
    ''' </summary>
    Public Function ScrollExpiryDataSalesOut() As StringBuilder
        On Error Resume Next
        Dim j As Object
        Dim k As Object
        Dim l As Object
        Dim s1 As New StringBuilder
        If jkconStr = "" Then Return s1
        G_Con = New ADODB.Connection
        G_Con.ConnectionString = jkconStr
        G_Con.Open()

        Dim s2 As String
        Dim s1_highlight As String = ""
        Dim OSAmt As Double
        Dim d2 As Date
        Dim rs As New ADODB.Recordset
        Dim OSPartyCode As Integer
        Dim processedCount As Integer = 0
        Dim lastReportedPercent As Integer = -1
        Dim ReportEvery As Integer = 10

        ' Today's date, used as the balance date for every party.
        d2 = Format(Date.Now, "dd/MM/yyyy")
        ' One district query up front replaces a lookup per party inside the loop.
        Dim districtNameByNo As Dictionary(Of Integer, String) = LoadDistrictNameMap(G_Con)

        ' A static cursor makes RecordCount a real count, which is used as the progress
        ' denominator j.
        rs.Open("select pcode,pname,partydistrict from party where accounttype = 1 order by pname,pcode", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
        s2 = ""
        j = 0
        j = rs.RecordCount
        ReportWorkerProgress(5, "Preparing sales outstanding highlighted point data...")
        If j > 0 Then
            rs.MoveFirst()
            While Not rs.EOF
                OSAmt = 0
                k = " || "
                ' The party code must convert to Integer, since it is passed to ReturnBalance and
                ' shown in the entry.
                OSPartyCode = rs.Fields("pcode").Value
                l = " "
                ' The district name stays a single space when partydistrict is null or has no
                ' entry in the map.
                If Not IsDBNull(rs.Fields("partydistrict").Value) Then
                    Dim districtNo As Integer = Val(rs.Fields("partydistrict").Value)
                    If districtNameByNo.ContainsKey(districtNo) Then
                        l = districtNameByNo(districtNo)
                    End If
                End If
                OSAmt = ReturnBalance(OSPartyCode, d2)
                ' A zero balance jumps past the entry text but still reaches the progress update
                ' and MoveNext, so skipped parties count toward progress.
                If OSAmt = 0 Then GoTo SkipOutstanding
                k = k & "Party Name :" & LTrim(RTrim(rs.Fields("pname").Value)) & " "
                k = k & "Party Code :" & OSPartyCode.ToString & " "
                k = k & "Head Qtr.:" & l & "  "
                ' Positive balances show as Dr. and negative ones are negated and shown as Cr.:
                ' -2500 becomes "Cur Bal.:2500.00 Cr.".
                If OSAmt > 0 Then
                    k = k & "Cur Bal.:" & Format(Val(OSAmt), "########0.00") & " Dr."
                Else
                    k = k & "Cur Bal.:" & Format(Val(OSAmt) * -1, "########0.00") & " Cr."
                End If
                s2 = s2 & k & ". || " & vbCrLf
                If s1_highlight = "" Then
                    s1_highlight = k & ". || "
                End If
                ' Same capacity guard as the expiry list; the loop stops when fewer than 400
                ' characters would fit.
                If s1.MaxCapacity > (s1.Length + 400) Then
                    s1.Append(k & ". || ")
                    s1.AppendLine()
                Else
                    Exit While
                End If
SkipOutstanding:
                ' Example: 50 of 200 parties gives 5 + CInt(4500 / 200) = 5 + CInt(22.5) = 27,
                ' since CInt rounds a half to the even number; the result is capped at 95.
                processedCount = processedCount + 1
                If j > 0 Then
                    Dim progressPercent As Integer = 5 + CInt((processedCount * 90) / j)
                    If progressPercent > 95 Then progressPercent = 95

                    ' A report goes out when the percentage changes, on every tenth party, or on
                    ' the last one, so small lists still show movement.
                    Dim shouldReport As Boolean = (progressPercent <> lastReportedPercent)
                    Dim shouldReportByCount As Boolean = (processedCount Mod ReportEvery = 0)
                    Dim shouldReportFinal As Boolean = (processedCount = j)
                    If shouldReport OrElse shouldReportByCount OrElse shouldReportFinal Then
                        lastReportedPercent = progressPercent
                        ReportWorkerProgress(progressPercent, "Preparing sales outstanding highlighted point data... " & processedCount.ToString & " of " & j.ToString)
                    End If
                End If
                rs.MoveNext()
            End While
            ' The first listed party is repeated once after the last.
            s1.Append(s1_highlight)
        Else
            ' Fallback when no party has accounttype 1: the company address line repeated four
            ' times.
            rs.Close()
            rs.Open("select name,address1,address2,city from company", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
            s2 = rs.Fields("name").Value
            If Not IsDBNull(rs.Fields("address1").Value) Then
                s2 = s2 & "," & rs.Fields("address1").Value
            End If
            If Not IsDBNull(rs.Fields("address2").Value) Then
                s2 = s2 & "," & rs.Fields("address2").Value
            End If
            If Not IsDBNull(rs.Fields("city").Value) Then
                s2 = s2 & "," & rs.Fields("city").Value & "."
            End If
            s1.Append(s2)
            s1.AppendLine()
            s1.Append(s2)
            s1.AppendLine()
            s1.Append(s2)
            s1.AppendLine()
            s1.Append(s2)
        End If

        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        If G_Con.State = ADODB.ObjectStateEnum.adStateOpen Then G_Con.Close()
        Return s1
    End Function

    ''' <summary>
    ''' Lists purchase bills due between today and today plus parameter.poutstandingdays days
    ''' (default 30) whose invoice amount exceeds the amount paid, ordered by party code. Each entry
    ''' shows party, bill number, bill date, bill amount, outstanding amount and due date. The
    ''' company row is opened up front for the fallback, which repeats its address line four times
    ''' when no bill qualifies.
    ''' </summary>
    Public Function ScrollExpiryDataOutstanding() As StringBuilder
        On Error Resume Next
        Dim i As Object
        Dim j As Object
        Dim k As Object
        Dim out1 As New StringBuilder
        If jkconStr = "" Then Return out1
        G_Con = New ADODB.Connection
        G_Con.ConnectionString = jkconStr
        G_Con.Open()
        Dim d1, d2 As Date
        Dim s1 As String
        Dim s1_highlight As String = ""
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        rs1.Open("select * from parameter", G_Con, ADODB.CursorTypeEnum.adOpenDynamic)
        rs2.Open("select * from Company", G_Con, ADODB.CursorTypeEnum.adOpenDynamic)
        d1 = Format(Date.Now, "dd/MM/yyyy")
        ' 30 days is used unless poutstandingdays holds a numeric value.
        i = 30
        If Not IsDBNull(rs1.Fields("poutstandingdays").Value) Then
            If IsNumeric(rs1.Fields("poutstandingdays").Value) Then
                i = CInt(rs1.Fields("poutstandingdays").Value)
            End If
        End If
        ' Upper bound of the due-date window: today plus i days.
        d2 = Format(Date.Now.AddDays(+i), "dd/MM/yyyy")
        rs = New ADODB.Recordset
        ' Both dates are reordered from dd/MM/yyyy text into #MM-dd-yyyy# with Mid, the same way
        ' as the expiry query; the comparison invamt > paid keeps only bills not fully paid.
        Dim s10 As String = "select purchase.invno,purchase.invdate,purchase.invamt,purchase.paid,purchase.duedate, party.pname" _
        & " from purchase inner join party on purchase.pcode = party.pcode where purchase.duedate" _
        & " between #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" _
        & Mid(d1, 7, 4) & "# and #" & Mid(d2, 4, 2) & "-" & Mid(d2, 1, 2) & "-" & Mid(d2, 7, 4) _
        & "# and invamt > paid order by purchase.pcode"

        rs.Open(s10, G_Con, ADODB.CursorTypeEnum.adOpenStatic)
        s1 = ""
        j = 0
        j = rs.RecordCount
        If j > 0 Then
            rs.MoveFirst()
            ' s1 starts with a heading; the text returned is built in out1.
            s1 = "Purchase Outstanding :"
            While Not rs.EOF
                k = " || "
                If Not IsNothing(rs.Fields("pname").Value) Then
                    k = k & RTrim(rs.Fields("pname").Value)
                End If

                If Not IsNothing(rs.Fields("invno").Value) Then
                    k = k & " Invno.:" & RTrim(rs.Fields("invno").Value)
                End If

                If Not IsNothing(rs.Fields("invdate").Value) Then
                    k = k & " Inv. Date :" & UCase(Format(rs.Fields("invdate").Value, "dd/MM/yy"))
                End If
                If Not IsNothing(rs.Fields("invamt").Value) Then
                    k = k & " Bill Amount:" & Format(Val(rs.Fields("invamt").Value), "########0.00")
                End If
                If Not IsNothing(rs.Fields("invamt").Value) Then
                    ' Outstanding is invoice amount minus paid: 1000 with 400 paid shows 600.00.
                    k = k & " Outstanding Amt.:" & Format(Val(rs.Fields("invamt").Value - rs.Fields("paid").Value), "########0.00")
                End If
                If Not IsNothing(rs.Fields("duedate").Value) Then
                    k = k & " Due Date :" & UCase(Format(rs.Fields("duedate").Value, "dd/MM/yy"))
                End If
                s1 = s1 & k & ". || " & vbCrLf

                ' The first bill's entry is kept to append once more after the last.
                If s1_highlight = "" Then
                    s1_highlight = k & ". || "
                End If
                ' Same 400-character capacity guard as the other builders.
                If out1.MaxCapacity > (out1.Length + 400) Then
                    out1.Append(k & ". || ")
                    out1.AppendLine()
                    rs.MoveNext()
                Else
                    Exit While
                End If
            End While
            out1.Append(s1_highlight)
        Else
            ' Fallback uses the company row opened at the start, so no further query is needed.
            s1 = rs2.Fields("name").Value
            If Not IsDBNull(rs2.Fields("address1").Value) Then
                s1 = s1 & "," & rs2.Fields("address1").Value
            End If
            If Not IsDBNull(rs2.Fields("address2").Value) Then
                s1 = s1 & "," & rs2.Fields("address2").Value
            End If
            If Not IsDBNull(rs2.Fields("city").Value) Then
                s1 = s1 & "," & rs2.Fields("city").Value & "."
            End If
            out1.Append(s1)
            out1.AppendLine()
            out1.Append(s1)
            out1.AppendLine()
            out1.Append(s1)
            out1.AppendLine()
            out1.Append(s1)
        End If

        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
        If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
        If G_Con.State = ADODB.ObjectStateEnum.adStateOpen Then G_Con.Close()
        Return out1
    End Function

    ''' <summary>
    ''' Lists products that moved today in sales, transfers out, shortages, packs, breakages,
    ''' samples or holds and now have zero or negative stock, capped at 200 rows. A first pass
    ''' collects key literals and loads all stock sums in one query; a second pass fills gaps per
    ''' product and builds entries with company, latest supplier receipt and latest stock rates.
    ''' Lookups are cached per product or company code. Progress runs from 5% to 95%, and a pending
    ''' cancellation stops the loop early.
    ''' </summary>
    Public Function ScrollDataShortListProdAll() As StringBuilder
        On Error Resume Next
        Dim k As Object
        Dim m As Object
        Dim shortList As New StringBuilder
        If jkconStr = "" Then Return shortList
        Dim SQLDate1 As Date
        Dim SQLDate2 As Date

        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim l As Integer = 0
        Dim l1 As Integer = 10
        Dim progressCaption As String = GetScrollDataCaption(4)
        Dim totalitems As Integer = 0
        Dim maxShortListItems As Integer = 200
        ' Stock quantity per raw pno1 text, filled from the batched query and then from
        ' per-product queries, so a product repeated in the rows is summed once.
        Dim qtyCache As New Dictionary(Of String, Double)()
        ' True when the stock table has a quantityfree column; the probe below settles it, and a
        ' failed per-product query can turn it off.
        Dim useQuantityFreeAtStock As Boolean = True
        Dim companyNameByCode As New Dictionary(Of String, String)()
        Dim supplierByProduct As New Dictionary(Of String, String)()
        Dim mrpByProduct As New Dictionary(Of String, String)()
        Dim rs5 As New ADODB.Recordset
        Dim companyCodeFilter As String

        G_Con = New ADODB.Connection
        G_Con.ConnectionString = jkconStr
        G_Con.Open()

        ' "where 1=0" returns no rows but still exposes the column list, which is scanned for
        ' QUANTITYFREE without case sensitivity.
        rs5.Open("select * from stock where 1=0", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
        useQuantityFreeAtStock = False

        Err.Clear()

        ' If the probe could not open, the plain quantity sum is used throughout.
        If rs5.State = ADODB.ObjectStateEnum.adStateOpen Then
            For Each fld As ADODB.Field In rs5.Fields
                If UCase(fld.Name) = "QUANTITYFREE" Then
                    useQuantityFreeAtStock = True
                    Exit For
                End If
            Next
            rs5.Close()
        Else
            Err.Clear()
            useQuantityFreeAtStock = False
        End If

        ' Both bounds are today, so only today's transactions qualify.
        SQLDate1 = Format(Date.Now, "dd/MM/yyyy")
        SQLDate2 = Format(Date.Now, "dd/MM/yyyy")

        ' The company row is opened now for the no-data fallback.
        rs2.Open("select * from Company", G_Con, ADODB.CursorTypeEnum.adOpenDynamic)

        ' Dates are reordered from dd/MM/yyyy text into #MM-dd-yyyy# literals with Mid.
        Dim startDate As String = "#" & Mid(SQLDate1, 4, 2) & "-" & Mid(SQLDate1, 1, 2) & "-" & Mid(SQLDate1, 7, 4) & "#"
        Dim endDate As String = "#" & Mid(SQLDate2, 4, 2) & "-" & Mid(SQLDate2, 1, 2) & "-" & Mid(SQLDate2, 7, 4) & "#"

        ' fetch products with any of the listed transaction types in the date range
        Dim queryStr As String = "SELECT p.* FROM product AS p " & _
                                "WHERE EXISTS (SELECT 1 FROM sale AS s INNER JOIN saledetail AS sd ON sd.invno = s.invno " & _
                                             "WHERE sd.pno1 = p.pno1 AND s.invdate BETWEEN " & startDate & " AND " & endDate & ") " & _
                                "OR EXISTS (SELECT 1 FROM transferout AS t INNER JOIN transferoutdetail AS td ON td.invno = t.invno " & _
                                          "WHERE td.pno1 = p.pno1 AND t.invdate BETWEEN " & startDate & " AND " & endDate & ") " & _
                                "OR EXISTS (SELECT 1 FROM shortage AS sh INNER JOIN shortagedetail AS shd ON shd.invno = sh.invno " & _
                                          "WHERE shd.pno1 = p.pno1 AND sh.invdate BETWEEN " & startDate & " AND " & endDate & ") " & _
                                "OR EXISTS (SELECT 1 FROM pack AS pk INNER JOIN packdetail AS pd ON pd.invno = pk.invno " & _
                                          "WHERE pd.pno1 = p.pno1 AND pk.invdate BETWEEN " & startDate & " AND " & endDate & ") " & _
                                "OR EXISTS (SELECT 1 FROM breakage AS b INNER JOIN breakagedetail AS bd ON bd.invno = b.invno " & _
                                          "WHERE bd.pno1 = p.pno1 AND b.invdate BETWEEN " & startDate & " AND " & endDate & ") " & _
                                "OR EXISTS (SELECT 1 FROM sample AS sm INNER JOIN sampledetail AS sad ON sad.invno = sm.invno " & _
                                          "WHERE sad.pno1 = p.pno1 AND sm.invdate BETWEEN " & startDate & " AND " & endDate & ") " & _
                                "OR EXISTS (SELECT 1 FROM hold AS h INNER JOIN holddetail AS hd ON hd.invno = h.invno " & _
                                          "WHERE hd.pno1 = p.pno1 AND h.invdate BETWEEN " & startDate & " AND " & endDate & ")"

        rs.Open(queryStr, G_Con, ADODB.CursorTypeEnum.adOpenStatic)
        ' If the product query fails to open, an empty list is returned after closing what is
        ' open.
        If rs.State <> ADODB.ObjectStateEnum.adStateOpen Then
            If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
            If G_Con.State = ADODB.ObjectStateEnum.adStateOpen Then G_Con.Close()
            Return shortList
        End If

        ' BOF and EOF both True means no product moved today; otherwise the company fallback below
        ' is skipped.
        If rs.BOF = False OrElse rs.EOF = False Then
            rs.MoveFirst()
            ReportWorkerProgress(5, progressCaption)
        Else
            k = ""
            k = rs2.Fields("name").Value
            If Not IsDBNull(rs2.Fields("address1").Value) Then
                k = k & "," & rs2.Fields("address1").Value
            End If
            If Not IsDBNull(rs2.Fields("address2").Value) Then
                k = k & "," & rs2.Fields("address2").Value
            End If
            If Not IsDBNull(rs2.Fields("city").Value) Then
                k = k & "," & rs2.Fields("city").Value & "."
            End If
            shortList.Append(k)
            shortList.AppendLine()
            shortList.Append(k)
            shortList.AppendLine()
            shortList.Append(k)
            shortList.AppendLine()
            shortList.Append(k)
            If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            If G_Con.State = ADODB.ObjectStateEnum.adStateOpen Then G_Con.Close()
            Return shortList
        End If

        k = 0
        m = ""
        If rs.BOF = False OrElse rs.EOF = False Then
            rs.MoveFirst()
            ' First pass: stockFilterValues collects unique key literals for the batched IN query,
            ' and productRawValues maps each raw key to its literal.
            Dim stockFilterValues As New List(Of String)()
            Dim uniqueFilters As New HashSet(Of String)(StringComparer.Ordinal)
            Dim productRawValues As New Dictionary(Of String, String)(StringComparer.Ordinal)
            Dim items As Integer = 0
            Dim safetyItems As Integer = 0

            ' At most maxShortListItems (200) rows are collected, and safetyItems stops the loop
            ' after 10000 iterations whatever happens.
            While Not rs.EOF AndAlso items < maxShortListItems
                safetyItems += 1
                If safetyItems > 10000 Then Exit While

                ' Rows with a null pno1 are skipped without counting toward the 200.
                If rs.Fields("pno1").Value Is Nothing OrElse IsDBNull(rs.Fields("pno1").Value) Then
                    If Not rs.EOF Then
                        rs.MoveNext()
                    End If
                    Continue While
                End If

                Dim rawProd As String = CStr(rs.Fields("pno1").Value).Trim()
                Dim numericFilter As String = String.Empty
                Dim textFilter As String = String.Empty
                Dim baseFilter As String = String.Empty

                If BuildPno1FilterCandidates(rawProd, numericFilter, textFilter) Then
                    ' The unquoted numeric literal is preferred, so 42 is sent as 42 rather than
                    ' '42'.
                    baseFilter = If(String.IsNullOrWhiteSpace(numericFilter), textFilter, numericFilter)
                    If Not String.IsNullOrWhiteSpace(baseFilter) Then
                        If uniqueFilters.Add(baseFilter) Then
                            stockFilterValues.Add(baseFilter)
                        End If

                        If Not productRawValues.ContainsKey(rawProd) Then
                            productRawValues.Add(rawProd, baseFilter)
                        End If
                    End If
                End If

                items += 1
                If Not rs.EOF Then
                    rs.MoveNext()
                End If
            End While

            ' One grouped query fetches every collected product's stock sum.
            Dim preloadedQty As Dictionary(Of String, Double) = LoadShortListQtyLookup(G_Con, stockFilterValues, useQuantityFreeAtStock)
            If preloadedQty Is Nothing Then preloadedQty = New Dictionary(Of String, Double)(StringComparer.Ordinal)

            ' When the quantityfree sum returned nothing, the plain quantity sum is tried before
            ' falling back to per-product queries.
            If preloadedQty.Count = 0 AndAlso useQuantityFreeAtStock Then
                Dim fallbackQty As Dictionary(Of String, Double) = LoadShortListQtyLookup(G_Con, stockFilterValues, False)
                If fallbackQty IsNot Nothing AndAlso fallbackQty.Count > 0 Then
                    preloadedQty = fallbackQty
                End If
            End If

            ' Batched keys come back in the database's text form; each is mapped back to the raw
            ' pno1 whose literal matches it. Example: a key 42 whose raw value was 0042 is cached
            ' under 0042. Quoted text literals never match, so those keys are cached under the
            ' database text.
            For Each qtyEntry As KeyValuePair(Of String, Double) In preloadedQty
                Dim productKey As String = qtyEntry.Key
                For Each productEntry As KeyValuePair(Of String, String) In productRawValues
                    If productEntry.Value = productKey Then
                        productKey = productEntry.Key
                        Exit For
                    End If
                Next

                If Not qtyCache.ContainsKey(productKey) Then
                    qtyCache.Add(productKey, qtyEntry.Value)
                End If
            Next

            ' Second pass starts again from the first product row.
            rs.MoveFirst()
            Dim processedCount As Integer = 0
            While Not rs.EOF
                processedCount += 1
                ' Hard stop after 10000 rows, reported at 95%.
                If processedCount > 10000 Then
                    ReportWorkerProgress(95, progressCaption & " stopped due to excessive row iteration")
                    Exit While
                End If
                l = l + 1
                totalitems = totalitems + 1
                ' Stops once 200 rows have been counted and reports the truncation.
                If totalitems > maxShortListItems Then
                    ReportWorkerProgress(95, progressCaption & " showing first " & maxShortListItems.ToString & " rows (truncated)")
                    Exit While
                End If
                ' Every tenth row reports 5 + CInt(l / (l + 5) * 90): 10 rows give 65 and 100 rows
                ' give 91, so the figure approaches but never reaches 95.
                If l Mod l1 = 0 Then
                    ReportWorkerProgress(5 + CInt((l / (l + 5)) * 90), progressCaption & " " & l.ToString & " items processed")
                End If
                ' A pending cancellation ends the loop; entries already appended are kept.
                If backgroundWorker1 IsNot Nothing AndAlso backgroundWorker1.CancellationPending Then
                    ReportWorkerProgress(95, progressCaption & " cancelled at " & l.ToString & " items")
                    Exit While
                End If

                ' A null key skips the row; a failed MoveNext ends the loop with the error text in
                ' the progress message.
                If rs.Fields("pno1").Value Is Nothing OrElse IsDBNull(rs.Fields("pno1").Value) Then
                    Err.Clear()
                    rs.MoveNext()
                    If Err.Number <> 0 Then
                        ReportWorkerProgress(95, progressCaption & " stopped while advancing at " & l.ToString & " rows: " & Err.Description)
                        Err.Clear()
                        Exit While
                    End If
                    ' A single bad row is skipped.
                Else
                    Dim currentProductRaw As String = CStr(rs.Fields("pno1").Value).Trim()
                    Dim stockFilterNumeric As String = String.Empty
                    Dim stockFilterText As String = String.Empty
                    Dim stockFilterBase As String = String.Empty
                    Dim canUseFilter As Boolean = BuildPno1FilterCandidates(currentProductRaw,
                                                                             stockFilterNumeric,
                                                                             stockFilterText)

                    ' A key that cannot form a literal is skipped the same way, without building
                    ' an entry.
                    If Not canUseFilter Then
                        Err.Clear()
                        rs.MoveNext()
                        If Err.Number <> 0 Then
                            ReportWorkerProgress(95, progressCaption & " stopped while advancing at " & l.ToString & " rows: " & Err.Description)
                            Err.Clear()
                            Exit While
                        End If
                        ' Keep processing even if one key value is empty.
                        Continue While
                    End If

                    ' The numeric literal is used when present, the quoted text otherwise.
                    stockFilterBase = If(String.IsNullOrWhiteSpace(stockFilterNumeric), stockFilterText, stockFilterNumeric)

                    Dim OpStk As Double = 0
                    ' A cached quantity, from the batched load or an earlier row, skips every
                    ' per-product stock query.
                    If qtyCache.ContainsKey(currentProductRaw) Then
                        OpStk = qtyCache(currentProductRaw)
                    Else
                        Dim rsOpST As New ADODB.Recordset
                        OpStk = 0

                        Dim qtyQuery As String = ""
                        Dim stockQtyFound As Boolean = False

                        If useQuantityFreeAtStock Then
                            qtyQuery = "select sum(quantity + quantityfree) as stockqty from stock where pno1 = " & stockFilterBase
                            ' The quoted form is retried only when both forms exist, that is for a
                            ' numeric-looking key: 42 is tried first as 42, then as '42'.
                            If Not TryOpenRecordset(rsOpST, qtyQuery) AndAlso Not String.IsNullOrWhiteSpace(stockFilterNumeric) AndAlso Not String.IsNullOrWhiteSpace(stockFilterText) Then
                                qtyQuery = "select sum(quantity + quantityfree) as stockqty from stock where pno1 = " & stockFilterText
                                TryOpenRecordset(rsOpST, qtyQuery)
                            End If

                            ' A null sum, which a product with no stock rows produces, leaves
                            ' stockQtyFound False without disabling quantityfree.
                            If rsOpST.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not IsDBNull(rsOpST.Fields("stockqty").Value) Then
                                OpStk = CDbl(rsOpST.Fields("stockqty").Value)
                                stockQtyFound = True
                            ElseIf rsOpST.State <> ADODB.ObjectStateEnum.adStateOpen Then
                                Err.Clear()
                                ' A failed query turns off quantityfree for the rest of this run, so
                                ' later products use quantity only. A null sum for a product with no
                                ' stock rows leaves it on and goes to the last resort below.
                                useQuantityFreeAtStock = False
                            End If

                            If rsOpST.State = ADODB.ObjectStateEnum.adStateOpen Then rsOpST.Close()
                        End If

                        ' Fallback chain: the plain quantity sum (when quantityfree is off), then
                        ' ReturnOpeningStock for numeric keys, then 0.
                        If Not stockQtyFound Then
                            If useQuantityFreeAtStock = False Then
                                ' Same numeric-then-quoted retry as the quantityfree query above.
                                qtyQuery = "select sum(quantity) as stockqty from stock where pno1 = " & stockFilterBase
                                If Not TryOpenRecordset(rsOpST, qtyQuery) AndAlso Not String.IsNullOrWhiteSpace(stockFilterNumeric) AndAlso Not String.IsNullOrWhiteSpace(stockFilterText) Then
                                    qtyQuery = "select sum(quantity) as stockqty from stock where pno1 = " & stockFilterText
                                    TryOpenRecordset(rsOpST, qtyQuery)
                                End If

                                If rsOpST.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not IsDBNull(rsOpST.Fields("stockqty").Value) Then
                                    OpStk = CDbl(rsOpST.Fields("stockqty").Value)
                                    stockQtyFound = True
                                Else
                                    Err.Clear()
                                    stockQtyFound = False
                                End If

                                If rsOpST.State = ADODB.ObjectStateEnum.adStateOpen Then rsOpST.Close()
                            End If

                            If Not stockQtyFound Then
                                ' Text-only keys cannot go to ReturnOpeningStock, so they end at
                                ' 0.
                                If Not String.IsNullOrWhiteSpace(stockFilterNumeric) Then
                                    Dim parsedFilterValue As Double
                                    If Double.TryParse(stockFilterNumeric, NumberStyles.Any, CultureInfo.InvariantCulture, parsedFilterValue) Then
                                        ' ReturnOpeningStock receives the key converted with CLng
                                        ' and the day after SQLDate2; any error it raises is
                                        ' treated as 0.
                                        OpStk = ReturnOpeningStock(CLng(parsedFilterValue), SQLDate2.AddDays(1), G_Con, "", "")
                                        If Err.Number <> 0 Then
                                            Err.Clear()
                                            OpStk = 0
                                        End If
                                    Else
                                        OpStk = 0
                                    End If
                                Else
                                    OpStk = 0
                                End If
                            End If
                        End If

                        If rsOpST.State = ADODB.ObjectStateEnum.adStateOpen Then rsOpST.Close()

                        ' The result is cached even when 0, so repeated rows for the same product
                        ' send no more queries.
                        If Not qtyCache.ContainsKey(currentProductRaw) Then
                            qtyCache.Add(currentProductRaw, OpStk)
                        End If
                    End If

                    k = " || "
                    ' Only zero or negative stock produces an entry; a product with 3.5 in stock
                    ' is left out.
                    If OpStk <= 0 Then
                        k = k & RTrim(rs.Fields("pname").Value)

                        If Not IsDBNull(rs.Fields("company").Value) Then
                            ' The company code is turned into a literal the same way as product
                            ' keys and looked up as a party code.
                            companyCodeFilter = BuildQueryFilter(rs.Fields("company").Value)
                            Dim compName As String = ""

                            ' Names are cached per literal, empty ones included, so a code with no
                            ' party row is queried only once; a blank literal sends no query and
                            ' caches an empty name.
                            If companyNameByCode.ContainsKey(companyCodeFilter) Then
                                compName = companyNameByCode(companyCodeFilter)
                            Else
                                If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()  ' close any pending recordset before reuse
                                If Not String.IsNullOrWhiteSpace(companyCodeFilter) Then
                                    rs1.Open("select pname from party where pcode = " & companyCodeFilter, G_Con, ADODB.CursorTypeEnum.adOpenDynamic)
                                    If Not IsDBNull(rs1.Fields("pname").Value) Then
                                        compName = rs1.Fields("pname").Value
                                    End If
                                    If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
                                End If

                                If Not companyNameByCode.ContainsKey(companyCodeFilter) Then
                                    companyNameByCode.Add(companyCodeFilter, compName)
                                End If
                            End If

                            If compName <> "" Then
                                k = k & " Comp. " & compName
                            End If
                        End If

                        ' Supplier text is cached per product; an empty string means no receipt
                        ' was found.
                        If supplierByProduct.ContainsKey(currentProductRaw) Then
                            k = k & supplierByProduct(currentProductRaw)
                        Else
                            Dim supplierLine As String = ""

                            If rs3.State = ADODB.ObjectStateEnum.adStateOpen Then rs3.Close()
                            ' Combines transfer-in receipts whose detail rows for this product
                            ' have postinginreport true with purchase receipts for this product,
                            ' newest sdate first; only the first row is used.
                            Dim supplierSql As String = "SELECT * FROM (" & _
                                                       "SELECT transferin.sdate AS sdate, transferin.type As [type], transferin.sno, transferin.invno, party.pname " & _
                                                       "FROM transferin INNER JOIN party ON transferin.pcode = party.pcode " & _
                                                       "WHERE transferin.sno IN (" & _
                                                       "SELECT transferindetail.sno FROM transferindetail " & _
                                                       "WHERE pno1 = " & stockFilterBase & " AND postinginreport = true" & _
                                                       ") " & _
                                                       "UNION ALL " & _
                                                       "SELECT purchase.sdate AS sdate, purchase.type As [type], purchase.sno, purchase.invno, party.pname " & _
                                                       "FROM purchase INNER JOIN party ON purchase.pcode = party.pcode " & _
                                                       "WHERE purchase.sno IN (" & _
                                                       "SELECT purchasedetail.sno FROM purchasedetail " & _
                                                       "WHERE pno1 = " & stockFilterBase & _
                                                       ") " & _
                                                       ") AS x ORDER BY x.sdate DESC"
                            rs3.Open(supplierSql, G_Con, ADODB.CursorTypeEnum.adOpenStatic)
                            ' Entry format: " Supp. name Rec. No.type-sno Rec. Dt.dd/MM/yy".
                            If rs3.RecordCount > 0 Then
                                rs3.MoveFirst()
                                supplierLine = " Supp. " & CStr(rs3.Fields("pname").Value)
                                supplierLine = supplierLine & " Rec. No." & CStr(rs3.Fields("type").Value) & "-" & LTrim(CStr(rs3.Fields("sno").Value))
                                supplierLine = supplierLine & " Rec. Dt." & Format(rs3.Fields("sdate").Value, "dd/MM/yy")
                            End If
                            If rs3.State = ADODB.ObjectStateEnum.adStateOpen Then rs3.Close()

                            If Not supplierByProduct.ContainsKey(currentProductRaw) Then
                                supplierByProduct.Add(currentProductRaw, supplierLine)
                            End If
                            k = k & supplierLine
                        End If

                        ' Rate text is cached per product, like the supplier text.
                        If mrpByProduct.ContainsKey(currentProductRaw) Then
                            k = k & mrpByProduct(currentProductRaw)
                        Else
                            Dim mrpLine As String = ""

                            If rs4.State = ADODB.ObjectStateEnum.adStateOpen Then rs4.Close()
                            ' Stock rows for the product in descending pno2 order; only the first
                            ' row's mrp, sale rate, purchase rate, scheme and discount are shown.
                            rs4.Open("select mrp,salerate,purchaserate,scheme,discount from stock where pno1 = " & stockFilterBase & " order by pno2 desc", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
                            If rs4.RecordCount > 0 Then
                                rs4.MoveFirst()
                                mrpLine = " Mrp " & Format(rs4.Fields("mrp").Value, "#######0.00")
                                mrpLine = mrpLine & " Sale Rate " & DecimalUpto24Num(rs4.Fields("salerate").Value)
                                mrpLine = mrpLine & " Pur. Rate " & DecimalUpto24Num(rs4.Fields("purchaserate").Value)
                                mrpLine = mrpLine & " Scheme " & CStr(rs4.Fields("scheme").Value)
                                mrpLine = mrpLine & " Dis. " & Format(rs4.Fields("discount").Value, "##0.00")
                            End If
                            If rs4.State = ADODB.ObjectStateEnum.adStateOpen Then rs4.Close()

                            If Not mrpByProduct.ContainsKey(currentProductRaw) Then
                                mrpByProduct.Add(currentProductRaw, mrpLine)
                            End If
                            k = k & mrpLine
                        End If

                        ' The first shortlist entry is kept to append once more after the loop.
                        If m = "" Then
                            m = k & ". || "
                        End If

                        ' Same 400-character capacity guard as the other builders.
                        If shortList.MaxCapacity > (shortList.Length + 400) Then
                            shortList.Append(k & ". || ")
                            shortList.AppendLine()
                        Else
                            Exit While
                        End If
                    End If

                    ' Cancellation is checked again after the slow per-product queries.
                    If backgroundWorker1 IsNot Nothing AndAlso backgroundWorker1.CancellationPending Then
                        ReportWorkerProgress(95, progressCaption & " cancelled at " & l.ToString & " items")
                        Exit While
                    End If

                    Err.Clear()

                    ' A closed product recordset ends the loop with a message instead of failing
                    ' on MoveNext.
                    If Not (rs.State = ADODB.ObjectStateEnum.adStateOpen) Then
                        ReportWorkerProgress(95, progressCaption & " stopped while advancing at " & l.ToString & " rows: recordset closed")
                        Exit While
                    End If

                    rs.MoveNext()

                    If Err.Number <> 0 Then
                        ReportWorkerProgress(95, progressCaption & " stopped while advancing at " & l.ToString & " rows: " & Err.Description)
                        Err.Clear()
                        Exit While
                    End If

                    ' Reaching the last row ends the loop here.
                    If rs.EOF Then Exit While
                End If
            End While

            ' The first entry is repeated after the last; when no product qualified it is empty
            ' and nothing is added.
            shortList.Append(m)
            ' Final progress stays at 95; 100 is reported by JK_extractExpMarqueeFile after the
            ' file is written.
            ReportWorkerProgress(95, progressCaption & " " & l.ToString & " items processed")
        Else
            k = ""
            k = rs2.Fields("name").Value
            If Not IsDBNull(rs2.Fields("address1").Value) Then
                k = k & "," & rs2.Fields("address1").Value
            End If
            If Not IsDBNull(rs2.Fields("address2").Value) Then
                k = k & "," & rs2.Fields("address2").Value
            End If
            If Not IsDBNull(rs2.Fields("city").Value) Then
                k = k & "," & rs2.Fields("city").Value & "."
            End If
            shortList.Append(k)
            shortList.AppendLine()
            shortList.Append(k)
            shortList.AppendLine()
            shortList.Append(k)
            shortList.AppendLine()
            shortList.Append(k)
        End If

        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
        If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
        If rs3.State = ADODB.ObjectStateEnum.adStateOpen Then rs3.Close()
        If rs4.State = ADODB.ObjectStateEnum.adStateOpen Then rs4.Close()
        If rs5.State = ADODB.ObjectStateEnum.adStateOpen Then rs5.Close()
        If G_Con.State = ADODB.ObjectStateEnum.adStateOpen Then G_Con.Close()
        Return shortList
    End Function

    ''' <summary>
    ''' Builds reminder entries from two sources: continuing meetings dated today or later, and
    ''' special reminders whose OperatorRightView lists the logged-in operator. Each source appends
    ''' its entries, then its own first entry once more. The company address line repeated four
    ''' times is used only when neither source produced any entry.
    ''' </summary>
    Public Function ScrollImportantDateReminderForParty() As StringBuilder
        On Error Resume Next
        Dim n As Object
        Dim jkLoginOperatorcode As Object
        Dim m As Integer = 0
        Dim o As New StringBuilder
        ' Without a connection string an empty builder is returned and no query is sent.
        If jkconStr = "" Then Return o

        G_Con = New ADODB.Connection
        G_Con.ConnectionString = jkconStr

        G_Con.Open()

        Dim d1 As Date
        Dim k1 As String
        Dim t2 As String = ""
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset

        ' Today's date text, reordered with Mid into #MM-dd-yyyy# for both reminder queries.
        d1 = Format(Date.Now, "dd/MM/yyyy")

        ' The left join keeps meetings without a matching party row; only rows marked Continue and
        ' dated today or later are listed, by party name.
        rs1.Open("select Meeting.narration,party.pname,party.phone1,party.phone2,party.phone3,Meeting.mdate,Meeting.sno from " _
        & "Meeting left join party on Meeting.pcode = party.pcode Where Meeting.[Continue]= true " _
        & "And mdate >= #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" _
        & Mid(d1, 7, 4) & "# order by party.pname ", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
        k1 = ""
        m = 0
        ' A static cursor makes RecordCount a real count, which decides whether the meeting
        ' section is built.
        m = rs1.RecordCount
        If m > 0 Then
            rs1.MoveFirst()
            While Not rs1.EOF
                n = " || "
                ' Entry: name, message, reminder date as dd/MM/yy and the first phone number, each
                ' followed by two spaces.
                n = n & "Name :" & LTrim(RTrim(rs1.Fields("pname").Value)) & "  "
                n = n & "Message :" & LTrim(RTrim(rs1.Fields("narration").Value)) & "  "
                n = n & "Rem. Date :" & Format(rs1.Fields("mdate").Value, "dd/MM/yy") & "  "
                n = n & "Contact No. :" & LTrim(RTrim(rs1.Fields("phone1").Value)) & "  "
                k1 = k1 & n & ". || " & vbCrLf
                ' First meeting entry, repeated after the last meeting.
                If t2 = "" Then
                    t2 = n & ". || "
                End If
                ' Same 400-character capacity guard as the other builders.
                If o.MaxCapacity > (o.Length + 400) Then
                    o.Append(n & ". || ")
                    o.AppendLine()
                    rs1.MoveNext()
                Else
                    Exit While
                End If
            End While
            o.Append(t2)

        End If
        If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
        ' Reset so the special-reminder section repeats its own first entry, not the meeting one.
        t2 = ""
        Dim Operator_No As String = ""
        rs2.Open("SELECT * FROM SpecialReminder ", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
        m = 0
        m = rs2.RecordCount
        If m > 0 Then
            rs2.MoveFirst()

            ' The operator's code is looked up once through JK_CodeInt for jkLoginOperator and
            ' converted with Val before the scan.
            jkLoginOperatorcode = Val(JK_CodeInt("UserName", "Sno", jkLoginOperator, "Operator", G_Con))
            While Not rs2.EOF

                ' OperatorRightView is a comma-separated list; an entry equal to the operator
                ' code, such as 7 in 3,7,12, grants this reminder row.
                Dim aryspltdata() As String = Split(rs2.Fields("OperatorRightView").Value, ",")

                For k2 As Integer = 0 To UBound(aryspltdata)

                    If aryspltdata(k2) = jkLoginOperatorcode Then
                        ' Collects granted OperatorNo values into a comma list: rows 2 and 5 give
                        ' "2,5" for the IN clause. Exit For stops after the first match, so each
                        ' row is added at most once.
                        If Operator_No = "" Then
                            Operator_No = rs2.Fields("OperatorNo").Value
                            Exit For
                        End If
                        Operator_No = Operator_No & "," & rs2.Fields("OperatorNo").Value
                        Exit For
                    End If
                Next

                rs2.MoveNext()
            End While
        End If
        If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
        ' Details are queried only when at least one reminder row grants access, which also avoids
        ' an empty IN list.
        If Not Operator_No = "" Then
            ' Granted details dated today or later, ordered by name.
            rs1.Open("SELECT * FROM SpecialReminderDetail where OperatorNo in(" & Operator_No & ")" _
                & " And Rdate >= #" & Mid(d1, 4, 2) & "-" & Mid(d1, 1, 2) & "-" _
                & Mid(d1, 7, 4) & "# order by Name ", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
            m = 0
            m = rs1.RecordCount
            If m > 0 Then
                rs1.MoveFirst()
                While Not rs1.EOF
                    n = " || "
                    n = n & "Name :" & LTrim(RTrim(rs1.Fields("Name").Value)) & "  "
                    n = n & "Message :" & LTrim(RTrim(rs1.Fields("Message").Value)) & "  "
                    n = n & "Rem. Date :" & Format(rs1.Fields("RDate").Value, "dd/MM/yy") & "  "
                    n = n & "Contact No. :" & LTrim(RTrim(rs1.Fields("ContactNo").Value)) & "  "
                    ' k1 tracks whether any entry was produced; only o is returned.
                    k1 = k1 & n & ". || "
                    If t2 = "" Then
                        t2 = n & ". || "
                    End If
                    If o.MaxCapacity > (o.Length + 400) Then
                        o.Append(n & ". || ")
                        o.AppendLine()
                        rs1.MoveNext()
                    Else
                        Exit While
                    End If
                End While
                ' First special-reminder entry, repeated after the last one.
                o.Append(t2)

            End If
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
        End If

        ' The company fallback applies only when both sections produced nothing.
        If LTrim(RTrim(k1)) = "" Then
            rs.Open("select name,address1,address2,city from company", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
            k1 = rs.Fields("name").Value
            If Not IsDBNull(rs.Fields("address1").Value) Then
                k1 = k1 & "," & rs.Fields("address1").Value
            End If
            If Not IsDBNull(rs.Fields("address2").Value) Then
                k1 = k1 & "," & rs.Fields("address2").Value
            End If
            If Not IsDBNull(rs.Fields("city").Value) Then
                k1 = k1 & "," & rs.Fields("city").Value & "."
            End If
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            o.Append(k1)
            o.AppendLine()
            o.Append(k1)
            o.AppendLine()
            o.Append(k1)
            o.AppendLine()
            o.Append(k1)
        End If

        ' Every recordset opened above is closed in its own section, so only the connection is
        ' left to close.
        If G_Con.State = ADODB.ObjectStateEnum.adStateOpen Then G_Con.Close()
        Return o

    End Function

    ''' <summary>
    ''' Stores the chosen mode as 1-5 in parameter.scrolldata; enum values outside the five listed
    ''' keep 1. The update has no WHERE clause, so every parameter row changes. Any error is
    ''' swallowed, and the connection is closed in the inner Finally. The next build uses the value
    ''' unless an explicit mode is set.
    ''' </summary>
    Public Sub ScrollDataSave(ByVal ScrollOpt As ScrollOption.ScrollOptionEnum)
        If jkconStr = "" Then Return

        Dim scroll_Opt As Integer = 1
        Try

            If ScrollOpt = ScrollOption.ScrollOptionEnum.ScrollExpProduct Then
                scroll_Opt = 1
            ElseIf ScrollOpt = ScrollOption.ScrollOptionEnum.ScrollSaleOutstanding Then
                scroll_Opt = 2
            ElseIf ScrollOpt = ScrollOption.ScrollOptionEnum.ScrollPurchaseOutstanding Then
                scroll_Opt = 3
            ElseIf ScrollOpt = ScrollOption.ScrollOptionEnum.ScrollShortListProducts Then
                scroll_Opt = 4
            ElseIf ScrollOpt = ScrollOption.ScrollOptionEnum.ScrollImportantDate Then
                scroll_Opt = 5
            End If

            Dim CONa As New ADODB.Connection
            CONa.ConnectionString = jkconStr
            CONa.Open()
            Try
                ' The value comes from a fixed Integer, so nothing user-typed reaches this SQL
                ' text.
                CONa.Execute("update parameter set scrolldata=" + scroll_Opt.ToString)
            Finally
                CONa.Close()
            End Try
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored mode when scrolldata is 1-5; any other value, or an empty connection
    ''' string, leaves the default 0.
    ''' </summary>
    Public Function GetScrollData() As Integer
        On Error Resume Next
        If Not jkconStr = "" Then
            G_Con = New ADODB.Connection
            G_Con.ConnectionString = jkconStr
            G_Con.Open()
            Dim rs As New ADODB.Recordset
            rs.Open("select * from parameter", G_Con, ADODB.CursorTypeEnum.adOpenStatic)
            If rs.Fields("scrolldata").Value = 1 Then
                GetScrollData = 1
            Else
                If rs.Fields("scrolldata").Value = 2 Then
                    GetScrollData = 2
                Else
                    If rs.Fields("scrolldata").Value = 3 Then
                        GetScrollData = 3
                    Else
                        If rs.Fields("scrolldata").Value = 4 Then
                            GetScrollData = 4
                        Else
                            If rs.Fields("scrolldata").Value = 5 Then
                                GetScrollData = 5
                            End If
                        End If
                    End If
                End If
            End If

            rs.Close()
            If G_Con.State = ADODB.ObjectStateEnum.adStateOpen Then G_Con.Close()
        End If
    End Function

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread because no SynchronizingObject is
    ''' set here; StopActiveScroll and the bind marshal to the UI thread themselves.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Elapsed
        StopActiveScroll()
        EnsureBackgroundWorker()

        If Not backgroundWorker1.IsBusy Then
            backgroundWorker1.RunWorkerAsync()
        Else
            ' A tick while a build runs is queued, so completion runs one more build before
            ' binding.
            marqueeRefreshQueuedWhileBusy = True
        End If
    End Sub

    ''' <summary>
    ''' Acts once: it disables itself and Timer1, binds the latest text, then restarts Timer1 so the
    ''' next periodic rebuild is counted from this bind.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Elapsed
        On Error Resume Next
        Timer1.Enabled = False
        Timer2.Enabled = False

        ' The bind is posted to the UI thread, so Timer1 may restart before the text is on screen.
        BindMarqueeToCurrentControl()
        Timer1.Enabled = True

    End Sub

    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Elapsed

        ' Scrolling stops before the worker starts, so the progress preview can take over the box.
        StopActiveScroll()

        EnsureBackgroundWorker()
        ' Timer3 keeps firing every 2000 ms until JK_extractExpMarqueeFile or completion disables
        ' it, so ticks during a build fall into the else branch.
        If Not backgroundWorker1.IsBusy Then
            backgroundWorker1.RunWorkerAsync()
        Else
            ' A worker is running; do not queue from timer to avoid repetitive runs.
            marqueeRefreshQueuedWhileBusy = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. RunWorkerAsync resets CancellationPending, so this branch sees only
    ''' a cancel requested between the start and DoWork running. The build's return value is not
    ''' used; completion binds whatever text exists.
    ''' </summary>
    Private Sub backgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles backgroundWorker1.DoWork
        ' Setting e.Cancel marks the run as cancelled for RunWorkerCompleted.
        If backgroundWorker1.CancellationPending Then
            e.Cancel = True
            If backgroundWorker1.WorkerSupportsCancellation Then
                backgroundWorker1.CancelAsync()
            End If
        Else
            ' this process exactly extract expiry Marquee data in background process--
            JK_extractExpMarqueeFile()
        End If
    End Sub

    ''' <summary>
    ''' Clears the busy state first. A queued request restarts the worker and returns without
    ''' binding, so each queued request costs one extra build. Otherwise the new text is bound,
    ''' Timer2 is enabled to rebind and re-arm Timer1, and Timer3 stops.
    ''' </summary>
    Private Sub backgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles backgroundWorker1.RunWorkerCompleted
        ' Notify UI that work is complete
        On Error Resume Next
        RaiseWorkStateChangedInternal(False, 100, "")

        If marqueeRefreshQueuedWhileBusy Then
            ' The flag is cleared before restarting, so requests queued during this run collapse
            ' into one rerun.
            marqueeRefreshQueuedWhileBusy = False
            If Not backgroundWorker1.IsBusy Then
                backgroundWorker1.RunWorkerAsync()
                Return
            End If
        End If

        ' The bind marshals itself to the UI thread, so calling it from a non-UI completion thread
        ' is handled.
        BindMarqueeToCurrentControl()
        ' Timer2's tick repeats the bind and turns Timer1 back on, which restores the periodic
        ' rebuild.
        Timer2.Enabled = True
        Timer3.Enabled = False
    End Sub

    ''' <summary>
    ''' Forwards worker progress as a busy state; the status text comes from the UserState string
    ''' passed to ReportWorkerProgress.
    ''' </summary>
    Private Sub backgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles backgroundWorker1.ProgressChanged
        Dim progressText As String = ""
        ' A report without text gives an empty status, which updates the percentage but leaves the
        ' preview text unchanged.
        If Not e.UserState Is Nothing Then
            progressText = CStr(e.UserState)
        End If
        RaiseWorkStateChangedInternal(True, e.ProgressPercentage, progressText)
    End Sub
End Class
