' A predicate for Array.Find (MR_Searchstr): matches the string equal to Keyword.
Public Class SearchFilter

    Public Keyword As String

    Public Function Matches(ByVal s As String) As Boolean
        Return s = Keyword
    End Function

End Class
