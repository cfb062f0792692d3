Imports NorneNor

''' <summary>The public helper functions (issue 17), called with values as a host calls them.</summary>
Public Class HelperFunctionsTests

    <Fact>
    Public Sub CaseConversionsSplitAQuantityIntoCasesAndLooseUnits()
        Dim r As New ReportEssReport2Net
        Assert.Equal("2-1", r.CaseConv(12, 25))
        Assert.Equal("2-0", r.CaseConv(12, 24))
        Assert.Equal("2", r.CaseConv(12, 25, 1))
        Assert.Equal("", r.CaseConv(12, 24, 2))
        Assert.Equal("0", r.CaseConv(0, 25))
        Assert.Equal("2-0", r.CaseConvFull(12, 24))
        Assert.Equal("1", r.CaseConvFull(12, 25, 2))
        Assert.Equal("0", r.CaseConvFull(12, 0))
        ' A fractional case size is rounded to a whole number first: 11.6 counts as 12.
        Assert.Equal("2-1", r.CaseConv_g170318(11.6, 25))
        Assert.Equal("0", r.CaseConv_g170318(-1, 25, 1))
    End Sub

    <Fact>
    Public Sub DecimalFormatsShowTwoPlacesOrUpToEight()
        Dim db As New TestDb
        db.Exec("insert into parameter(decimalupto) values(4);")
        Ui.Run(Sub()
                   SK_ModGlobal.G_con.Open(db.ConnectionString)
                   Dim r As New ReportEssReport2Net
                   Assert.Equal("3.10", r.DecimalUpto24Num(3.1))
                   Assert.Equal("1.1234568", r.DecimalUpto24Num(1.123456789))
                   Assert.Equal("7.00", r.DecimalUpto24Num(CObj("7")))
                   Assert.Equal("0.00", r.DecimalUpto24Num(CObj("abc")))
                   SK_ModGlobal.G_con.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub ListHelpersAddAMonthOnceAndFindAString()
        Dim r As New ReportEssReport2Net
        Assert.Equal("4", r.AddMonthToList("4", ""))
        Assert.Equal("4,5", r.AddMonthToList("5", "4"))
        Assert.Equal("4,5", r.AddMonthToList("4", "4,5"))
        Assert.Equal("1", r.MR_Searchstr(New String() {"A", "B"}, "B"))
        Assert.Equal("0", r.MR_Searchstr(New String() {"A", "B"}, "C"))
        Assert.Equal(0, r.setUseDateInDMY(True))
        Assert.True(SK_ModGlobal.UseDateInDMY)
    End Sub

    <Fact>
    Public Sub BatchCaptionComesFromTheParameterTableOrDefaults()
        Dim db As New TestDb
        db.Exec("insert into parameter(batchprintname) values(null);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Assert.Equal("BATCH", r.BatchName(db.ConnectionString))
                   db.Exec("update parameter set batchprintname = 'LOT NO';")
                   Assert.Equal("LOT NO", r.BatchName(db.ConnectionString))
               End Sub)
    End Sub

    <Fact>
    Public Sub CodeLookupReturnsTheTextOfTheMatchingRowOrNothing()
        Dim db As New TestDb
        db.Exec("insert into party(pcode, pname) values(4, 'ALPHA MEDICALS');" &
                "insert into party(pcode, pname) values(9, 'BETA PHARMA');")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Assert.Equal("BETA PHARMA", r.SK_IntCodeString("pname", "pcode", "9", "party", db.ConnectionString))
                   Assert.Null(r.SK_IntCodeString("pname", "pcode", "5", "party", db.ConnectionString))
               End Sub)
    End Sub

    <Fact>
    Public Sub UserLogRowLandsInTheUserLogFileBesideTheMainOne()
        Dim db As New TestDb
        Dim logfile As String = IO.Path.Combine(IO.Path.GetDirectoryName(db.FilePath), "pmsurtest.accdb")
        IO.File.Copy(db.FilePath, logfile)
        Dim logdb As TestDb = TestDb.Open(logfile)
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim constring As String = db.ConnectionString.Replace("/", "\")
                   Assert.Equal(1, r.WriteUserlog("Sale Report", "S-12", constring, "  "))
                   Assert.Equal("NA|Sale Report|S-12", logdb.Scalar("select Username || '|' || Rtype || '|' || Recno from USERLOG"))
                   Assert.Equal(0L, db.Scalar("select count(*) from USERLOG"))
                   Assert.Equal(0, r.WriteUserlog("Sale Report", "S-12", "Data Source=\nowhere\pmsx.accdb", "OP"))
               End Sub)
    End Sub

    <Fact>
    Public Sub PharmaRetailCheckAndStripTabletSplit()
        Dim db As New TestDb
        db.Exec("insert into company(sectorid) values(5);" &
                "insert into product(pno1, pack1, pack2) values(7, 10, 1);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Module1.AdoConnectionString = db.ConnectionString
                   Assert.Equal(1, r.pmsCheckPharmaRetail())
                   Assert.Equal("2-5", r.pmsStockChangeWithStripAndTAb(7, 2.5))
                   db.Exec("update company set sectorid = 1;")
                   Assert.Equal(0, r.pmsCheckPharmaRetail())
               End Sub)
    End Sub

End Class
