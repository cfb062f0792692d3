Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' AS_GetDataFromPurchaseTIN_withbat remembered in dataCache (a Scripting.Dictionary), keyed
    ''' by all its arguments, so a repeated product, batch, supplier and sum is read only once. A
    ''' dataCache of Nothing reads every time.
    ''' </summary>
    Public Function AS_GetDataFromPurchaseTIN_withbat_Cached(ByVal dataCache As Object, ByVal PrdCode As Long, ByVal btcno As String, ByVal cCode As Long, ByVal Tblname As String, ByVal SumFld As String, ByVal DateFld As String, ByVal constring As String) As Double
        Dim key As String = PrdCode & "|" & btcno & "|" & cCode & "|" & Tblname & "|" & SumFld & "|" & DateFld
        If dataCache Is Nothing Then Return AS_GetDataFromPurchaseTIN_withbat(PrdCode, btcno, cCode, Tblname, SumFld, DateFld, constring)
        If dataCache.Exists(key) Then Return dataCache(key)
        Dim retval As Double = AS_GetDataFromPurchaseTIN_withbat(PrdCode, btcno, cCode, Tblname, SumFld, DateFld, constring)
        dataCache(key) = retval
        Return retval
    End Function

End Class
