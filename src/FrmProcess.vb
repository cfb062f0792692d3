' The program's progress window for long reports (pmsSetProcess and JK_ShowProgressbar): a message, a bar
' and Cancel. Closing the window also counts as Cancel; the report closes it when it ends.
Public Class FrmProcess
    Inherits Form

    Public lblMessage As New Label With {.Dock = DockStyle.Top, .Height = 36, .TextAlign = ContentAlignment.MiddleCenter}
    Public ProgressBar1 As New ProgressBar With {.Dock = DockStyle.Top, .Style = ProgressBarStyle.Marquee}
    Public cmdCancel As New Button With {.Text = "Cancel", .Dock = DockStyle.Bottom}
    Public Cancelled As Boolean
    Private lastPump As Integer = Environment.TickCount

    Public Sub New(ByVal title As String, ByVal msg As String)
        Text = title
        lblMessage.Text = msg
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = True : MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(360, 90)
        Controls.AddRange({cmdCancel, ProgressBar1, lblMessage})
        AddHandler cmdCancel.Click, Sub() Cancelled = True
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then Cancelled = True : e.Cancel = True
        MyBase.OnFormClosing(e)
    End Sub

    ' Shows msg (if any) and the step value of max (if max > 0), lets the window answer the user (at most
    ' every 50 ms, so long loops stay fast) and tells whether the user has cancelled.
    Public Function Poll(ByVal msg As String, Optional ByVal max As Integer = 0, Optional ByVal value As Integer = 0) As Boolean
        If msg <> "" Then lblMessage.Text = msg
        If max > 0 Then
            ProgressBar1.Style = ProgressBarStyle.Blocks
            ProgressBar1.Maximum = max
            ProgressBar1.Value = Math.Max(0, Math.Min(value, max))
        End If
        If Environment.TickCount - lastPump > 50 Then lastPump = Environment.TickCount : Application.DoEvents()
        Return Cancelled
    End Function

End Class
