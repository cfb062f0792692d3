' Reads bill-numbering settings from a database through ADODB: one function gives the length of
' the sale bill series name, the other gives the report word or type text for a document kind.
' Each call opens and closes its own connection from the given connection string. Both use On
' Error Resume Next, so errors are not raised to the caller.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.OleDb
Imports EssPmsCommonConstant

Partial Public Class ReportEssReport2Net

#Region "Bill Series Length :: MODIFIED "

    ''' <summary>
    ''' Returns 0 unless Tag is "SALE" after trimming and upper-casing, and a row is found with a
    ''' non-null length.
    ''' </summary>
    Private Function AS_GetBillSeriesLength_210911(constring As String, Tag As String) As Integer
        On Error Resume Next
        Dim PmsError As New clsPmsErrorLog
        Dim str As String
        Dim mycon As Connection
        Dim Myrs As Recordset
        Dim ln As Integer
        mycon = New Connection
        mycon.Open(constring)
        ln = 0
        Myrs = New Recordset
        If UCase(Trim(Tag)) = "SALE" Then
            str = "Select len(seriesname) as Ln from billseries where billtype='SALE'"
            If Myrs.State = 1 Then Myrs.Close()
            Myrs.Open(str, mycon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Myrs.RecordCount > 0 Then
                ' Only the first row's length is read, even if several SALE series exist.
                ln = IIf(IsDBNull(Myrs.Fields(0).Value) = True, 0, Myrs.Fields(0).Value)
            End If
            Myrs.Close()
        End If
        If mycon.State = 1 Then mycon.Close()
        Return ln
    End Function

    Private Function AS_GetTypeOfTheTable_200911(constring As String, tp As String, defVaule As String) As String
        On Error Resume Next
        Dim PmsError As New clsPmsErrorLog
        Dim str As String
        Dim mycon As Connection
        Dim Myrs As Recordset
        Dim checkStr() As String = Split(defVaule, ",")
        Dim i As Integer

        mycon = New Connection
        mycon.Open(constring)

        Myrs = New Recordset
        ' The document kind is matched after trimming and upper-casing; an unknown kind leaves str
        ' unset, so no query runs.
        If UCase(Trim(tp)) = "SALE" Then
            str = "select salereportword from parameter"
        ElseIf UCase(Trim(tp)) = "TOUT" Then
            str = "select toutreportword from parameter"
        ElseIf UCase(Trim(tp)) = "TIN" Then
            str = "select tinreportword from parameter"
        ElseIf UCase(Trim(tp)) = "PURCHASE" Then
            str = "select PurchaseReportWord from parameter"
        ElseIf UCase(Trim(tp)) = "PACKING SLIP" Then
            str = "select type from pack"
        ElseIf UCase(Trim(tp)) = "MONEY RECEIPT" Then
            str = "SELECT TYPE FROM [money]"
        ElseIf UCase(Trim(tp)) = "VOUCHER" Then
            str = "SELECT type FROM voucher"
        ElseIf UCase(Trim(tp)) = "JOURNAL" Then
            str = "SELECT type FROM journal"
        ElseIf UCase(Trim(tp)) = "MULTI VOUCHER" Then
            str = "SELECT type FROM Mjournal"
        ElseIf UCase(Trim(tp)) = "CHALLAN" Then
            str = "SELECT type FROM challan"
        End If

        Dim value As String
        If str <> "" Then
            If Myrs.State = 1 Then Myrs.Close()
            Myrs.Open(str, mycon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Myrs.RecordCount > 0 Then
                ' Only the first row's value is used, and a database null becomes an empty string.
                value = IIf(IsDBNull(Myrs.Fields(0).Value) = True, "", Myrs.Fields(0).Value)
            End If
            Myrs.Close()
        End If

        ' The fallback is used when the query found nothing, the value was null or empty, or the
        ' kind was unknown.
        If value = "" Then
            For i = LBound(checkStr) To UBound(checkStr)
                Dim SubcheckStr() As String = Split(checkStr(i), ":")
                ' defVaule holds comma-separated "kind:value" pairs matched case-insensitively, so
                ' "SALE:Invoice,TIN:Stock In" with tp " tin " gives "Stock In".
                If UCase(Trim(tp)) = UCase(Trim(SubcheckStr(0))) Then
                    value = SubcheckStr(1)
                    Exit For
                End If
            Next
        End If

        If mycon.State = 1 Then mycon.Close()
        Return value
    End Function

#End Region

End Class
