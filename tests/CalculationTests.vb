''' <summary>
''' Checks the global ledger and stock functions against small SQLite ledgers, each test opening
''' G_Con on its own TestDb before the first call. LedgerDb gives account 1 one row of each kind
''' that moves a balance, so every term of an expected sum traces to a single row.
''' </summary>
Public Class CalculationTests
    Private Shared Function LedgerDb() As TestDb
        Dim db As New TestDb
        db.Run("INSERT INTO party (pcode, pname, accounttype, dropening, cropening) VALUES (1, 'Asha Medicals', 1, 1000, 200)")
        db.Run("INSERT INTO sale (invno, invdate, pcode, gross) VALUES (1, ?, 1, 500), (2, ?, 1, 999)", TestDb.Day(-1), TestDb.Day(0))
        db.Run("INSERT INTO credit (creditno, creditdate, pcode, gross, postinginaccount) VALUES (1, ?, 1, 100, 1)", TestDb.Day(-3))
        db.Run("INSERT INTO debit (creditno, creditdate, pcode, gross, postinginaccount) VALUES (1, ?, 1, 50, 1)", TestDb.Day(-3))
        db.Run("INSERT INTO voucher VALUES (1, ?)", TestDb.Day(-2))
        db.Run("INSERT INTO voucherdetail VALUES (1, 1, 20, 70)")
        db.Run("INSERT INTO [money] VALUES (1, ?)", TestDb.Day(-2))
        db.Run("INSERT INTO moneydetail VALUES (1, 1, 300, 0)")
        Return db
    End Function

    <Fact>
    Public Sub ReturnBalanceAddsOpeningSalesNotesAndVouchersUpToTheDayBefore()
        Dim db As TestDb = LedgerDb()
        db.Run("INSERT INTO party (pcode, pname, accounttype) VALUES (6, 'Purchase Return', 0)")
        db.Run("INSERT INTO debit (creditno, creditdate, amount, lessdiscount, postinginaccount) VALUES (2, ?, 400, 40, 1)", TestDb.Day(-3))
        db.Run("INSERT INTO purchase (sno, sdate, otheradj) VALUES (1, ?, -25)", TestDb.Day(-4))
        db.OpenGlobalConnection()

        ' Account 1 gives 800 opening (1000 - 200) + 500 sale - 100 credit note + 50 debit note +
        ' 70 - 20 from the voucher detail - 300 received = 1000. Today's 999 invoice is left out,
        ' as only days before the given date count.
        Assert.Equal(800.0 + 500 - 100 + 50 + 70 - 20 - 300, ReturnBalance(1, Date.Today))
        ' Account 6 gives -385, the debit note's 400 less its 40 discount plus 25 for the
        ' purchase's otheradj of -25, carried as a negative balance.
        Assert.Equal(-(400.0 - 40 + 25), ReturnBalance(6, Date.Today))
    End Sub

    <Fact>
    Public Sub ReturnBalanceGivesZeroForAnUnknownAccountAndTheOpeningAloneAtTheYearStart()
        LedgerDb().OpenGlobalConnection()

        Assert.Equal(0, ReturnBalance(42, Date.Today))
        ' Sixty days back is the year start in TestDb's company row, so only the 800 opening
        ' remains.
        Assert.Equal(800.0, ReturnBalance(1, Date.Today.AddDays(-60)))
    End Sub

    <Fact>
    Public Sub ReturnOpeningStockAppliesInwardAndOutwardQuantitiesByGodownAndBatch()
        Dim db As New TestDb
        db.Run("INSERT INTO prodstockopening VALUES (1, 'A1', 'Main', 10, 2, 0), (1, '7', 'Back', 3, 0, 0), (1, 'B''2', 'Back', 5, 0, 0), (2, 'A1', 'Main', 50, 0, 0)")
        db.Run("INSERT INTO purchase (sno, sdate) VALUES (1, ?)", TestDb.Day(-10))
        db.Run("INSERT INTO purchasedetail VALUES (1, 1, 'A1', 'Main', 20, 0, 0)")
        db.Run("INSERT INTO sale (invno, invdate) VALUES (1, ?), (2, ?)", TestDb.Day(-5), TestDb.Day(-61))
        db.Run("INSERT INTO saledetail VALUES (1, 1, 'A1', 'Main', 4, 1, 0), (1, 1, '7', 'Back', 1, 0, 0), (2, 1, 'A1', 'Main', 9, 0, 0)")
        Dim con As ADODB.Connection = db.OpenGlobalConnection()

        ' Opening 12 (10 + 2) + 3 + 5, plus 20 purchased, less 4 + 1 and 1 on invoice 1, gives 34.
        ' Invoice 2's 9, dated before the year start, counts in none of the four calls.
        Assert.Equal(12.0 + 3 + 5 + 20 - 5 - 1, ReturnOpeningStock(1, Date.Today, con))
        Assert.Equal(12.0 + 20 - 5, ReturnOpeningStock(1, Date.Today, con, "Main"))
        ' The batch filter is SQL list text: 7 unquoted, and B'2 quoted with its quote doubled.
        Assert.Equal(3.0 + 5 - 1, ReturnOpeningStock(1, Date.Today, con, "", "7, 'B''2'"))
        Assert.Equal(12.0 + 3 + 5, ReturnOpeningStock(1, Date.Today.AddDays(-70), con))
    End Sub

    <Fact>
    Public Sub DecimalUpto24NumUsesTheParameterDecimals()
        Call New TestDb().OpenGlobalConnection()

        Assert.Equal("12.3457", DecimalUpto24Num(12.3456789))
    End Sub

    <Fact>
    Public Sub JK_CodeIntFindsTheCodeOfANameOrNothing()
        Dim db As New TestDb
        db.Run("INSERT INTO operator VALUES (1, 'Programmer'), (2, 'O''Neil')")
        Dim con As ADODB.Connection = db.OpenGlobalConnection()

        Assert.Equal(2L, JK_CodeInt("UserName", "Sno", "O'Neil", "Operator", con))
        Assert.Null(JK_CodeInt("UserName", "Sno", "Nobody", "Operator", con))
    End Sub
End Class
