Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net
	
	Public startmth, endmth As Date
	
	Public retval11 As New Collections.Specialized.ListDictionary
	
	
	''' <summary>
	''' Returns the batchprintname column of the parameter table's first row, using "BATCH" when
	''' that column is null.
	''' </summary>
	Public Function BatchName(ByVal constring As String)
		
		On Error Resume Next
		' Because errors are resumed rather than raised, this default can remain the result.
		BatchName = ""
		
		Dim ssql As String
		Dim item As String
		
		Dim objpmserror As New clsPmsErrorLog
		
		Dim cn As New ADODB.Connection
		cn.Open(constring)
		
		Dim rs As New ADODB.Recordset
		ssql = "select * from parameter"
		rs.Open(ssql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		
		If IsDBNull(rs("batchprintname").Value) = True Then
			item = "BATCH"
		Else
			item = rs("batchprintname").Value
		End If
		rs.Close()
		cn.Close()
		
		BatchName = item
		
	End Function
	
	Public Function DecimalUpto24Num(ByVal obj As Double) As String
		' Forces at least two decimals and keeps at most seven, e.g. 3.5 gives "3.50" and
		' 1.2345678 gives "1.2345678".
		Return Format(obj, "#######0.00#####")
	End Function
	
End Class
