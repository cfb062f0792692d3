Imports NorneNor

''' <summary>Replacement reports (issue 11), each through its entry point as the host calls it.</summary>
Public Class ReplacementReportsTests

    Private Shared Function NewDb() As TestDb
        Dim db As New TestDb
        db.Exec("insert into company(yearfrom, yearto, prefix) values('2024-04-01 00:00:00', '2025-03-31 00:00:00', 'X');" &
                "insert into party(pcode, pname, address1, city, accounttype) values(4, 'ALPHA MEDICALS', 'MAIN ROAD', 'PUNE', 1);" &
                "insert into party(pcode, pname, address1, city, accounttype) values(9, 'BETA PHARMA', 'STATION ROAD', 'NASIK', 2);")
        Return db
    End Function

    <Fact>
    Public Sub ReplaceInRegisterListsTheTickedPartysReplacementsWithTotals()
        Dim db As TestDb = NewDb()
        db.Exec("insert into replacein(creditno, creditdate, pcode, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('12', '2024-05-10 00:00:00', 4, 100, 5, 12, 0.5, 107.5, 'R1', 'DAMAGED');" &
                "insert into replacein(creditno, creditdate, pcode, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('3', '2024-05-02 00:00:00', 4, 50, 0, 6, 0, 56, 'R2', '');" &
                "insert into replacein(creditno, creditdate, pcode, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('7', '2024-05-05 00:00:00', 9, 80, 0, 0, 0, 80, 'R3', '');" &
                "insert into replacein(creditno, creditdate, pcode, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('8', '2024-07-05 00:00:00', 4, 999, 0, 0, 0, 999, 'R4', '');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().ReplInRegister_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Replace In Report All|PMS|5", DispRecord(1, 0))
                   Assert.Equal("3", win.Cell(1, 0))
                   Assert.Equal("02/05/24", win.Cell(1, 1))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(1, 2))
                   Assert.Equal("12", win.Cell(2, 0))
                   Assert.Equal("100.00", win.Cell(2, 5))
                   Assert.Equal("107.50", win.Cell(2, 9))
                   Assert.Equal(-1, win.FindRow(0, "7"))
                   Dim total As Integer = win.FindRow(9, "163.50")
                   Assert.True(total > 2)
                   Assert.Equal("150.00", win.Cell(total, 5))
               End Sub)
    End Sub

End Class
