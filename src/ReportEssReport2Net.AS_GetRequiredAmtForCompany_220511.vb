Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' The amount received from one supplier: SUM(total) of its purchase (Tblname "purchase") or
    ''' transfer-in ("transferin") bills whose DateFld column lies between ReportFromDate and
    ''' EndDate, like AS_GetDataFromPurchaseTIN_220511. Any other table, a DateFld that is not a
    ''' plain column name, or no bills give 0.
    ''' </summary>
    Public Function AS_GetRequiredAmtForCompany_220511(ByVal cCode As Long, ByVal Tblname As String, ByVal DateFld As String, ByVal constring As String) As Double
        On Error Resume Next
        Dim clog As New clsPmsErrorLog
        Dim retval As Double = 0
        If Tblname <> "purchase" And Tblname <> "transferin" Then Return 0
        If DateFld = "" Or DateFld Like "*[!A-Za-z0-9_]*" Then Return 0

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = "SELECT SUM(" & Tblname & ".total) AS RetVal FROM " & Tblname & " WHERE " & Tblname & ".pcode = ? AND " & Tblname & "." & DateFld & " BETWEEN ? AND ?"
        cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, CDbl(cCode)))
        cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, ReportFromDate))
        cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, EndDate))
        Dim rstemp As New ADODB.Recordset
        rstemp.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' SUM over no bills is Null, which leaves 0.
        If rstemp.RecordCount > 0 Then
            If Not IsDBNull(rstemp.Fields("RetVal").Value) Then retval = CDbl(rstemp.Fields("RetVal").Value)
        End If
        rstemp.Close()
        cn.Close()
        Return retval
    End Function

End Class
