Imports System.Text

Public Class MarqueeTests
    ''' <summary>
    ''' The expected texts below repeat the first entry after this separator, the line at which the
    ''' scroller turns back to the top.
    ''' </summary>
    Private Shared ReadOnly NL As String = Environment.NewLine

    ''' <summary>
    ''' Polls until the condition holds or the time runs out, then returns one last check, so False
    ''' means it timed out. A caller expecting no change can pass a condition that should stay False
    ''' and wait out the full time.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Double) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < deadline
            ' Pumped about as often as a message loop would, so calls posted from the timers run
            ' before a fast background run completes, as they do under Application.Run.
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' B1 expires in 20 days and S9 in 200; only B1 is expected in the near-expiry text, which the
    ''' tests find by its " || Paracetamol Batch :B1" start.
    ''' </summary>
    Private Shared Sub AddNearExpiryStock(ByVal db As TestDb)
        db.Run("INSERT INTO product VALUES (1, 'Paracetamol', 13, 10), (2, 'Syrup', 13, 1)")
        db.Run("INSERT INTO stock (pno1, pno2, batchno, expdate, quantity) VALUES (1, 1, 'B1', ?, 12), (2, 1, 'S9', ?, 30)", TestDb.Day(20), TestDb.Day(200))
    End Sub

    <Fact>
    Public Sub NearExpiryListsBatchesInsideTheWindowAndEndsWithTheFirstEntry()
        Dim db As New TestDb(1)
        AddNearExpiryStock(db)
        ' The expiry shows as upper-case month and year, and the quantity with two decimals, so 12
        ' becomes 12.00.
        Dim entry As String = " || Paracetamol Batch :B1 Exp.Date :" & Date.Today.AddDays(20).ToString("MMM-yyyy").ToUpper() & " Qty.:12.00. || "

        ' With one entry, the text is that entry, a newline and the same entry again.
        Assert.Equal(entry & NL & entry, db.Build(New ExpiryMarquee))
    End Sub

    <Fact>
    Public Sub SalesOutstandingListsDebitBalancesWithTheirDistrict()
        Dim db As New TestDb(2)
        db.Run("INSERT INTO district VALUES (1, 'Nagpur'), (2, 'Wardha')")
        ' Party 1 stands at 1000 opening + 500 sale - 300 received = 1200 Dr, while party 12
        ' stands at 0 and is left out. The entry has two spaces before Cur Bal.
        db.Run("INSERT INTO party (pcode, pname, accounttype, partydistrict, dropening, cropening) VALUES (1, 'Asha Medicals', 1, 1, 1000, 0), (12, 'Zero Stores', 1, 2, 0, 0)")
        db.Run("INSERT INTO sale (invno, invdate, pcode, gross) VALUES (1, ?, 1, 500)", TestDb.Day(-1))
        db.Run("INSERT INTO [money] VALUES (1, ?)", TestDb.Day(-1))
        db.Run("INSERT INTO moneydetail VALUES (1, 1, 300, 0)")

        Dim text As String = db.Build(New ExpiryMarquee)

        Dim entry As String = " || Party Name :Asha Medicals Party Code :1 Head Qtr.:Nagpur  Cur Bal.:1200.00 Dr.. || "
        Assert.Equal(entry & NL & entry, text)
    End Sub

    <Fact>
    Public Sub PurchaseOutstandingListsUnpaidBillsDueWithinTheWindow()
        Dim db As New TestDb(3)
        db.Run("INSERT INTO party (pcode, pname, accounttype) VALUES (13, 'Sun Remedies', 2)")
        ' Bill 1 still owes 5000 - 2000 = 3000 and is due in 10 days. Bill 2 is fully paid, so it
        ' must not appear, although it falls due sooner.
        db.Run("INSERT INTO purchase (sno, invno, invdate, duedate, pcode, invamt, paid) VALUES (1, 'INV-77', ?, ?, 13, 5000, 2000), (2, 'INV-78', ?, ?, 13, 100, 100)",
               TestDb.Day(-20), TestDb.Day(10), TestDb.Day(-20), TestDb.Day(5))

        Dim text As String = db.Build(New ExpiryMarquee)

        ' Only the prefix is checked, so the due date's format and whatever follows it are left
        ' open.
        Assert.StartsWith(" || Sun Remedies Invno.:INV-77 Inv. Date :" & Date.Today.AddDays(-20).ToString("dd/MM/yy") & " Bill Amount:5000.00 Outstanding Amt.:3000.00 Due Date :", text)
        Assert.DoesNotContain("INV-78", text)
    End Sub

    <Fact>
    Public Sub ShortListShowsProductsSoldTodayWithNoStockLeft()
        Dim db As New TestDb(4)
        db.Run("INSERT INTO party (pcode, pname, accounttype) VALUES (13, 'Sun Remedies', 2)")
        db.Run("INSERT INTO product VALUES (1, 'Paracetamol', 13, 10), (3, 'Vitamin C', 13, 10)")
        ' Both products are on today's invoice, but Vitamin C has 0 left and Paracetamol 12, so
        ' only Vitamin C is listed.
        db.Run("INSERT INTO stock VALUES (1, 1, 'B1', ?, 12, 0, 30, 25, 20, '', 0), (3, 1, 'V1', ?, 0, 0, 90, 80, 65, '5+1', 1.5)", TestDb.Day(300), TestDb.Day(300))
        db.Run("INSERT INTO sale (invno, invdate, pcode, gross) VALUES (2, ?, 1, 800)", TestDb.Day(0))
        db.Run("INSERT INTO saledetail (invno, pno1, quantity) VALUES (2, 3, 10), (2, 1, 2)")
        db.Run("INSERT INTO purchase (sno, type, sdate, pcode) VALUES (1, 'P', ?, 13)", TestDb.Day(-20))
        db.Run("INSERT INTO purchasedetail (sno, pno1) VALUES (1, 3)")

        Dim text As String = db.Build(New ExpiryMarquee)

        ' Party 13 appears as both Comp. and Supp., and the receipt number joins the purchase's
        ' type and sno as P-1. Mrp has two decimals and the two rates four.
        Dim entry As String = " || Vitamin C Comp. Sun Remedies Supp. Sun Remedies Rec. No.P-1 Rec. Dt." & Date.Today.AddDays(-20).ToString("dd/MM/yy") &
            " Mrp 90.00 Sale Rate 80.0000 Pur. Rate 65.0000 Scheme 5+1 Dis. 1.50. || "
        Assert.Equal(entry & NL & entry, text)
    End Sub

    <Fact>
    Public Sub ImportantDatesListMeetingsAndTheLoginOperatorsReminders()
        Dim db As New TestDb(5)
        db.Run("INSERT INTO party (pcode, pname, phone1) VALUES (1, 'Asha Medicals', '98001')")
        db.Run("INSERT INTO meeting VALUES (1, 1, ?, 'Pending order', 1), (2, 1, ?, 'Old meeting', 1)", TestDb.Day(2), TestDb.Day(-2))
        db.Run("INSERT INTO operator VALUES (1, 'Programmer'), (2, 'Clerk')")
        ' Reminder 1's list '3,1' holds operator 1, Programmer, who logs in below; reminder 2
        ' names only operator 2, so Cash stays out.
        db.Run("INSERT INTO specialreminder VALUES (1, '3,1'), (2, '2')")
        db.Run("INSERT INTO specialreminderdetail VALUES (1, ?, 'Licence', 'Renew it', '98009'), (2, ?, 'Cash', 'Count it', '98010')", TestDb.Day(3), TestDb.Day(3))

        Dim text As String = db.Build(New ExpiryMarquee, "Programmer")

        ' The meeting two days ahead is listed and the one two days back is not.
        Dim meeting As String = " || Name :Asha Medicals  Message :Pending order  Rem. Date :" & Date.Today.AddDays(2).ToString("dd/MM/yy") & "  Contact No. :98001  . || "
        Dim reminder As String = " || Name :Licence  Message :Renew it  Rem. Date :" & Date.Today.AddDays(3).ToString("dd/MM/yy") & "  Contact No. :98009  . || "
        ' The two blocks are each an entry, a newline and the entry again, and they are joined
        ' with no newline between them.
        Assert.Equal(meeting & NL & meeting & reminder & NL & reminder, text)
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    <InlineData(4)>
    <InlineData(5)>
    Public Sub AModeThatFindsNothingShowsTheCompanyLine(ByVal mode As Integer)
        Dim text As String = New TestDb(mode).Build(New ExpiryMarquee)

        ' A mode with no rows gives the company line four times, joined by newlines, with none at
        ' the end.
        Assert.Equal(String.Join(NL, Enumerable.Repeat(TestDb.CompanyLine, 4)), text)
    End Sub

    <Fact>
    Public Sub ScrollModeIsSavedAndAnExplicitModeWins()
        Dim db As New TestDb(1)
        AddNearExpiryStock(db)
        Dim marquee As New ExpiryMarquee
        marquee.Main(db.ConnectionString, "Programmer")

        ' The saved mode 3 is read back and used by the next Build, whose first line is the
        ' company line because there are no purchases.
        marquee.ScrollDataSave(ScrollOption.ScrollOptionEnum.ScrollPurchaseOutstanding)
        Assert.Equal(3, marquee.GetScrollData())
        Assert.Equal(TestDb.CompanyLine & NL, db.Build(marquee).Substring(0, TestDb.CompanyLine.Length + NL.Length))

        ' The explicit mode 1 wins over the saved 3, so the near-expiry entry comes first.
        marquee.SetExplicitScrollMode(1)
        Assert.StartsWith(" || Paracetamol Batch :B1", db.Build(marquee))
    End Sub

    <Fact>
    Public Sub RefreshMarqueeShowsTheTextAndTheScrollerRollsItUntilProcessClose()
        Dim db As New TestDb(1)
        AddNearExpiryStock(db)
        ' A third batch makes the text run to further lines, so the low box has somewhere to roll
        ' to.
        db.Run("INSERT INTO stock (pno1, pno2, batchno, expdate, quantity) VALUES (1, 2, 'B2', ?, 5)", TestDb.Day(30))
        Dim marquee As New ExpiryMarquee
        Dim text As String = db.Build(marquee)
        Using form As New Form, box As New RichTextBox With {.Size = New Size(400, 30)}
            form.Controls.Add(box)
            form.Show()

            marquee.RefreshMarquee(box, False)

            Assert.Equal(text, box.Text)
            Assert.True(WaitFor(Function() box.GetLineFromCharIndex(box.GetCharIndexFromPosition(New Point(3, 3))) = 1, 5))
            marquee.ProcessClose()
            ' The caret is taken after ProcessClose and watched for 2.5 s. WaitFor's result is
            ' ignored, since it should time out with the caret unmoved.
            Dim caret As Integer = box.SelectionStart
            WaitFor(Function() box.SelectionStart <> caret, 2.5)
            Assert.Equal(caret, box.SelectionStart)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshCurrentDisplayRebuildsInTheBackgroundAndBindsTheNewText()
        Dim db As New TestDb(1)
        Dim marquee As New ExpiryMarquee
        db.Build(marquee)
        Dim states As New List(Of Boolean)
        AddHandler marquee.WorkStateChanged, Sub(busy, percent, status) states.Add(busy)
        Using form As New Form, box As New RichTextBox
            form.Controls.Add(box)
            form.Show()
            marquee.RefreshMarquee(box, False)
            ' The stock is added only after the first build, so B1 can reach the box only through
            ' the rebuild.
            AddNearExpiryStock(db)

            marquee.RefreshCurrentDisplay()

            Assert.True(WaitFor(Function() box.Text.StartsWith(" || Paracetamol Batch :B1"), 10))
            ' The first WorkStateChanged report is busy and the last is not, so the rebuild both
            ' started and completed.
            Assert.True(states.First())
            Assert.False(states.Last())
            marquee.ProcessClose()
        End Using
    End Sub

    <Fact>
    Public Sub ProcessStartBuildsTheMissingFileShowsItAndLeavesTimer1OnAtScrolltime()
        Dim db As New TestDb(1)
        AddNearExpiryStock(db)
        Dim marquee As New ExpiryMarquee
        ' Deleting jkpath leaves ProcessStart with no built file, so it has to build one.
        IO.File.Delete(jkpath)
        Dim states As New List(Of Boolean)
        AddHandler marquee.WorkStateChanged, Sub(busy, percent, status) states.Add(busy)
        ' Timer1 is a non-public property, read by reflection so that its state can be checked
        ' after the run.
        Dim timer1 As Timers.Timer = GetType(ExpiryMarquee).GetProperty("Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(marquee)
        Using form As New Form, box As New RichTextBox
            form.Controls.Add(box)
            form.Show()
            marquee.Main(db.ConnectionString, "Programmer")
            marquee.RefreshMarquee(box, False)

            marquee.ProcessStart()

            Assert.True(WaitFor(Function() box.Text.StartsWith(" || Paracetamol Batch :B1"), 8))
            ' Timer2 ticks 2 s after the run and hands over to Timer1.
            WaitFor(Function() False, 3)
            ' Timer3 starts the worker on a pool thread, so its last progress report and its
            ' completion reach the handler in no fixed order; busy=False shows the run completed.
            Assert.Contains(False, states)
            Assert.True(timer1.Enabled)
            ' Interval is in milliseconds, so this is five minutes.
            Assert.Equal(5 * 60000.0, timer1.Interval)
            marquee.ProcessClose()
        End Using
    End Sub

    <Fact>
    Public Sub NothingIsBuiltWithoutAConnectionStringAndABadExplicitModeFallsBackToTheTable()
        Dim marquee As New ExpiryMarquee
        ' Clearing jkconStr as well removes a connection string that an earlier test's
        ' OpenGlobalConnection leaves in it.
        jkconStr = ""
        marquee.Main("", "Programmer")
        ' With no connection string nothing is built: the extract returns False, ScrollExpiryData
        ' is empty and the mode reads as 0.
        Assert.False(marquee.JK_extractExpMarqueeFile())
        Assert.Equal(0, marquee.ScrollExpiryData().Length)
        Assert.Equal(0, marquee.GetScrollData())

        Dim db As New TestDb(1)
        AddNearExpiryStock(db)
        marquee.SetExplicitScrollMode(3)
        ' The out-of-range 9 replaces the earlier 3 rather than being ignored. The mode therefore
        ' falls back to the table's 1, and the text starts with the near-expiry entry, not mode
        ' 3's company line.
        marquee.SetExplicitScrollMode(9)
        Assert.StartsWith(" || Paracetamol Batch :B1", db.Build(marquee))
    End Sub
End Class
