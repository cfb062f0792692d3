' Lets the user pick one of five product report variants, unless a variant number is passed in,
' then records the request on a display stack, runs ProdReportAll on the given form and returns
' the updated stack. The choice dialog is filled by Sk_LoadCusparty, and its grid is read before
' SK_FrmCusparty is closed. The returned collection holds the new stack depth under "1" and the
' record array under "2".
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices


Partial Public Class ReportEssReport2Net



    Public Function ProdReportAll_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal arptname As Integer = 0) As Object
        ' A failing statement is skipped and the next one runs, so a failed connection or missing
        ' control does not stop the report.
        On Error Resume Next

        Dim rptname As Integer
        Dim wc As String
        Dim slctHide As String

        Dim HideOPT As String

        Dim o As New clsPmsErrorLog
        Dim rsrpt As New ADODB.Connection
        rsrpt.Open(constring)
        ' Empties the target grid, label and caption before any report output.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        ' Zero means the user chooses; any other value is used directly as the report number.
        If arptname = 0 Then

            Dim tblcusparty, selectfldname As String
            Dim Chk_Edt_Add, Chk_Combo As String
            tblcusparty = "|SL|All,Rack Wise,Group Wise,Company Wise,Potential Wise"
            Chk_Edt_Add = "1"
            Chk_Combo = "2000"
            selectfldname = "SELECT:"
            wc = "Select Invoice Wise Report"
            Call Sk_LoadCusparty(tblcusparty, 1, selectfldname, Chk_Combo, Chk_Edt_Add, 2, rsrpt, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, wc, "", "", False)

            ' Rejecting ends the function with no return value, so the caller gets Nothing and
            ' nothing is pushed.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_FrmCusparty.Close()
                rsrpt.Close()
                Exit Function
            End If

            ' The first row whose column 1 holds 1 sets the number: rows 2 and 4 both marked gives
            ' 2. With no row marked, rptname stays 0.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                rptname = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                rptname = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                rptname = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                rptname = 4
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
                rptname = 5
            End If
        Else
            rptname = arptname
        End If
        ' Runs on both paths, including when arptname was passed in.
        SK_FrmCusparty.Close()


        ' Each run pushes one eight-column record (0 to 7), which holds the title, the form, the
        ' connection string, the options, the date range and the report number.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "List Of The All Product" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = HideOPT
        DispRecord(DispStack, 4) = slctHide
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CStr(rptname)

        Call ProdReportAll(myform, constring, HideOPT, slctHide, ReportFromDate, EndDate, rptname, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' retval11 is cleared and reused, and through it the caller gets the new depth and
        ' records.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        rsrpt.Close()
        Return retval11
    End Function


End Class
