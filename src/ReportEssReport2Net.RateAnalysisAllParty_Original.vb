' Builds a rate list analysis grid on the given form. For each product, in product-name order, it
' looks up that product's sale lines with positive quantity sold to the parties listed in P_TCOM,
' and shows only the newest one. The product recordset drives the loop, and a second recordset is
' opened and closed for every product. Grid row HG advances only when a matching sale exists. A
' progress display opened on the first product is polled on every later one and can end the run
' early. One ADODB connection serves both queries and is closed at the end.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports SK_ModGlobal

Partial Public Class ReportEssReport2Net

    Public Sub RateAnalysisAllParty_Original(ByVal myform As Object, ByVal constring As String, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution resumes at the next one, so errors do not
        ' stop the report; they only leave the affected values or cells unset.
        On Error Resume Next

        Dim con As New ADODB.Connection
        con.Open(constring)

        Dim SqlStr As String
        Dim ra As Double
        Dim sa As Long
        Dim FP As String
        Dim PC As String
        Dim HG As Integer
        Dim k As Integer
        Dim rv As Integer
        Dim EntryTotal As Long
        Dim j As Long

        Dim rs As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset

        ' Slot 0 is unused; headings 1 to 11 land in grid columns 0 to 10 through the HG - 1
        ' offset in the loop below.
        Dim field(11) As String
        ra = P_TCOM

        field(1) = "NO"
        field(2) = "PRODUCT"
        field(3) = "COMPANY"
        field(4) = BatchName(constring)
        field(5) = "RATE"
        field(6) = "SCHEME"
        field(7) = "DISC %"
        field(8) = "TAX"
        field(9) = "INV NO"
        field(10) = "INV DATE"
        field(11) = "PARTY NAME"

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "||RATE LIST ANALYSIS||"
        myform.Label3.Text = "Latest Business Rate List [PARTY] "

        'Formatting
        myform.MSHFlexGrid1.Rows = 2
        ' Starts with the heading row plus one blank data row; each matched product fills the
        ' current blank row and appends another, so the grid ends with one empty row.
        myform.MSHFlexGrid1.set_Cols(11)
        myform.MSHFlexGrid1.fixedRows = 1

        For HG = 1 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, HG - 1, field(HG))
        Next HG
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 1200)
        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1200)
        myform.MSHFlexGrid1.set_ColWidth(9, 1200)
        myform.MSHFlexGrid1.set_ColWidth(10, 3000)


        'Left
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        ' Data cells and the fixed heading cell get the same alignment; in the flex grid, value 1
        ' is left-center.
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        'Right
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        ' Value 7 is right-center, applied to the rate, scheme and discount columns; from column 7
        ' on the value goes back to 1.
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)

        ' HG is reused as the next grid row to fill, since row 0 holds the headings.
        HG = 1
        ' The left join keeps products whose company code has no party record; their COMPANY1 is
        ' then null.
        SqlStr = "select product.*, party.pname AS COMPANY1 from product LEFT JOIN party ON party.pcode=product.company order by PRODUCT.pname"

        rs = Nothing
        rs = New ADODB.Recordset
        ' A static cursor makes RecordCount report the real row count, which this check and the
        ' per-product test below rely on.
        rs.Open(SqlStr, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If

        EntryTotal = rs.RecordCount

        'Only numeric party codes go into the IN list
        Dim PcodeList As String = ""
        Dim PcodeItem As String
        ' Non-numeric pieces are dropped and numeric ones normalized, so " 12,abc,7" becomes
        ' "12,7": Val gives 12, Str gives " 12", and LTrim removes the sign space.
        For Each PcodeItem In Split(CStr(P_TCOM), ",")
            If IsNumeric(PcodeItem) Then
                If PcodeList <> "" Then PcodeList = PcodeList & ","
                PcodeList = PcodeList & LTrim(Str(Val(PcodeItem)))
            End If
        Next

        Do While Not rs.EOF

            ' AbsolutePosition is 1 for the first record, which is where the progress display is
            ' created; every later record polls it instead.
            rv = rs.AbsolutePosition
            j = rv
            FP = "Rate List Party From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")

            If Val(j) = 1 Then
                k = pmsSetProcess("Please Wait !!! Preparing Report.....", FP)
            Else
                ' When the status call returns True, the progress, main recordset and connection
                ' are closed and the method returns at once. The rows already filled stay, and the
                ' Show or Hide step is skipped.
                If pmsProcessStatus(k, "") Then pmsCloseProcess(k) : rs.Close() : con.Close() : Exit Sub
            End If

            PC = "Gathering Information....."
            sa = rs.Fields("pno1").Value

            ' Ordering by newest invoice date, then highest invoice number, makes the first row of
            ' rs2 the latest qualifying sale, and only that row is shown.
            SqlStr = "select saledetail.batchno,saledetail.rate,saledetail.scheme,saledetail.discountper,saledetail.taxper,saledetail.invno,sale.invdate,party.pname AS PARTY from ((saledetail inner join sale on saledetail.invno=sale.invno) LEFT JOIN party ON party.pcode=sale.pcode) Where (quantity >0 and pno1 =" & LTrim(RTrim(Str(sa))) & ") and SALE.PCODE IN (" & PcodeList & ") order by invdate desc,saledetail.invno desc"

            rs2 = Nothing
            rs2 = New ADODB.Recordset
            rs2.Open(SqlStr, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Products with no qualifying sale add no row, so HG can lag behind the product
            ' position.
            If rs2.RecordCount > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(HG, 0, Str(rs.Fields("pno1").Value))
                myform.MSHFlexGrid1.set_TextMatrix(HG, 1, rs.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(HG, 2, rs.Fields("COMPANY1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(HG, 3, rs2.Fields("batchno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(HG, 4, DecimalUpto24Num(rs2.Fields("rate").Value))
                myform.MSHFlexGrid1.set_TextMatrix(HG, 5, rs2.Fields("scheme").Value)
                myform.MSHFlexGrid1.set_TextMatrix(HG, 6, Format(Val(rs2.Fields("discountper").Value), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(HG, 7, rs2.Fields("taxper").Value)
                myform.MSHFlexGrid1.set_TextMatrix(HG, 8, rs2.Fields("invno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(HG, 9, Format(rs2.Fields("invdate").Value, "dd/MM/yy"))
                myform.MSHFlexGrid1.set_TextMatrix(HG, 10, rs2.Fields("PARTY").Value)

                HG = HG + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If

            ' Closing the detail recordset before the next iteration keeps only one detail query
            ' open at a time.
            If Not IsNothing(rs2) Then
                If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
                rs2 = Nothing
            End If

            rs.MoveNext()
        Loop

        If Not IsNothing(rs) Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing
        End If

        ' With a nonzero LetterFormat the grid is still filled, but the form is hidden rather than
        ' displayed.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        pmsCloseProcess(k)
        con.Close()
        rs2 = Nothing : rs = Nothing
        GC.Collect()

    End Sub


End Class
