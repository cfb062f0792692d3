' The program's selection dialog (SK_FrmCusparty, filled and shown by Sk_LoadCusparty): up to four grids whose
' rows the user ticks by clicking column 1 ("1" ticked, "0" not; row 0 is the header, the listed fields
' start at column 2), Check1, Check2 and Text1 when a report asks for them, OK and Reject. Rejecting, or
' closing the window, ticks cbCheckReject. Close() ends the instance (VB6's Unload): the next use of
' SK_FrmCusparty makes a new one.
Public Class FrmCusparty
    Inherits Form

    Public MSHFlexGrid1 As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public MSHFlexGrid2 As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public MSHFlexGrid3 As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public MSHFlexGrid4 As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
    Public Check1 As New CheckBox With {.AutoSize = True, .Visible = False}
    Public Check2 As New CheckBox With {.AutoSize = True, .Visible = False}
    Public lblText1 As New Label With {.AutoSize = True, .Visible = False}
    Public Text1 As New TextBox With {.Width = 80, .Visible = False}
    Public cbCheckReject As New CheckBox With {.Text = "Rejected", .Visible = False}
    Public cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Public cmdReject As New Button With {.Text = "Reject", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(812, 520)
        Dim grids As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36}
        For Each g In {MSHFlexGrid1, MSHFlexGrid2, MSHFlexGrid3, MSHFlexGrid4}
            g.Size = New Size(395, 235)
            AddHandler g.MouseDown, AddressOf TickRow
            grids.Controls.Add(g)
        Next
        bottom.Controls.AddRange({Check1, Check2, lblText1, Text1, cbCheckReject, cmdOK, cmdReject})
        Controls.AddRange({grids, bottom})
        AcceptButton = cmdOK
        CancelButton = cmdReject
    End Sub

    ' A click on a data row's column 1 ticks or unticks the row.
    Private Sub TickRow(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim g As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = sender
        If g.Col = 1 AndAlso g.Row >= 1 Then g.set_TextMatrix(g.Row, 1, If(g.get_TextMatrix(g.Row, 1) = "1", "0", "1"))
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        cbCheckReject.Checked = DialogResult <> DialogResult.OK
        MyBase.OnFormClosing(e)
    End Sub

    Public Shadows Sub Close()
        Dispose()
    End Sub

End Class
