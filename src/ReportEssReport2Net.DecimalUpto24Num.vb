' Formats a value as a plain number with two decimal places after reading the decimalupto setting
' from the parameter table, then closes the recordset it opened.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class ReportEssReport2Net
	
	Function DecimalUpto24Num(ByVal target As Object) As Object
		' Errors from opening or reading the parameter table are ignored, and execution continues
		' with the next statement.
		On Error Resume Next
		
		Dim objErrorLog As New clsPmsErrorLog
		Dim rs As New Recordset
		rs = Nothing
		rs = New Recordset
		rs.Open("SELECT * FROM parameter", G_con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		' Every branch uses the same format, so for decimalupto 4, 3, 5, 6 or any other value,
		' target 12.5 becomes "12.50"; Val turns non-numeric text into 0, giving "0.00".
		If rs.Fields("decimalupto").Value = 4 Then
			DecimalUpto24Num = Format(Val(target), "########0.00")
		Else
			If rs.Fields("decimalupto").Value = 3 Then
				DecimalUpto24Num = Format(Val(target), "########0.00")
			Else
				If rs.Fields("decimalupto").Value = 5 Then
					DecimalUpto24Num = Format(Val(target), "########0.00")
				Else
					If rs.Fields("decimalupto").Value = 6 Then
						DecimalUpto24Num = Format(Val(target), "########0.00")
					Else
						DecimalUpto24Num = Format(Val(target), "########0.00")
					End If
				End If
			End If
		End If
		' Close runs only on an open recordset, since Open may have failed.
		If Not IsNothing(rs) Then
			If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
				rs.Close()
			End If
			rs = Nothing
		End If
	End Function
End Class
