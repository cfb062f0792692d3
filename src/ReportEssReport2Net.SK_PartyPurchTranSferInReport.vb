' Builds a supplier-wise bill detail listing in the flex grid of the passed form, from purchase
' records, transfer-in records or both, within a date range. A single ADO query joins the document
' headers, their detail lines, products and parties into one row per line. The loop walks those
' rows in date and serial order and groups consecutive rows into invoices by a Type-Sno key. Each
' invoice gets a header row followed by its line rows, and an invoice with several lines also gets
' a bold total row. A yellow grand total row follows when there is more than one invoice, and a
' progress window opened on the first row lets the user cancel part way.
Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports System.Math
Imports ADODB
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' myform must expose MSHFlexGrid1, Text and Label3, and constring both opens the connection
    ''' and goes to the user log. p_Dt1 and p_Dt2 are pasted into the SQL between # delimiters, so
    ''' they must be text the database reads as dates. cdt1 and cdt2 only feed the progress caption.
    ''' P_RTYPE picks the source as "Purchase", "TransferIn" or "Both".
    ''' </summary>
    Public Sub SK_PartyPurchTranSferInReport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As String, ByVal LoginOperator As String)
        ' Under On Error Resume Next a failing statement is skipped and the next one runs. If the
        ' query fails to open, reading RecordCount also fails, totalrec stays 0 and no data rows
        ' are built, but the method still ends normally.
        On Error Resume Next
        Dim d As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim qrystring As String

        Dim i, srno As Integer
        Dim ProCount, dtotal1, dtotal2, dtotal3, dtotal4, dtotal5, dtotal6, dtotal7, dtotal8 As Double
        Dim gtotal1, gtotal2, gtotal3, gtotal4, gtotal5, gtotal6, gtotal7, gtotal8 As Double
        Dim amt1, disc1, disc2 As Double
        Dim ent_dt_Fr, ent_dt_TO, P_type_string, P_Seq_String, p_str_no1 As String
        Dim rs1, rs2, rs3, rs4, RSGST2008 As New ADODB.Recordset
        Dim p_Sno, p_type, p_SNoPtype As String
        Dim p_Cnt As Long
        Dim st_str As String

        ' Setting Rows to 1 keeps only the caption row and drops any rows left from an earlier
        ' run. Columns 0 to 8 identify the party, document and product, and columns 9 to 16 hold
        ' figures.
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(17)
        myform.MSHFlexGrid1.set_ColWidth(0, 2000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1100)
        myform.MSHFlexGrid1.set_ColWidth(5, 1100)
        myform.MSHFlexGrid1.set_ColWidth(6, 1100)
        myform.MSHFlexGrid1.set_ColWidth(7, 3000)
        myform.MSHFlexGrid1.set_ColWidth(8, 1000)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)
        myform.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)
        myform.MSHFlexGrid1.set_ColWidth(14, 1500)
        myform.MSHFlexGrid1.set_ColWidth(15, 1500)
        myform.MSHFlexGrid1.set_ColWidth(16, 1500)

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "ADDRESS")
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "TIN NO")
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "SNO")
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "INVNO")
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "S DATE")
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "INV DATE")
        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "PRODUCT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "P NO")
        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "QTY")
        myform.MSHFlexGrid1.set_TextMatrix(0, 10, "AMT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 11, "TAX AMT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 12, "NET TOTAL")
        myform.MSHFlexGrid1.set_TextMatrix(0, 13, "CASH DISC")
        myform.MSHFlexGrid1.set_TextMatrix(0, 14, "FRIEIGHT")
        myform.MSHFlexGrid1.set_TextMatrix(0, 15, "ROUNDED OFF")
        myform.MSHFlexGrid1.set_TextMatrix(0, 16, "GROSS")

        ' Alignment 1 is left-centre and 7 is right-centre in the flex grid. Text columns 0 to 8
        ' are left aligned and numeric columns 9 to 16 are right aligned, in both the caption row
        ' and the body.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(13, 7)
        myform.MSHFlexGrid1.set_ColAlignment(14, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(14, 7)
        myform.MSHFlexGrid1.set_ColAlignment(15, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(15, 7)
        myform.MSHFlexGrid1.set_ColAlignment(16, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(16, 7)
        ' Every branch selects the same aliased columns. It joins header to detail on Sno, header
        ' to Party on Pcode and detail to Product on Pno1. The result has one row per document
        ' line, with the header figures Cdisc, Frieght, Roundedoff and Gross repeated on each
        ' line. Between includes both end dates. Sorting by date and then numerically by Sno
        ' brings lines that share a date and Sno together, and the grouping loop below depends on
        ' that.
        If P_RTYPE = "Purchase" Then
            qrystring = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,Purchase.Sno As Sno ,Purchase.Type As Type, Purchase.Invno As Invno , Purchase.Sdate As Sdate,Purchase.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,Purchasedetail.qtybilled As Qty,Purchasedetail.total As Amount , Purchasedetail.discountamount As discount, Purchasedetail.Tax As Tax , Purchase.Cashdiscountamount As Cdisc , Purchase.Frieght As Frieght , Purchase.Roundedoff As Roundedoff , Purchase.Gross As Gross From Purchase,Purchasedetail,Product,Party Where Purchase.Sno = Purchasedetail.Sno And Purchase.Pcode = Party.Pcode And Purchasedetail.Pno1 = Product.Pno1 And Purchase.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Purchase.sdate , val(Purchase.sno)"
        ElseIf P_RTYPE = "TransferIn" Then
            qrystring = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,transferIn.Sno As Sno , transferin.Type As Type,transferIn.Invno As Invno , transferIn.Sdate As Sdate,transferIn.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,transferIndetail.qtybilled As Qty,transferIndetail.total As Amount , transferIndetail.discountamount As discount, transferIndetail.Tax As Tax , transferIn.Cashdiscountamount As Cdisc , transferIn.Frieght As Frieght , transferIn.Roundedoff As Roundedoff , transferIn.Gross As Gross From transferIn,transferIndetail,Product,Party Where transferIn.Sno = transferIndetail.Sno And transferIn.Pcode = Party.Pcode And transferIndetail.Pno1 = Product.Pno1 And transferIn.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By transferIn.sdate , val(transferIn.sno)"
        ElseIf P_RTYPE = "Both" Then
            Dim qry1, qry2 As String
            ' Sno is wrapped in val() so both halves of the Union sort numerically. Union All keeps
            ' rows that are identical in every column.
            qry1 = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,val(Purchase.Sno) As Sno , Purchase.Type As Type,Purchase.Invno As Invno , Purchase.Sdate As Sdate,Purchase.Invdate As Invdate,Product.Pname As Product , Product.Pno1 As Pno,Purchasedetail.qtybilled As Qty,Purchasedetail.total As Amount , Purchasedetail.discountamount As discount, Purchasedetail.Tax As Tax ,Purchase.Cashdiscountamount As Cdisc , Purchase.Frieght As Frieght , Purchase.Roundedoff As Roundedoff , Purchase.Gross As Gross From Purchase,Purchasedetail,Product,Party Where Purchase.Sno = Purchasedetail.Sno And Purchase.Pcode = Party.Pcode And Purchasedetail.Pno1 = Product.Pno1 And Purchase.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            qry2 = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,val(transferIn.Sno) As Sno , transferin.Type As Type,transferIn.Invno As Invno , transferIn.Sdate As Sdate,transferIn.Invdate As Invdate,Product.Pname As Product ,Product.Pno1 As Pno,transferIndetail.qtybilled As Qty,transferIndetail.total As Amount , transferIndetail.discountamount As discount, transferIndetail.Tax As Tax , transferIn.Cashdiscountamount As Cdisc , transferIn.Frieght As Frieght , transferIn.Roundedoff As Roundedoff , transferIn.Gross As Gross From transferIn,transferIndetail,Product,Party Where transferIn.Sno = transferIndetail.Sno And transferIn.Pcode = Party.Pcode And transferIndetail.Pno1 = Product.Pno1 And transferIn.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            ' In a Union the Order By names the output columns, so sdate and sno here are the
            ' aliases, and sno is already numeric. Any P_RTYPE other than the three names leaves
            ' qrystring unset.
            qrystring = qry1 & " Union All " & qry2 & " Order By sdate , sno"
        End If
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' A static cursor makes RecordCount return the real number of rows instead of -1, which
        ' the check below depends on.
        rs1.Open(qrystring, cn, ADODB.CursorTypeEnum.adOpenStatic)

        Dim totalrec, K, p_ind, p_Pos As Integer
        totalrec = rs1.RecordCount

        If totalrec > 0 Then
            ' The per-invoice line accumulators hold quantity (dtotal3), amount (dtotal4), tax
            ' (dtotal5) and net (dtotal8). ProCount counts the lines of the current invoice.
            dtotal3 = 0 : dtotal4 = 0 : dtotal5 = 0 : dtotal8 = 0 : ProCount = 0
            K = 0
            Do While Not rs1.EOF
                ' AbsolutePosition is 1 only on the first record, so the progress window opens
                ' once. Every later record polls it for a cancel request, and p_ind is kept to
                ' close the window at the end.
                p_Pos = rs1.AbsolutePosition
                p_Cnt = p_Pos
                ' The caption is rebuilt on every record but is only shown when the window opens.
                P_Seq_String = "Supplier Wise Bill Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(p_Cnt) = 1 Then
                    p_ind = pmsSetProcess("Please Wait !!! Preparing Report.....", P_Seq_String)
                Else
                    If pmsProcessStatus(p_ind, "") = True Then
                        ' Cancelling closes the recordset, the connection and the progress
                        ' window and returns with the rows built so far. The log is not written.
                        rs1.Close()
                        cn.Close()
                        pmsCloseProcess(p_ind)
                        Exit Sub
                    End If
                End If
                P_type_string = "Gathering Information....."
                ent_dt_Fr = ""
                ent_dt_TO = ""

                ' Every record first appends one grid row and writes into it as row i. Example:
                ' invoice A has two lines and is followed by invoice B with one line. A's header
                ' and first line go to row 1 and its second line to row 2. B's record adds row 3,
                ' which becomes A's total row, and then row 4 is added for B's header and line.
                ' After the loop, B's header figures are written onto row 4.
                i = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = i + 1
                ' p_Sno receives the Type field and p_type receives Sno, so the key reads
                ' Type-Sno. For example, Type X with Sno 10 gives "X-10". Because Type is part of
                ' the key, documents from the two sources with equal Sno stay apart when their
                ' Type differs. p_str_no1 starts empty, so the first record always opens a new
                ' invoice.
                p_Sno = rs1.Fields("Type").Value
                p_type = rs1.Fields("Sno").Value
                p_SNoPtype = p_Sno & "-" & p_type
                If p_SNoPtype <> p_str_no1 Then
                    ' The dtotal values at this point still belong to the invoice that just ended.
                    ' They must be written here, before the new invoice's header figures and reset
                    ' overwrite them further down.
                    If Val(ProCount) > 1 Then
                        myform.MSHFlexGrid1.row = i
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, "INV TOTAL : ")

                        myform.MSHFlexGrid1.row = i
                        myform.MSHFlexGrid1.col = 9
                        myform.MSHFlexGrid1.cellfontbold = True
                        ' The quantity total is written as a raw number, while the money totals
                        ' are formatted to two decimals.
                        myform.MSHFlexGrid1.set_TextMatrix(i, 9, dtotal3)

                        myform.MSHFlexGrid1.row = i
                        myform.MSHFlexGrid1.col = 10
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(dtotal4), "########0.00"))

                        myform.MSHFlexGrid1.row = i
                        myform.MSHFlexGrid1.col = 11
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(Val(dtotal5), "########0.00"))
                        myform.MSHFlexGrid1.row = i
                        myform.MSHFlexGrid1.col = 12
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(Val(dtotal8), "########0.00"))

                        myform.MSHFlexGrid1.row = i
                        myform.MSHFlexGrid1.col = 13
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(Val(dtotal1), "########0.00"))

                        myform.MSHFlexGrid1.row = i
                        myform.MSHFlexGrid1.col = 14
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i, 14, Format(Val(dtotal6), "########0.00"))
                        myform.MSHFlexGrid1.row = i
                        myform.MSHFlexGrid1.col = 15
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(Val(dtotal7), "########0.00"))
                        myform.MSHFlexGrid1.row = i
                        myform.MSHFlexGrid1.col = 16
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i, 16, Format(Val(dtotal2), "########0.00"))
                        ' The total row took row i, so another row is added for the new invoice's
                        ' header and first line.
                        i = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = i + 1
                    ElseIf Val(ProCount) > 0 Then
                        myform.MSHFlexGrid1.row = i - 1
                        myform.MSHFlexGrid1.col = 13
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i - 1, 13, Format(Val(dtotal1), "########0.00"))

                        myform.MSHFlexGrid1.row = i - 1
                        myform.MSHFlexGrid1.col = 14
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i - 1, 14, Format(Val(dtotal6), "########0.00"))
                        myform.MSHFlexGrid1.row = i - 1
                        myform.MSHFlexGrid1.col = 15
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i - 1, 15, Format(Val(dtotal7), "########0.00"))
                        myform.MSHFlexGrid1.row = i - 1
                        myform.MSHFlexGrid1.col = 16
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(i - 1, 16, Format(Val(dtotal2), "########0.00"))
                    End If
                    myform.MSHFlexGrid1.row = i
                    myform.MSHFlexGrid1.col = 0
                    myform.MSHFlexGrid1.cellfontbold = True
                    ' Only the first row of each invoice carries the party, address, TIN, key,
                    ' invoice number and dates. Continuation lines leave these columns blank.
                    myform.MSHFlexGrid1.set_TextMatrix(i, 0, rs1.Fields("Party").Value)
                    If Not IsDBNull(rs1.Fields("Add1").Value) Then
                        ent_dt_Fr = rs1.Fields("Add1").Value
                    End If
                    If Not IsDBNull(rs1.Fields("Add2").Value) Then
                        ent_dt_TO = rs1.Fields("Add2").Value
                    End If

                    ' ent_dt_Fr and ent_dt_TO are cleared on every record, so a null address part
                    ' shows as empty text. For example, Add1 "MAIN ROAD" with a null Add2 gives
                    ' "MAIN ROAD, ".
                    st_str = LTrim(RTrim(ent_dt_Fr)) & ", " & LTrim(RTrim(ent_dt_TO))
                    myform.MSHFlexGrid1.set_TextMatrix(i, 1, st_str)
                    If Not IsDBNull(rs1.Fields.Item("tinno").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, rs1.Fields("tinno").Value)
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(i, 3, p_SNoPtype)
                    myform.MSHFlexGrid1.set_TextMatrix(i, 4, rs1.Fields("Invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(rs1.Fields("Sdate").Value, "dd/MM/yy"))
                    myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(rs1.Fields("Invdate").Value, "dd/MM/yy"))
                    ' These header figures are read once per invoice, from its first row, and
                    ' added to the grand totals once. The join repeats them on every line, so
                    ' adding them per line would count them several times. They are held until the
                    ' invoice closes and are then written out.
                    dtotal1 = IIf(IsDBNull(rs1.Fields("Cdisc").Value), 0, rs1.Fields("Cdisc").Value) : gtotal1 = Val(gtotal1) + Val(dtotal1)
                    dtotal6 = IIf(IsDBNull(rs1.Fields("Frieght").Value), 0, rs1.Fields("Frieght").Value) : gtotal6 = Val(gtotal6) + Val(dtotal6)
                    dtotal7 = IIf(IsDBNull(rs1.Fields("Roundedoff").Value), 0, rs1.Fields("Roundedoff").Value) : gtotal7 = Val(gtotal7) + Val(dtotal7)
                    dtotal2 = IIf(IsDBNull(rs1.Fields("Gross").Value), 0, rs1.Fields("Gross").Value) : gtotal2 = Val(gtotal2) + Val(dtotal2)
                    dtotal3 = 0 : dtotal4 = 0 : dtotal5 = 0 : dtotal8 = 0 : ProCount = 0
                    ' srno counts invoices. The grand total row appears only when it exceeds 1.
                    srno = Val(srno) + 1
                End If

                ' The key is remembered so the next record can tell whether it continues this
                ' invoice.
                p_str_no1 = p_Sno & "-" & p_type
                myform.MSHFlexGrid1.set_TextMatrix(i, 7, rs1.Fields("Product").Value)
                myform.MSHFlexGrid1.set_TextMatrix(i, 8, rs1.Fields("Pno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(i, 9, rs1.Fields("Qty").Value)
                ' Totals are summed from the text just written to the cell, so they add up exactly
                ' what the grid shows. For a money column, a value of 89.996 shows as 90.00 and
                ' adds 90.
                dtotal3 = Val(dtotal3) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, 9))
                gtotal3 = Val(gtotal3) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, 9))
                ' The line amount is the line total less its line discount. For example, 100 minus
                ' 10 is shown as 90.00.
                amt1 = rs1.Fields("Amount").Value : disc1 = rs1.Fields("discount").Value : disc2 = Val(amt1) - Val(disc1)
                myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(disc2), "########0.00"))
                dtotal4 = Val(dtotal4) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, 10))
                gtotal4 = Val(gtotal4) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, 10))
                myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(rs1.Fields("tax").Value, "########0.00"))
                dtotal5 = Val(dtotal5) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, 11))
                gtotal5 = Val(gtotal5) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, 11))
                ' Net is the sum of the amount and tax cells, reformatted in a second step. For
                ' example, 90.00 plus 4.50 gives 94.5, which is then shown as 94.50.
                myform.MSHFlexGrid1.set_TextMatrix(i, 12, Val(myform.MSHFlexGrid1.get_TextMatrix(i, 10)) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, 11)))
                myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(i, 12)), "########0.00"))
                dtotal8 = Val(dtotal8) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, 12))
                gtotal8 = Val(gtotal8) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, 12))
                ProCount = Val(ProCount) + 1
                rs1.MoveNext()
            Loop
            ' The last invoice has no following record to close it, so it is closed here. A new
            ' row is appended for its total, because no record added one. In the single-line case,
            ' i still points at that invoice's only row, so its figures go to row i rather than i
            ' - 1.
            If Val(ProCount) > 1 Then
                i = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = i + 1
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 2, "INV TOTAL : ")

                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 9, dtotal3)

                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 10
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(dtotal4), "########0.00"))

                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 11
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(Val(dtotal5), "########0.00"))
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 12
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(Val(dtotal8), "########0.00"))

                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 13
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(Val(dtotal1), "########0.00"))

                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 14
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 14, Format(Val(dtotal6), "########0.00"))
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 15
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(Val(dtotal7), "########0.00"))
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 16
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 16, Format(Val(dtotal2), "########0.00"))
            ElseIf Val(ProCount) > 0 Then
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 13
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(Val(dtotal1), "########0.00"))

                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 14
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 14, Format(Val(dtotal6), "########0.00"))
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 15
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(Val(dtotal7), "########0.00"))
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 16
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 16, Format(Val(dtotal2), "########0.00"))
            End If
            ' This adds an empty row between the last invoice and the grand total.
            i = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = i + 1
        End If

        If Not IsNothing(rs1) Then
            ' State 1 means the recordset is open, so only an open recordset is closed.
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If
        ' The grand total row gives its label and each figure cell a yellow background. Quantity
        ' is written unformatted, like the invoice totals.
        If Val(srno) > 1 Then
            i = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = i + 1
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, "GRAND TOTAL : ")
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 9, gtotal3)

            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(gtotal4), "########0.00"))
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 11
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(Val(gtotal5), "########0.00"))
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 12
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(Val(gtotal8), "########0.00"))
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 13
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(Val(gtotal1), "########0.00"))

            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 14
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 14, Format(Val(gtotal6), "########0.00"))
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 15
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(Val(gtotal7), "########0.00"))
            myform.MSHFlexGrid1.Row = i
            myform.MSHFlexGrid1.Col = 16
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 16, Format(Val(gtotal2), "########0.00"))
        End If
        ' A trailing empty row is appended and the first row is kept as the fixed caption row.
        i = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = i + 1
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If
        ' The log entry gets the form caption, at most the first 200 characters of Label3, the
        ' connection string and the operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' This closes the progress window that was opened on the first record.
        pmsCloseProcess(p_ind)
        myform = Nothing
        ' The connection is closed and the recordset references are released before a full garbage
        ' collection is requested.
        cn.Close()
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        rs4 = Nothing
        RSGST2008 = Nothing
        System.GC.Collect()
    End Sub



End Class
