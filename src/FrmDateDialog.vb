' The program's period dialog (behind Sk_CallDateDialog): From and To dates, OK and Cancel.
Public Class FrmDateDialog
    Inherits Form

    ''' <summary>
    ''' DTPicker1 holds the From date and DTPicker2 the To date; the Short format shows the date
    ''' only, with no time.
    ''' </summary>
    Public DTPicker1 As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(60, 12), .Width = 120}
    Public DTPicker2 As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(60, 44), .Width = 120}
    ''' <summary>
    ''' Each button's DialogResult closes a ShowDialog call with that result, so neither button
    ''' needs a Click handler.
    ''' </summary>
    Public cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(20, 80)}
    Public cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(110, 80)}

    Public Sub New()
        Text = "Select The Period"
        ' A fixed border with no maximize or minimize box keeps the dialog at its set size.
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(200, 115)
        Controls.AddRange({New Label With {.Text = "From", .Location = New Point(12, 16), .AutoSize = True}, DTPicker1,
                           New Label With {.Text = "To", .Location = New Point(12, 48), .AutoSize = True}, DTPicker2, cmdOK, cmdCancel})
        ' Enter presses OK and Escape presses Cancel.
        AcceptButton = cmdOK
        CancelButton = cmdCancel
    End Sub

End Class
