' Fills a report form's flex grid with per-product purchase sums for purchases dated between two
' dates whose pcode appears in temp's dinteger column, then adds a highlighted grand-total row.
' Everything happens in one pass and in this order: set up a nine-column header, run one grouped
' query, write one row per product while keeping four running totals, then write the total row and
' a user log entry. A progress window from SK_ModGlobal opens on the first record and is polled on
' each later one.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class ReportEssReport2Net
	
    ''' <summary>
    ''' myform is typed Object and Option Strict is Off, so Label3, MSHFlexGrid1, Text, Show and
    ''' Hide are resolved at run time. cdt1 and cdt2 bound both the caption label and the query's
    ''' date range.
    ''' </summary>
    Public Sub PurchaseReportProductBySupplier(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal loginoperator As String)
        ' A runtime error skips only the failing statement and execution carries on, so a failed
        ' open, query or field read leaves a partly filled grid rather than raising to the caller.
        On Error Resume Next
        Dim myerr As Object
        Dim o As New clsPmsErrorLog
        Dim myconn As New Connection
        myconn.Open(constring)
        Dim lgl As Integer
        Dim vvstr, myval As String
        Dim myprocess, myrec As Integer
        Dim lgl2 As Long
        Dim dblGrdTotal1, dblGrdTotal2, dblGrdTotal3, dblGrdTotal4 As Double
        Dim myrecset As New ADODB.Recordset
        Dim arr1(9) As String
        If myerr = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.label3.font.name.toString, myform.label3.font.size, FontStyle.Bold)
        myform.text = "|| Product Wise Purchase Supplier Detail (Special Report) ||"
        ' This label text is also what goes to the user log, cut to its first 200 characters.
        myform.Label3.Text = "Purchase Report Product Supplier Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' Slot 0 stays empty; the loop below writes slot n into grid column n - 1.
        arr1(1) = "P NO"
        arr1(2) = "PRODUCT NAME"
        arr1(3) = "QTY"
        arr1(4) = "FREE"
        arr1(5) = "RPL"
        arr1(6) = "AMT"
        arr1(7) = "DISC"
        arr1(8) = "TAX"
        arr1(9) = "NET AMT"

        lgl = 0

        ' Row 0 is the fixed header and row 1 waits for the first product. Each product row adds
        ' one more row, so one blank row always sits below the last product.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(9)
        myform.MSHFlexGrid1.fixedRows = 1
        For lgl = 1 To 9

            myform.MSHFlexGrid1.set_TextMatrix(0, lgl - 1, arr1(lgl))

        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        ' Alignment 1 is the grid's left-center setting and 7 its right-center, so the number and
        ' name columns align left and the seven figure columns align right, in both body and
        ' header.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

        lgl = 1

        dblGrdTotal1 = 0
        dblGrdTotal2 = 0
        dblGrdTotal3 = 0
        dblGrdTotal4 = 0
        myrecset = Nothing
        myrecset = New ADODB.Recordset
        ' Sums each product's quantities and money over matching purchase lines. Dates go in as
        ' #MM/dd/yyyy#, with the slashes escaped so they stay "/" whatever the locale. Cursor type
        ' 3 is static, which supplies the RecordCount and AbsolutePosition used below.
        myrecset.Open("select product.pname, purchasedetail.pno1, " & _
                        "sum(qtybilled) as qq1, " & _
                        "sum(qtyfree) as qq2, " & _
                        "sum(qtyrepl) as qq3, " & _
                        "sum(total) as qq4," & _
                        "sum(discountamount) as qq5," & _
                        "sum(tax) as qq6 " & _
                        "from purchasedetail inner join product on purchasedetail.pno1=product.pno1 " & _
                        "where sno in " & _
                        "(select purchase.sno from purchase where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and purchase.pcode in (select dinteger from temp))" & _
                        " group by purchasedetail.pno1, product.pname order by pname ", constring, 3, -1)
        If myrecset.RecordCount > 0 Then
            myrecset.MoveFirst()
        End If
        Do While Not myrecset.EOF
            ' AbsolutePosition counts from 1, so only the first record opens the progress window.
            myrec = myrecset.AbsolutePosition
            lgl2 = myrec

            vvstr = "Product Wise Purchase Supplier Detail (Special Report) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(lgl2) = 1 Then
                myprocess = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", vvstr)
            Else
                ' When the status call returns True, the method closes the recordset, connection
                ' and window and returns, keeping the rows already written and adding no total
                ' row.
                If SK_ModGlobal.pmsProcessStatus(myprocess, "") = True Then
                    myrecset.Close()
                    myconn.Close()
                    SK_ModGlobal.pmsCloseProcess(myprocess)
                    Exit Sub
                End If
            End If


            myval = "Gathering Information....."
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 0, myrecset.Fields("pno1").Value)
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 1, myrecset.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 2, myrecset.Fields("qq1").Value)
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 3, Format(myrecset.Fields("qq2").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 4, Format(myrecset.Fields("qq3").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 5, Format(myrecset.Fields("qq4").Value, "########0.00"))
            ' Each total adds back the two-decimal text as a number, so it equals the sum of the
            ' figures shown in the column.
            dblGrdTotal1 = dblGrdTotal1 + Format(myrecset.Fields("qq4").Value, "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 6, Format(myrecset.Fields("qq5").Value, "########0.00"))
            dblGrdTotal2 = dblGrdTotal2 + Format(myrecset.Fields("qq5").Value, "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 7, Format(myrecset.Fields("qq6").Value, "########0.00"))
            dblGrdTotal3 = dblGrdTotal3 + Format(myrecset.Fields("qq6").Value, "########0.00")
            ' Net is amount plus tax minus discount; for example 100 + 5 - 10 gives 95.00.
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 8, Format(myrecset.Fields("qq4").Value + myrecset.Fields("qq6").Value - myrecset.Fields("qq5").Value, "########0.00"))
            dblGrdTotal4 = dblGrdTotal4 + Format(myrecset.Fields("qq4").Value + myrecset.Fields("qq6").Value - myrecset.Fields("qq5").Value, "########0.00")
            lgl = lgl + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myrecset.MoveNext()

        Loop

        If IsNothing(myrecset) = False Then
            ' State 1 means open, so Close is called only on a recordset that is still open.
            If myrecset.State = 1 Then
                myrecset.Close()
            End If
            myrecset = Nothing
        End If



        ' The total row and the log entry happen only if some total is above zero. The progress
        ' window is closed whenever records were read.
        If dblGrdTotal1 > 0 Or dblGrdTotal2 > 0 Or dblGrdTotal3 > 0 Or dblGrdTotal4 > 0 Then
            ' After the loop lgl points at the blank row below the last product. Stepping past it
            ' keeps that row as a spacer: with three products, rows 1-3 are filled, row 4 stays
            ' blank and the totals go in row 5.
            lgl = lgl + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' CellBackColor colors only the current cell, so Row and Col are set before each
            ' yellow cell.
            myform.MSHFlexGrid1.Row = lgl
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 1, "GRAND TOTAL : ")
            myform.MSHFlexGrid1.Row = lgl
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 5, Format(dblGrdTotal1, "########0.00"))
            myform.MSHFlexGrid1.Row = lgl
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 6, Format(dblGrdTotal2, "########0.00"))
            myform.MSHFlexGrid1.Row = lgl
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 7, Format(dblGrdTotal3, "########0.00"))
            myform.MSHFlexGrid1.Row = lgl
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(lgl, 8, Format(dblGrdTotal4, "########0.00"))
            SK_ModGlobal.pmsCloseProcess(myprocess)
            lgl = lgl + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' Logs the form caption and the first 200 characters of the label for the operator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
        ElseIf lgl > 1 Then
            ' Rows were written but no total is above zero, so only the progress window is closed.
            SK_ModGlobal.pmsCloseProcess(myprocess)
        End If
        myconn.Close()
        myrecset = Nothing
        ' Forces a collection once the ADO objects have been released.
        GC.Collect()

    End Sub

End Class
