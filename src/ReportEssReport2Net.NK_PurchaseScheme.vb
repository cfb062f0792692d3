Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' For each product in P_TPROD1, lists the sale and/or transfer-out lines dated p_Dt1 to p_Dt2
    ''' whose billed-to-free ratio differs from the ratio on that product's purchase detail row.
    ''' P_TPROD1 is pasted into an SQL IN list, so it must already be comma-separated product
    ''' numbers. qtype 1 reads sales, 2 reads transfers out, and anything else reads both. G_PROD =
    ''' 1 adds a heading row per product, and letterformat 0 shows progress and the form.
    ''' </summary>
    Public Sub NK_PurchaseScheme(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal fcdt1 As Object, ByVal tcdt2 As Object, ByVal G_PROD As Object, ByVal h_cdt1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this handler any failing statement is skipped and the next one runs, so a query
        ' that fails to open leaves its recordset closed and the reads and grid writes that depend
        ' on it fail and are skipped too.
        On Error Resume Next
        Dim pmserror As New clsPmsErrorLog
        Dim count1 As Integer
        Dim rcount As Integer = 1
        Dim strSql As String
        Dim str1 As String
        Dim tstring As String
        Dim pcode As String
        Dim frmProcess As Integer
        Dim con7 As New ADODB.Connection
        con7.Open(constring)
        Dim q As Double
        Dim Q1 As String
        Dim Q2 As String
        Dim fq As Double
        'View form
        myform.Caption = "Scheme Difference"
        ' When the start date equals h_cdt1, the heading shows the day after cdt1; otherwise it
        ' shows cdt1 itself. Both branches bold the label and stamp today's date as the "As On"
        ' date.
        If cdt1 = h_cdt1 Then
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Scheme Difference From:" & Format$(cdt1.AddDays(1), "dd/MM/yyyy") & " To:" & Format$(cdt2, "dd/MM/yyyy") & " As On:" & Format$(Now.Date, "dd/MM/yyyy")
        Else
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.text = "Scheme Difference From:" & Format$(cdt1, "dd/MM/yyyy") & " To:" & Format$(cdt2, "dd/MM/yyyy") & " As On:" & Format$(Now.Date, "dd/MM/yyyy")

        End If
        ' Row 0 is the fixed header and data rows start at rcount = 1. Each written row adds one
        ' more grid row, so the grid always keeps a spare empty row after the last filled one.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(6)
        myform.MSHFlexGrid1.FixedRows = 1
        Dim rs As New ADODB.Recordset
        Dim cnt As Integer
        cnt = 0

        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        cnt += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "INVDATE")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        cnt += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        cnt += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        cnt += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "SCHEME DEFINE")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        cnt += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, cnt, "SCHEME GIVEN")
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1700)
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        cnt += 1

        ' With product headings on, the PRODUCT NAME column is hidden by zero width, because the
        ' name is shown in the yellow heading row instead.
        If G_PROD = 1 Then
            myform.MSHFlexGrid1.ColWidth(3) = 0
        End If

        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim hh As Integer
        Dim jexact As Integer
        Dim k As Integer

        ' Gives one row per distinct product number in the purchase details. The right join keeps
        ' purchase numbers that have no product record; their name is then null.
        str1 = "select distinct(purchasedetail.pno1),product.pname " & _
                "from product right join purchasedetail on product.pno1=purchasedetail.pno1 " & _
                "where purchasedetail.pno1 in(" & P_TPROD1 & ") order by product.pname"

        ' A static cursor is used so RecordCount is known up front and AbsolutePosition gives the
        ' 1-based position the progress window needs.
        rs1.Open(str1, con7, ADODB.CursorTypeEnum.adOpenStatic)

        If rs1.RecordCount() > 0 Then
            Dim frmCaption As String
            Dim lngNoOfRec, iCtr As Long
            Dim strIterationPerc As String
            lngNoOfRec = rs1.RecordCount()
            rs1.MoveFirst()
            While rs1.EOF = False

                ' The first product opens the progress window and each later product polls it.
                ' When pmsProcessStatus returns True, the window, recordset and connection are
                ' closed and the method leaves without showing the form or writing the user log.
                If letterformat = 0 Then
                    'Progress Process
                    strIterationPerc = CStr(rs1.AbsolutePosition)
                    iCtr = strIterationPerc
                    frmCaption = "Scheme Diff " & cdt1 & " To " & cdt2
                    If Val(iCtr) = 1 Then
                        frmProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", frmCaption)
                    Else
                        If pmsProcessStatus(frmProcess, frmCaption) = True Then
                            Call pmsCloseProcess(frmProcess)
                            rs1.Close()
                            con7.Close()
                            Exit Sub
                        End If
                    End If
                End If

                ' Selects all purchase detail rows of the current product. Every row carries the
                ' same product name, so the ORDER BY does not rank them, and the row reached by
                ' MoveLast is whichever one the provider returns last.
                str1 = "select product.pno1,product.pname,purchasedetail.qtybilled,purchasedetail.qtyfree " & _
                        "from (purchasedetail left join product on product.pno1=purchasedetail.pno1) " & _
                        "where purchasedetail.pno1= " & rs1.Fields("pno1").Value & " order by product.pname"


                rs2.Open(str1, con7, ADODB.CursorTypeEnum.adOpenStatic)
                If rs2.RecordCount() > 0 Then
                    Dim qr As Double
                    Dim qf As Double
                    Dim cc As Double
                    rs2.MoveLast()
                    qr = 0
                    qf = 0
                    ' A null or zero billed or free quantity is treated as 0.
                    If (IsDBNull(rs2.Fields("qtybilled").Value) = False And (rs2.Fields("qtybilled").Value <> 0)) Then
                        qr = rs2.Fields("qtybilled").Value
                    End If

                    If (IsDBNull(rs2.Fields("qtyfree").Value) = False And (rs2.Fields("qtyfree").Value <> 0)) Then
                        qf = rs2.Fields("qtyfree").Value
                    End If
                    ' cc is the defined scheme as billed units per free unit, rounded to two
                    ' decimals: 10 billed with 1 free gives 10, and 12 with 5 gives 2.4. With no
                    ' free quantity, cc is the billed quantity itself, so 10 billed with 0 free
                    ' also gives 10. Format$ returns text, which is converted back to Double here.
                    If qf <> 0 Then
                        cc = Format$((qr / qf), "###0.00")
                    Else
                        cc = Format$(qr, "###0.00")
                    End If

                    ' Selects this product's sale lines in the date range whose own ratio does not
                    ' match cc, using the same rule as cc. With cc = 10, a line of 20 + 2 has
                    ' ratio 10 and is left out, 20 + 1 has ratio 20 and is listed, and 10 + 0 is
                    ' compared as 10 and left out. The dates are pasted between # signs as date
                    ' literals.
                    If qtype = 1 Then
                        strSql = "select '1' as type1,party.pname,sale.invno,sale.invdate,saledetail.quantity,saledetail.freequantity " & _
                                   "from (saledetail left join sale on saledetail.invno=sale.invno)" & _
                                    "left join party on party.pcode =sale.pcode " & _
                                    "where iif(saledetail.freequantity=0,saledetail.quantity <> " & cc & " ,format(saledetail.quantity / saledetail.freequantity,'###0.00') <> " & cc & " )" & _
                                    "and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & _
                                    "# and saledetail.pno1= " & rs2.Fields("pno1").Value & ""
                    ElseIf qtype = 2 Then
                        ' Applies the same test to transfer-out lines; type1 '2' marks them so the
                        ' grid can prefix TOUT-.
                        strSql = "select '2' as type1,party.pname,transferout.invno,transferout.invdate,transferoutdetail.quantity,transferoutdetail.freequantity " & _
                                   "from (transferoutdetail left join transferout on transferoutdetail.invno=transferout.invno)" & _
                                    "left join party on party.pcode =transferout.pcode " & _
                                    "where iif(transferoutdetail.freequantity=0,transferoutdetail.quantity <> " & cc & " ,format(transferoutdetail.quantity / transferoutdetail.freequantity,'###0.00') <> " & cc & " )" & _
                                    "and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & _
                                    "# and transferoutdetail.pno1=" & rs2.Fields("pno1").Value & ""
                    Else
                        Q1 = "select '1' as type1,party.pname,sale.invno,sale.invdate,saledetail.quantity,saledetail.freequantity " & _
                              "from (saledetail left join sale on saledetail.invno=sale.invno)" & _
                              "left join party on party.pcode =sale.pcode " & _
                              "where  iif(saledetail.freequantity=0,saledetail.quantity <> " & cc & " ,format(saledetail.quantity / saledetail.freequantity,'###0.00') <> " & cc & " )" & _
                              "and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1= " & rs2.Fields("pno1").Value & ""

                        Q2 = "select '2' as type1,party.pname,transferout.invno,transferout.invdate,transferoutdetail.quantity,transferoutdetail.freequantity " & _
                                  "from (transferoutdetail left join transferout on transferoutdetail.invno=transferout.invno)" & _
                                   "left join party on party.pcode =transferout.pcode " & _
                                   "where iif(transferoutdetail.freequantity=0,transferoutdetail.quantity <> " & cc & " ,format(transferoutdetail.quantity / transferoutdetail.freequantity,'###0.00') <> " & cc & " )" & _
                                   "and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & _
                                   "# and transferoutdetail.pno1=" & rs2.Fields("pno1").Value & ""

                        ' For any other qtype, both queries are joined with UNION and ordered by
                        ' party name, which is the only pname in their column lists.
                        strSql = Q1 & " Union " & Q2 & " Order By Pname"
                    End If

                    ' rs, rs1 and rs2 are reused on each iteration, so each must be closed before
                    ' it is opened again; rs is closed below and rs2 at the end of the product
                    ' loop.
                    rs.Open(strSql, con7, ADODB.CursorTypeEnum.adOpenStatic)
                    If rs.RecordCount() > 0 Then

                        ' The product heading is written only when at least one mismatching line
                        ' exists, so products without differences add no rows.
                        If G_PROD = 1 Then
                            myform.MSHFlexGrid1.Row = rcount
                            myform.MSHFlexGrid1.col = 2
                            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            myform.MSHFlexGrid1.set_TextMatrix(rcount, 2, rs2.Fields("pname").Value)
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            rcount = rcount + 1
                        End If

                        rs.MoveFirst()
                        Do While rs.EOF = False
                            count1 = 0
                            ' The type1 marker decides the prefix, so each invoice number shows
                            ' which table the line came from.
                            If rs.Fields("type1").Value = "1" Then
                                tstring = "SALE-"
                            Else
                                tstring = "TOUT-"
                            End If
                            'intial count value=0
                            myform.MSHFlexGrid1.set_TextMatrix(rcount, count1, tstring & rs.Fields("invno").Value)

                            count1 = count1 + 1
                            myform.MSHFlexGrid1.set_TextMatrix(rcount, count1, Format(rs.Fields("invdate").Value, "dd/MM/yy"))

                            count1 = count1 + 1
                            myform.MSHFlexGrid1.set_TextMatrix(rcount, count1, rs.Fields("pname").Value)

                            count1 = count1 + 1
                            myform.MSHFlexGrid1.set_TextMatrix(rcount, count1, rs2.Fields("pname").Value)

                            count1 = count1 + 1
                            ' Defined and given schemes are shown side by side as billed plus
                            ' free, for example 10+1 against 20 + 1, so the raw quantities behind
                            ' the ratio test are visible.
                            myform.MSHFlexGrid1.set_TextMatrix(rcount, count1, qr & "+" & qf)

                            count1 = count1 + 1
                            myform.MSHFlexGrid1.set_TextMatrix(rcount, count1, rs.Fields("quantity").Value & " + " & rs.Fields("freequantity").Value)

                            count1 = count1 + 1
                            ' The grid grows one row ahead of rcount, which keeps the next
                            ' TextMatrix write inside the grid.
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            rcount = rcount + 1
                            rs.MoveNext()

                        Loop
                    End If
                    rs.Close()
                End If
                rs2.Close()
                rs1.MoveNext()
            End While
        End If
        ' A non-zero letterformat hides the form instead of showing it; the grid is still filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' This runs even when letterformat is non-zero, in which case no progress window was
        ' opened and frmProcess is still 0.
        pmsCloseProcess(frmProcess)

        'Enter UserLog
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        'User log end

        If con7.State = ADODB.ObjectStateEnum.adStateOpen Then
            con7.Close()
        End If
    End Sub
End Class
