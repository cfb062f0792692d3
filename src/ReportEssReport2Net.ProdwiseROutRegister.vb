Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net

	'+++++++++++++ ProductWise  ReplaceOut Report
	Public Sub ProdwiseROutRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal P_RT As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
		'UPGRADE_NOTE: On Error GoTo was upgraded to On Error Resume Next. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
		On Error Resume Next
		' Builds a product-wise replace-out summary for a date range and a set of party codes.
		' Each product gets one row with its summed quantity, free quantity and amount, and a
		' highlighted total row follows. One parameterised ADODB query feeds MSHFlexGrid1 on the
		' passed form while a progress window runs that can cancel the run. A user-log entry is
		' written at the end. With On Error Resume Next in force, a failing statement is skipped
		' and the routine carries on.
		Dim g As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		cn.Open(constring)
		Dim DNAME, a, aX, tempstr, tempstr2, tempstr3, tempstr4, tempstr5, tempstr6, Kprefix, strdummy As String
		Dim strcol(15) As String
		Dim b, i, P_Width, colct As Integer
		Dim ct As Integer
		Dim j, result, Ansr As Integer
		Dim NB As Long
		Dim RecCnt As Long
		Dim AbsPosition As Integer
		Dim Mydata As Object
		Dim Mdt2, Mdt1 As Date
		Dim Mno As Integer
		Dim bo As Boolean
		Dim Pr_id As Integer
		Dim ExpDt, mJPGfld As String
		Dim xdt, rw As Integer
		Dim tbl As String
		Dim Ss, Ss1, Ss2, Ss3, K, U As Double
		Dim k1, k2, k3, k4, T1 As Double
		Dim Kp1, Kp2, Kp3 As Double
		Dim rePQF, reF, reL As Integer
		Dim PID As Integer
		Dim Myst As String
		Dim Tmamt As Double

		Dim rsD As New ADODB.Recordset
		Dim xForm As Object

		'UPGRADE_NOTE: str was upgraded to str_Renamed. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
		Dim str_Renamed As String

		xForm = myform
		' LetterFormat 0 shows the form while it fills. Any other value fills it hidden.
		If LetterFormat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If

		Dim partyValues As System.Collections.Generic.List(Of Object)
		partyValues = PartyCodeValues(P_TCOM)
		' One "?" per party value, e.g. three values give "?,?,?".
		Dim partyIn As String = String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count))
		'18.03.08 Changed from Product.Pno to Pno1
		str_Renamed = "select product.pname, replaceoutdetail.pno1,sum(quantity) as ss, sum(freequantity) as ssfree, sum(replaceoutdetail.amount) as ssamt from (replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)left join product on product.pno1=replaceoutdetail.pno1 where replaceout.invdate between # " & Format(cdt1, "MM\/dd\/yyyy") & "# and # " & Format(cdt2, "MM\/dd\/yyyy") & "#  and replaceout.pcode in(" & partyIn & ") group by product.pname,replaceoutdetail.pno1 order by product.pname, replaceoutdetail.pno1"
		rsD = Nothing
		rsD = New ADODB.Recordset
		Dim cmd As New ADODB.Command
		cmd.ActiveConnection = cn
		cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
		cmd.CommandText = str_Renamed
		' partyIn holds one placeholder per entry of partyValues, so the parameters appended here
		' must match those placeholders in number and order.
		AppendPartyParams(cmd, partyValues)
		' A static cursor gives a real RecordCount and AbsolutePosition. The row loop and the
		' progress check below rely on both.
		rsD.Open(cmd, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic)

		' The grid starts as a header plus one spare row. Each record fills the spare row and then
		' adds another, so an empty row always trails the data.
		xForm.MSHFlexGrid1.Rows = 2
		xForm.MSHFlexGrid1.set_Cols(5)
		xForm.MSHFlexGrid1.fixedRows = 1
		If rsD.RecordCount > 0 Then
			rsD.MoveFirst()
		End If
		xForm.Text = "Replace Out Product Wise Report"
		xForm.Label3.Font = New Font(xForm.Label3.Font.name.ToString, xForm.Label3.Font.size, FontStyle.Bold)
		If h_cdt1 = cdt1 Then
			xForm.Label3.Text = "Replace Out Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		Else
			xForm.Label3.Text = "Replace Out Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		End If
		strcol(1) = "PNO"
		strcol(2) = "PRODUCT NAME"
		strcol(3) = "QTY"
		strcol(4) = "FREE"
		strcol(5) = "AMT"
		' Header text comes from strcol(1) to strcol(5) and goes into columns 0 to 4.
		For colct = 0 To 4
			xForm.MSHFlexGrid1.set_TextMatrix(0, colct, strcol(colct + 1))
		Next colct
		xForm.MSHFlexGrid1.set_ColWidth(0, 1000)
		xForm.MSHFlexGrid1.set_ColWidth(1, 3500)
		xForm.MSHFlexGrid1.set_ColWidth(2, 1200)
		xForm.MSHFlexGrid1.set_ColWidth(3, 1200)
		xForm.MSHFlexGrid1.set_ColWidth(4, 1500)

		' Alignment 1 is left-centre and 7 is right-centre, which puts the three figure columns on
		' the right.
		xForm.MSHFlexGrid1.set_ColAlignment(0, 1)
		xForm.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
		xForm.MSHFlexGrid1.set_ColAlignment(1, 1)
		xForm.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
		xForm.MSHFlexGrid1.set_ColAlignment(2, 7)
		xForm.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
		xForm.MSHFlexGrid1.set_ColAlignment(3, 7)
		xForm.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
		xForm.MSHFlexGrid1.set_ColAlignment(4, 7)
		xForm.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

		' k3 accumulates the amount total and rw counts product rows. Mno is the next grid row to
		' write, starting just below the header.
		k3 = 0
		k4 = 0
		k1 = 0
		Kp1 = 0
		Kp3 = 0
		T1 = 0
		Mno = 1
		rw = 0
		If rsD.RecordCount > 0 Then
			rsD.MoveFirst()
		End If
		RecCnt = rsD.RecordCount
		Do While Not rsD.EOF
			AbsPosition = rsD.AbsolutePosition
			NB = AbsPosition
			Myst = "Replace Out Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			' The first record opens the progress window and keeps its handle in ct. On every
			' later record a True status means cancel: the progress window, recordset and
			' connection are closed, and the sub returns without a total row or log entry.
			If Val(NB) = 1 Then
				ct = pmsSetProcess("Please Wait !!! Preparing Report.....", Myst)
			Else
				If pmsProcessStatus(ct, "") Then pmsCloseProcess(ct) : rsD.Close() : cn.Close() : Exit Sub
			End If
			mJPGfld = "Gathering Information....."
			'==========================
			xForm.MSHFlexGrid1.set_TextMatrix(Mno, 0, LTrim(RTrim(rsD.Fields("pno1").Value)))
			xForm.MSHFlexGrid1.set_TextMatrix(Mno, 1, rsD.Fields("pname").Value)
			xForm.MSHFlexGrid1.set_TextMatrix(Mno, 2, rsD.Fields("ss").Value)
			xForm.MSHFlexGrid1.set_TextMatrix(Mno, 3, rsD.Fields("ssfree").Value)
			xForm.MSHFlexGrid1.set_TextMatrix(Mno, 4, Format(rsD.Fields("ssamt").Value, "########0.00"))
			' Only the amount is totalled. The quantity and free columns get no total.
			k3 = k3 + rsD.Fields("ssamt").Value
			xForm.MSHFlexGrid1.Rows = xForm.MSHFlexGrid1.Rows + 1
			Mno = Mno + 1
			rw = rw + 1
			rsD.MoveNext()
			'========================
		Loop 
		If Not IsNothing(rsD) Then
			If rsD.State = ADODB.ObjectStateEnum.adStateOpen Then rsD.Close()
			rsD = Nothing
		End If
		' Example with 3 products: data sits in rows 1 to 3, and the loop leaves Mno at 4 with 5
		' rows. This step makes Mno 5 with 6 rows, so row 4 stays blank and the totals go in row
		' 5.
		xForm.MSHFlexGrid1.Rows = xForm.MSHFlexGrid1.Rows + 1
		Mno = Mno + 1
		xForm.MSHFlexGrid1.Row = Mno
		xForm.MSHFlexGrid1.Col = 1
		xForm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		' Column 1 shows the count of product rows, and column 4 shows the summed amount.
		xForm.MSHFlexGrid1.set_TextMatrix(Mno, 1, "Total : " & LTrim(RTrim(Str(rw))))
		xForm.MSHFlexGrid1.Row = Mno
		xForm.MSHFlexGrid1.Col = 4
		xForm.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		xForm.MSHFlexGrid1.set_TextMatrix(Mno, 4, Format(k3, "########0.00"))

		' This adds one more blank row below the totals.
		xForm.MSHFlexGrid1.Rows = xForm.MSHFlexGrid1.Rows + 1
		' The log receives the form caption and at most the first 200 characters of the heading
		' label.
		Call WriteUserlog(xForm.Text, Mid(xForm.Label3.Text, 1, 200), constring, LoginOperator)
		Call pmsCloseProcess(ct)
		xForm = Nothing
		cn.Close()
		rsD = Nothing

		GC.Collect()
	End Sub

	'----------------------------End----------------------------'
End Class
