' Looks up the string column of the row whose numeric code column equals a given value, over its
' own ADO connection opened and closed for this one query.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports Microsoft
Imports Microsoft.VisualBasic

Imports System
Imports PmsRep.MGOINFO
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class ReportEssReport2Net

    Public Function SK_IntCodeString(ByVal P_Strfield As String, ByVal P_Intfield As String, ByVal P_Intvalue As String, ByVal P_Tblname As String, ByVal P_Cnnstring As String) As Object

        ' A failing step is skipped, so the result stays Nothing when no row matches or a step
        ' fails.
        On Error Resume Next
        Dim objPmsError As New clsPmsErrorLog

        Dim pCNN As ADODB.Connection = New ADODB.Connection
        pCNN.Open(P_Cnnstring)

        Dim pRst As ADODB.Recordset = New ADODB.Recordset
        Dim pStrname As String
        pStrname = ""
        pRst = Nothing
        pRst = New ADODB.Recordset
        ' Val turns a stored code such as "007" into 7 before comparing; the string field comes
        ' first because it is read as Fields(0).
        pRst.Open("Select " & P_Strfield & " , " & P_Intfield & " from " & P_Tblname & " Where Val( " & P_Intfield & " ) = '" & Replace(P_Intvalue, "'", "''") & "' ", pCNN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim pRecord As Integer
        ' A static cursor gives a real RecordCount; with several matches only the first row is
        ' used.
        pRecord = pRst.RecordCount
        If pRecord > 0 Then
            SK_IntCodeString = pRst.Fields(0).Value
        End If

        If Not IsNothing(pRst) Then
            If pRst.State = ADODB.ObjectStateEnum.adStateOpen Then pRst.Close()
            pRst = Nothing
        End If
        pCNN.Close()

        pRst = Nothing
        GC.Collect()
    End Function

End Class
