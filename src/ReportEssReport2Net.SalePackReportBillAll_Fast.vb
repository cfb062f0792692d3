' Offers a second entry point to SalePackReportBillAll that always passes True as the extra final
' argument.
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Takes every parameter of SalePackReportBillAll except the last, with the same optional
    ''' defaults, so callers can switch between the two without changing arguments.
    ''' </summary>
    Public Function SalePackReportBillAll_Fast(ByVal myform As Object, constring As String, UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date,
                                      ByVal DispStack As Object,
                                       ByVal DispRecord(,) As Object,
                                       ByVal LoginOperator As String,
                                       Optional RptMenuPath As String = "",
                                       Optional RptLegend As String = "",
                                       Optional letterformat As Integer = 0
                                       ) As Object
        ' Passes all arguments through unchanged and in order, and returns the callee's result as
        ' is.
        Return Me.SalePackReportBillAll(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat, True)
    End Function

End Class
