Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net
	
	
	
	''' <summary>
	''' Builds a single-section grid of replace-in totals per product for the parties in P_TCOM over
	''' p_Dt1 to p_Dt2, followed by a yellow total row. P_RT is not read, and h_cdt1 only decides
	''' the punctuation of the heading.
	''' </summary>
	Public Sub ProdwiseRInRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal P_RT As Object, ByVal h_cdt1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
		' Errors are passed over, so a failed query leaves a grid with just the header and a zero
		' total.
		On Error Resume Next

        Dim g As New clsPmsErrorLog

        Dim dbs As New ADODB.Connection

        dbs.Open(constring)
        Dim rs As New ADODB.Recordset
		Dim astr(15) As String
		Dim dd1, dd As Double
        Dim dl1, dl, dl2, dl4, dl3, dl6, dl7 As Double
        Dim label_Renamed, sqlstring, filename As String

        Dim a_out, jj As Integer
        Dim irowcount, count As Integer
        Dim jj1 As Long
        Dim msgstr, hoidx As Integer
        Dim action As SByte

        Dim dm1 As Double
        Dim myform1 As Object
        myform1 = myform

        ' Grouping by replaceindetail.pno1 keeps a product listed even when it has no product row.
        ' Sorting by name puts the grid in alphabetical order.
        sqlstring = "select PRODUCT.PNAME,REPLACEINDETAIL.pno1,sum(quantity) as ss, sum(quantityfree) as ssfree, sum(REPLACEINDETAIL.amount) as ssamt from " & "(replaceindetail LEFT JOIN replacein ON replacein.creditno=replaceindetail.creditno) LEFT JOIN product ON product.pno1=replaceindetail.pno1 WHERE replacein.pcode IN(" & P_TCOM & ") AND replacein.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY replaceindetail.pno1,product.pname ORDER BY PRODUCT.PNAME"
        rs = Nothing
        rs = New ADODB.Recordset

        rs.Open((sqlstring), dbs, ADODB.CursorTypeEnum.adOpenStatic)

		' Data starts on row 1, directly under the fixed header, with no section label row.
		myform1.MSHFlexGrid1.Rows = 2
		myform1.MSHFlexGrid1.set_Cols(5)

		myform1.MSHFlexGrid1.Fixedrows = 1
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If

        myform1.Text = "Replace In Product Wise Report"

        myform1.Label3.Font = New System.Drawing.Font(myform1.Label3.Font.name.ToString, myform1.Label3.Font.size, System.Drawing.FontStyle.Bold)

        ' When cdt1 equals h_cdt1 the heading has a colon after "From"; otherwise it has none,
        ' with the same dates either way.
        If cdt1 = h_cdt1 Then
            myform1.Label3.Text = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform1.Label3.Text = "Replace In Product Wise Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If

        astr(1) = "PNO"
        astr(2) = "PRODUCT NAME"
        astr(3) = "QTY"
        astr(4) = "FREE"
        astr(5) = "AMT"

        For jj = 0 To 4

            myform1.MSHFlexGrid1.set_TextMatrix(0, jj, astr(jj + 1))

        Next

        myform1.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform1.MSHFlexGrid1.set_ColWidth(1, 3500)

        myform1.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform1.MSHFlexGrid1.set_ColWidth(3, 1300)
        myform1.MSHFlexGrid1.set_ColWidth(4, 1500)

        ' Alignment 1 is left-centre and 7 is right-centre, so names read left and figures read
        ' right.
        myform1.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform1.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform1.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        myform1.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

        myform1.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

        dl1 = 0 : dl2 = 0 : dd1 = 0 : dl4 = 0 : dl3 = 0 : dl6 = 0
		a_out = 1
		jj = 0

        If rs.RecordCount > 0 Then rs.MoveFirst()

        jj1 = rs.RecordCount

        label_Renamed = "REPL IN REGISTER " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' The progress window exists only when LetterFormat is 0, and the loop checks it only in
        ' that case.
        If LetterFormat = 0 Then msgstr = pmsSetProcess("Please Wait !!! Preparing Report.....", label_Renamed)

        Do While rs.EOF = False

            If LetterFormat = 0 Then
                ' A True status closes the window, recordset and connection and leaves the method
                ' with the rows written so far and no total row.
                If pmsProcessStatus(msgstr) = True Then
                    Call pmsCloseProcess(msgstr)
                    rs.Close()
                    dbs.Close()
                    Exit Sub
                End If
            End If

            myform1.MSHFlexGrid1.set_TextMatrix(a_out, 0, LTrim(RTrim(rs.Fields("pno1").Value)))
            myform1.MSHFlexGrid1.set_TextMatrix(a_out, 1, rs.Fields("pname").Value)

            myform1.MSHFlexGrid1.set_TextMatrix(a_out, 2, rs.Fields("ss").Value)
            myform1.MSHFlexGrid1.set_TextMatrix(a_out, 3, rs.Fields("ssfree").Value)
            myform1.MSHFlexGrid1.set_TextMatrix(a_out, 4, Format(rs.Fields("ssamt").Value, "########0.00"))

            ' Only the amount is totalled; the quantity and free columns get no sum.
            dl1 = dl1 + rs.Fields("ssamt").Value


            ' The row is added after writing, so with 3 products on rows 1 to 3, a_out ends at 4
            ' and Rows at 5.
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1

            a_out = a_out + 1
            jj = jj + 1

            rs.MoveNext()

        Loop

        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If

        ' This skips one blank row. Continuing that example, row 4 stays empty and the total goes
        ' on row 5.
        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
        a_out = a_out + 1

        myform1.MSHFlexGrid1.Row = a_out
        myform1.MSHFlexGrid1.Col = 1
        myform1.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' jj counts the records written, so the total row shows the product count and, in column
        ' 4, the amount sum formatted like the detail rows.
        myform1.MSHFlexGrid1.set_TextMatrix(a_out, 1, "Total : " & LTrim(RTrim(Str(jj))))

        myform1.MSHFlexGrid1.Row = a_out
        myform1.MSHFlexGrid1.Col = 4
        myform1.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        myform1.MSHFlexGrid1.set_TextMatrix(a_out, 4, Format(dl1, "########0.00"))

        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
        ' Logs the form title and the first 200 characters of the heading.
        Call WriteUserlog(myform1.Text, Mid(myform1.Label3.Text, 1, 200), constring, LoginOperator)

        Call pmsCloseProcess(msgstr)

        myform1 = Nothing
        dbs.Close()
        rs = Nothing

        GC.Collect()


    End Sub

End Class
