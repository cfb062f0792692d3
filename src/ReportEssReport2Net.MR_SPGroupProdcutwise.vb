Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' The group-wise Company/Product Wise Debit Register: MR_SPProdcutwise kept to the product
    ''' groups in txtPCodeList (quoted group names, e.g. "'SOAPS','OILS'") and headed by group.
    ''' </summary>
    Public Sub MR_SPGroupProdcutwise(ByVal myform As Object, ByVal constring As String, ByVal txtPCodeList As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TSalesman As String, ByVal PType1 As Double, ByVal ptype2 As Double, ByVal PType3 As Double, ByVal BST As Integer, ByVal allPName As Integer, ByVal origDate As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        MR_SPProdcutwise(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, P_TSalesman, PType1, ptype2, PType3, BST, allPName, origDate, LoginOperator, RptMenuPath, RptLegend, letterformat, pmsUseFastMode, txtPCodeList)
    End Sub

End Class
