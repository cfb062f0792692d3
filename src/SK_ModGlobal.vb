' The program's global module: the period dialog, the progress window of long reports (pms*), the open
' connections the host gives the reports, and the globals a few reports keep between calls.
Public Module SK_ModGlobal

    ' The host opens G_con on the main database (user log, parameter table, currency).
    Public G_con As New ADODB.Connection
    ' The connection that holds db_backup_set; Set_clientid opens it.
    Public cn4 As New ADODB.Connection
    Public GBG_ColWidth(), GBG_FixedCols(), GBG_headerArr() As String
    Public GBG_optiontitle As String = ""
    Public GBG_needoptiongrid As Boolean
    Public rprg As Integer
    Public db_bkname As String = ""
    Public g_rptview_userid As Integer
    Public UseDateInDMY As Boolean

    Private ReadOnly processes As New Dictionary(Of Integer, FrmProcess)
    Private lastProcess As Integer

    ' Asks the user for the report period, starting from ReportFromDate and EndDate. OK stores the chosen dates
    ' back there and returns DialogResult.OK; backing out leaves them and returns 5 (DialogResult.Ignore).
    Public Function Sk_CallDateDialog(ByVal constring As String, ByVal mode As Integer) As Integer
        Using f As New FrmDateDialog
            If ReportFromDate >= f.DTPicker1.MinDate Then f.DTPicker1.Value = ReportFromDate
            If EndDate >= f.DTPicker2.MinDate Then f.DTPicker2.Value = EndDate
            If f.ShowDialog() <> DialogResult.OK Then Return DialogResult.Ignore
            ReportFromDate = f.DTPicker1.Value.Date
            EndDate = f.DTPicker2.Value.Date
            Return DialogResult.OK
        End Using
    End Function

    ' Opens a progress window with a Cancel button and returns its handle (never 0).
    Public Function pmsSetProcess(ByVal msg As String, ByVal title As String) As Integer
        lastProcess += 1
        processes(lastProcess) = New FrmProcess(title, msg)
        processes(lastProcess).Show()
        Return lastProcess
    End Function

    ' Lets the window answer the user and shows msg if given; True once the user has cancelled.
    Public Function pmsProcessStatus(ByVal h As Integer, Optional ByVal msg As String = "") As Boolean
        Dim f As FrmProcess = Nothing
        Return processes.TryGetValue(h, f) AndAlso f.Poll(msg)
    End Function

    ' Closes the window; a handle that was never set (0) or is already closed is ignored.
    Public Sub pmsCloseProcess(ByVal h As Integer)
        Dim f As FrmProcess = Nothing
        If processes.TryGetValue(h, f) Then processes.Remove(h) : f.Dispose()
    End Sub

    ' Opens cn4 on the database the host opened G_con on.
    Public Sub Set_clientid()
        If cn4.State <> ADODB.ObjectStateEnum.adStateOpen AndAlso G_con.State = ADODB.ObjectStateEnum.adStateOpen Then cn4.Open(G_con.ConnectionString)
    End Sub

    ' MR_BillWisePurSale_Main calls it after closing the picker; what it did is not known, and its sibling
    ' MR_BillWisePurSale_Main_g27062019 pushes the display stack itself, so there is nothing for it to do.
    Public Sub mDispStack(ByVal kind As Integer, ByVal push As Boolean, ByVal cn As Object, ByVal n As Integer, ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal s4 As String, ByVal s5 As String)
    End Sub

End Module
