' The progress display of the JK reports: keyed by the report's title instead of a handle. One window at a
' time; JK_ReSetProgressbar shows the title and caption it is given (callers do not always spell the title
' as they did for JK_ShowProgressbar) and tells whether the user cancelled.
Public Module JK_Modprogress

    Private bar As FrmProcess

    Public Sub JK_ShowProgressbar(ByVal title As String, ByVal caption As String, ByVal owner As Object, Optional ByVal max As Integer = 0, Optional ByVal value As Integer = 0, Optional ByVal note As String = "")
        JK_CloseProgressbar()
        bar = New FrmProcess(title, caption)
        bar.Show()
    End Sub

    ' True once the user has cancelled; False when no bar is shown.
    Public Function JK_ReSetProgressbar(ByVal title As String, ByVal caption As String, Optional ByVal max As Integer = 0, Optional ByVal value As Integer = 0, Optional ByVal note As String = "", Optional ByVal stepBy As Integer = -1) As Boolean
        If bar Is Nothing Then Return False
        bar.Text = title
        Return bar.Poll(caption, max, value)
    End Function

    Public Sub JK_CloseProgressbar()
        If bar IsNot Nothing Then bar.Dispose() : bar = Nothing
    End Sub

End Module
