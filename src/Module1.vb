' The program's globals that the reports share: the report period (ReportFromDate to EndDate, which the date
' dialog reads and writes), the company year's first day, the database's ADO connection string and the
' operator who is logged in.
Public Module Module1

    Public ReportFromDate As Date
    Public EndDate As Date
    Public YearFromDate As Date
    Public AdoConnectionString As String = ""
    Public LoginOperator As String = ""

End Module
