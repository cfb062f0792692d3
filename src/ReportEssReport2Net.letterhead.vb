Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' The report heading for a menu path: the path itself, e.g. "Additional Report->Invoice Print
    ''' Report". The caller appends "," and the legend when there is one.
    ''' </summary>
    Public Function letterhead(ByVal RptMenuPath As String) As String
        Return RptMenuPath
    End Function

End Class
