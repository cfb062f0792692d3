Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' SalesMan Summary of the load bills (companyorder snos, e.g. "4,7") in P_TCSno. The rows
    ''' come from Sk_SalesmanSaleReportCombined_250310, which this hands myform's grid to:
    ''' P_RTYPE 1 takes sale bills, 2 transfer-out bills, 3 both; P_PSaledetail 1 adds the
    ''' product-wise sale detail. This sets the title, the 11 columns and their header row around
    ''' it. hqstr, salemname (names joined by ":$:", shown in the title), P_TSalesman,
    ''' SaleOptionWord, hqnames and the report words are the caller's dialog values; the combined
    ''' report reads its words from Parameter itself.
    ''' </summary>
    Public Sub Sk_SalesmanSaleReport_250310(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal hqstr As String, ByVal P_TCSno As String, ByVal P_RTYPE As Integer, ByVal salemname As String, ByVal P_TSalesman As String, ByVal SaleOptionWord As String, ByVal hqnames As Integer, ByVal SaleReportWord As String, ByVal ToutReportWord As String, ByVal LoginOperator As String, ByVal P_PSaledetail As Integer, Optional ByVal pmsUseFastMode As Boolean = False)
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        Dim Pbar As Integer
        Dim c As Integer
        Dim hd() As String = {"INVOICE NO", "DATE", "PARTY", "ADDRESS", "CITY", "GROSS", "CASH", "CHEQUE", "NET AMT", "ITEMS", "WEIGHT"}

        myform.Show()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "SalesMan Summary"
        myform.Label3.Text = "SalesMan Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        If salemname <> "" Then myform.Label3.Text = myform.Label3.Text & " [ " & Replace(salemname, ":$:", ", ") & " ]"

        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(11)
        For c = 0 To 10
            myform.MSHFlexGrid1.set_TextMatrix(0, c, hd(c))
            myform.MSHFlexGrid1.set_ColWidth(c, IIf(c = 2 Or c = 3, 2500, 1200))
            myform.MSHFlexGrid1.set_ColAlignment(c, IIf(c < 5, 1, 7))
        Next

        ' With no load bill in the range there is nothing to report, only the header row.
        If P_TCSno <> "" Then
            Pbar = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
            If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = False
            ' The combined report opens its own connection from constring, so none is passed.
            Sk_SalesmanSaleReportCombined_250310(constring, myform.MSHFlexGrid1, P_TCSno, p_Dt1, p_Dt2, P_RTYPE, Nothing, P_PSaledetail, pmsUseFastMode)
            If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = True
            pmsCloseProcess(Pbar)
        End If
        myform.MSHFlexGrid1.FixedRows = 1

        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
    End Sub

End Class
