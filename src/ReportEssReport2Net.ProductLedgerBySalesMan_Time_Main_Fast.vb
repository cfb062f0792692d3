' Wraps ProductLedgerBySalesMan_Time_Main so that the form's MSHFlexGrid1 stops repainting while
' the report fills it, forwarding every argument unchanged and returning that call's result.
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class ReportEssReport2Net


#Region "Load Product Items data grid option"

    Function ProductLedgerBySalesMan_Time_Main_Fast(ByVal myform As Object, ByVal constring As String, _
                                                      ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, _
    ByVal DispStack As Object, _
    ByVal DispRecord As Object, _
    ByVal LoginOperator As String, _
    Optional ByVal RptMenuPath As String = "", _
                                                     Optional ByVal RptLegend As String = "", _
                                                      Optional ByVal letterformat As Integer = 0) As Object

        ' An error in the wrapped call does not leave the function, so the line that turns redraw
        ' back on still runs.
        On Error Resume Next
        myform.MSHFlexGrid1.Redraw = False


        ProductLedgerBySalesMan_Time_Main_Fast = ProductLedgerBySalesMan_Time_Main(myform, _
                                              constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, _
                                                        LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' Turning redraw back on shows the filled grid.
        myform.MSHFlexGrid1.Redraw = True

    End Function
#End Region

End Class
