' Fills the form's grid with a line-by-line register of purchases, transfer-ins or both for a date
' range, read over an ADODB connection with Access-style SQL (# date literals, val()). The single
' Sub sets up a 17-column layout and picks one of three joined queries by P_RTYPE. It then walks
' the recordset once and appends a grid row for each detail line. Consecutive rows that share a
' Type-Sno key form one document: the first row carries the party and document fields, a
' multi-line document is closed by an INV. TOTAL row, and a single-line document gets its
' document-level charges written onto its own row. Per-document and grand totals are kept in local
' variables, and a yellow GRAND TOTAL row follows when more than one document was listed.
Imports ADODB

Partial Public Class ReportEssReport2Net

    Public Sub SK_PartyPurchTranSferInReport_g220318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As String, ByVal LoginOperator As String)
        ' Any statement that raises an error is skipped and execution continues with the next one,
        ' so a failing field read or grid call does not stop the report.
        On Error Resume Next
        Dim oCon As ADODB.Connection
        Dim fldList As String
        Dim lrsPrint As ADODB.Recordset
        Dim strsql As String, i As Integer
        Dim row As Integer
        Dim curRow As Integer
        Dim lblAdd1 As String
        Dim lblAdd2 As String
        Dim precno As String
        Dim fromdate As String
        Dim lblDate As String
        Dim lblExMark As String
        Dim inv_typ As String, FTYPE As String
        Dim invno As String, Invnotyp As String
        Dim totqty As Double, totam As Double, tottax As Double, totNet As Double, totdisc As Double, totFrieght As Double, totRoud As Double, totGross As Double
        Dim PrevCompName As String
        Dim v_sAdd As String
        Dim v_sAdd2 As String
        Dim fitr As String, fit1 As String
        Dim fitr2 As String
        Dim tmpqty As Double, tmpam As Double, tmptax As Double, tmpNet As Double, tmpdisc As Double, tmpFrieght As Double, tmpRoud As Double, tmpGross As Double
        Dim tqty As Double, tam As Double, ttax As Double, tdisc As Double, tNet As Double, tFrieght As Double, tRoud As Double, tGross As Double
        Dim invLines As Double
        Dim lblAdd3 As String
        Dim kT As Object
        Dim vl As Object
        Dim lstr, str1, tblname As String
        Dim ival As Double
        Dim TOTALINV As Integer

        oCon = New ADODB.Connection
        oCon.Open(constring)

        ' Clears whatever an earlier run left in the grid before the layout is rebuilt below.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        lrsPrint = New ADODB.Recordset
        Dim lrsPrint1 As ADODB.Recordset
        lrsPrint1 = New ADODB.Recordset
        Dim lrsprint2 As ADODB.Recordset
        lrsprint2 = New ADODB.Recordset

        With myform
            ' Row 0 is the only row at this point and becomes the header, which is frozen at the
            ' end through FixedRows.
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(17)
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColWidth(2, 2000)
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColWidth(4, 1200)
            .MSHFlexGrid1.set_ColWidth(5, 1200)
            .MSHFlexGrid1.set_ColWidth(6, 1200)
            .MSHFlexGrid1.set_ColWidth(7, 3000)
            .MSHFlexGrid1.set_ColWidth(8, 1000)
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColWidth(11, 1500)
            .MSHFlexGrid1.set_ColWidth(12, 1500)
            .MSHFlexGrid1.set_ColWidth(13, 1500)
            .MSHFlexGrid1.set_ColWidth(14, 1500)
            .MSHFlexGrid1.set_ColWidth(15, 1500)
            .MSHFlexGrid1.set_ColWidth(16, 1500)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "Party Name")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "Address")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "Tin No.")
            .MSHFlexGrid1.set_TextMatrix(0, 3, "S.No.")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "Inv.No.")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "S.Date")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "Inv.Date")
            .MSHFlexGrid1.set_TextMatrix(0, 7, "Product")
            .MSHFlexGrid1.set_TextMatrix(0, 8, "P.No.")
            .MSHFlexGrid1.set_TextMatrix(0, 9, "Qty")
            .MSHFlexGrid1.set_TextMatrix(0, 10, "Amount")
            .MSHFlexGrid1.set_TextMatrix(0, 11, "Tax Amt.")
            .MSHFlexGrid1.set_TextMatrix(0, 12, "Net TOtal")
            .MSHFlexGrid1.set_TextMatrix(0, 13, "Cash Dis.")
            .MSHFlexGrid1.set_TextMatrix(0, 14, "Frieght")
            .MSHFlexGrid1.set_TextMatrix(0, 15, "Rounded Off")
            .MSHFlexGrid1.set_TextMatrix(0, 16, "Gross")
            ' Alignment 1 is left-centre and 7 is right-centre in the flex grid, so the text
            ' columns 0–8 read left and the numeric columns 9–16 read right.
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_ColAlignment(13, 7)
            .MSHFlexGrid1.set_ColAlignment(14, 7)
            .MSHFlexGrid1.set_ColAlignment(15, 7)
            .MSHFlexGrid1.set_ColAlignment(16, 7)

            ' Each query joins the document header to its detail lines, the product and the party,
            ' so the header fields (Cdisc, Frieght, Roundedoff, Gross) repeat on every detail row
            ' of a document. The date range is inclusive at both ends.
            If P_RTYPE = "Purchase" Then
                strsql = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,Purchase.Sno As Sno ,Purchase.Type As Type, Purchase.Invno As Invno , Purchase.Sdate As Sdate,Purchase.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,Purchasedetail.qtybilled As Qty,Purchasedetail.total As Amount , Purchasedetail.discountamount As discount, Purchasedetail.Tax As Tax , Purchase.Cashdiscountamount As Cdisc , Purchase.Frieght As Frieght , Purchase.Roundedoff As Roundedoff , Purchase.Gross As Gross From Purchase,Purchasedetail,Product,Party Where Purchase.Sno = Purchasedetail.Sno And Purchase.Pcode = Party.Pcode And Purchasedetail.Pno1 = Product.Pno1 And Purchase.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Purchase.sdate , val(Purchase.sno)"
            ElseIf P_RTYPE = "TransferIn" Then
                strsql = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,transferIn.Sno As Sno , transferin.Type As Type,transferIn.Invno As Invno , transferIn.Sdate As Sdate,transferIn.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,transferIndetail.qtybilled As Qty,transferIndetail.total As Amount , transferIndetail.discountamount As discount, transferIndetail.Tax As Tax , transferIn.Cashdiscountamount As Cdisc , transferIn.Frieght As Frieght , transferIn.Roundedoff As Roundedoff , transferIn.Gross As Gross From transferIn,transferIndetail,Product,Party Where transferIn.Sno = transferIndetail.Sno And transferIn.Pcode = Party.Pcode And transferIndetail.Pno1 = Product.Pno1 And transferIn.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By transferIn.sdate , val(transferIn.sno)"
            ElseIf P_RTYPE = "Both" Then
                Dim strspcf As String
                Dim strstcf As String
                ' Here Sno is taken through val(), so the combined result sorts by the numeric Sno
                ' alias rather than as text.
                strspcf = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,val(Purchase.Sno) As Sno , Purchase.Type As Type,Purchase.Invno As Invno , Purchase.Sdate As Sdate,Purchase.Invdate As Invdate,Product.Pname As Product , Product.Pno1 As Pno,Purchasedetail.qtybilled As Qty,Purchasedetail.total As Amount , Purchasedetail.discountamount As discount, Purchasedetail.Tax As Tax ,Purchase.Cashdiscountamount As Cdisc , Purchase.Frieght As Frieght , Purchase.Roundedoff As Roundedoff , Purchase.Gross As Gross From Purchase,Purchasedetail,Product,Party Where Purchase.Sno = Purchasedetail.Sno And Purchase.Pcode = Party.Pcode And Purchasedetail.Pno1 = Product.Pno1 And Purchase.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                strstcf = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,val(transferIn.Sno) As Sno , transferin.Type As Type,transferIn.Invno As Invno , transferIn.Sdate As Sdate,transferIn.Invdate As Invdate,Product.Pname As Product ,Product.Pno1 As Pno,transferIndetail.qtybilled As Qty,transferIndetail.total As Amount , transferIndetail.discountamount As discount, transferIndetail.Tax As Tax , transferIn.Cashdiscountamount As Cdisc , transferIn.Frieght As Frieght , transferIn.Roundedoff As Roundedoff , transferIn.Gross As Gross From transferIn,transferIndetail,Product,Party Where transferIn.Sno = transferIndetail.Sno And transferIn.Pcode = Party.Pcode And transferIndetail.Pno1 = Product.Pno1 And transferIn.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                ' Purchase and transfer-in documents can share an Sno. The Type prefix added to
                ' the key later keeps them apart. Union All keeps rows that are identical in
                ' every selected column.
                strsql = strspcf & " Union All " & strstcf & " Order By sdate , sno"
            End If
            If lrsPrint.State = 1 Then lrsPrint.Close()
            ' A static cursor is used so that RecordCount below holds the real row count.
            lrsPrint.Open(strsql, oCon, ADODB.CursorTypeEnum.adOpenStatic)
            i = lrsPrint.RecordCount
            ' An empty result skips the whole loop and leaves TOTALINV at zero, so only the header
            ' and trailing blank rows remain.
            If i > 0 Then
                tmpqty = 0
                tmpam = 0
                tmptax = 0
                tmpNet = 0
                invLines = 0
                row = 0
                ' The key-change test below only groups consecutive rows, so the Order By clauses
                ' are what keep one document's detail lines together.
                While Not lrsPrint.EOF
                    ' Every record first gets a fresh row appended; that row holds the detail
                    ' line, plus the document fields when it starts a new document.
                    curRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = curRow + 1
                    inv_typ = lrsPrint.Fields("Type").Value
                    invno = lrsPrint.Fields("Sno").Value
                    Invnotyp = inv_typ & "-" & invno

                    ' A new Type-Sno key closes the previous document before this one is started.
                    ' On the first record invLines is 0, so neither closing branch writes
                    ' anything.
                    If Invnotyp <> PrevCompName Then
                        ' Example: a previous document with 2 lines takes the new row for its INV.
                        ' TOTAL, and another row is then appended for the new document.
                        If Val(invLines) > 1 Then
                            .MSHFlexGrid1.set_TextMatrix(curRow, 2, "INV. TOTAL")
                            .MSHFlexGrid1.set_TextMatrix(curRow, 9, tmpqty)
                            .MSHFlexGrid1.set_TextMatrix(curRow, 10, Format(Val(tmpam), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(curRow, 11, Format(Val(tmptax), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(curRow, 12, Format(Val(tmpNet), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(curRow, 13, Format(Val(tmpdisc), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(curRow, 14, Format(Val(tmpFrieght), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(curRow, 15, Format(Val(tmpRoud), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(curRow, 16, Format(Val(tmpGross), "########0.00"))
                            curRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = curRow + 1
                        Else
                            ' With exactly one line, no total row is written. The previous
                            ' document's charges go into columns 13–16 of the row just above,
                            ' which is its only detail row.
                            If Val(invLines) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(curRow - 1, 13, Format(Val(tmpdisc), "########0.00"))
                                .MSHFlexGrid1.set_TextMatrix(curRow - 1, 14, Format(Val(tmpFrieght), "########0.00"))
                                .MSHFlexGrid1.set_TextMatrix(curRow - 1, 15, Format(Val(tmpRoud), "########0.00"))
                                .MSHFlexGrid1.set_TextMatrix(curRow - 1, 16, Format(Val(tmpGross), "########0.00"))
                            End If
                        End If
                        ' The header fields are written only on a document's first row; its later
                        ' lines fill only columns 7–12.
                        .MSHFlexGrid1.set_TextMatrix(curRow, 0, lrsPrint.Fields("Party").Value)
                        If Not IsDBNull(lrsPrint.Fields("Add1").Value) Then
                            ' When Add1 or Add2 is null, the value from an earlier record is left
                            ' in place.
                            lblAdd1 = lrsPrint.Fields("Add1").Value
                        End If
                        If Not IsDBNull(lrsPrint.Fields("Add2").Value) Then
                            lblAdd2 = lrsPrint.Fields("Add2").Value
                        End If

                        v_sAdd = LTrim(RTrim(lblAdd1)) & ", " & LTrim(RTrim(lblAdd2))
                        .MSHFlexGrid1.set_TextMatrix(curRow, 1, v_sAdd)

                        If Not IsDBNull(lrsPrint.Fields("tinno").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(curRow, 2, lrsPrint.Fields("tinno").Value)
                        End If

                        .MSHFlexGrid1.set_TextMatrix(curRow, 3, Invnotyp)

                        .MSHFlexGrid1.set_TextMatrix(curRow, 4, lrsPrint.Fields("Invno").Value)

                        .MSHFlexGrid1.set_TextMatrix(curRow, 5, Format(lrsPrint.Fields("Sdate").Value, "dd/MM/yy"))

                        .MSHFlexGrid1.set_TextMatrix(curRow, 6, Format(lrsPrint.Fields("Invdate").Value, "dd/MM/yy"))
                        ' The document-level charges are read once per document, on its first row.
                        ' The grand totals therefore count, for example, a freight of 100 on a
                        ' three-line invoice once, not 300 times. These values stay in the tmp
                        ' variables until the document closes.
                        tmpdisc = IIf(IsDBNull(lrsPrint.Fields("Cdisc").Value), 0, lrsPrint.Fields("Cdisc").Value)
                        totdisc = Val(totdisc) + Val(tmpdisc)
                        tmpFrieght = IIf(IsDBNull(lrsPrint.Fields("Frieght").Value), 0, lrsPrint.Fields("Frieght").Value)
                        totFrieght = Val(totFrieght) + Val(tmpFrieght)
                        tmpRoud = IIf(IsDBNull(lrsPrint.Fields("Roundedoff").Value), 0, lrsPrint.Fields("Roundedoff").Value)
                        totRoud = Val(totRoud) + Val(tmpRoud)
                        tmpGross = IIf(IsDBNull(lrsPrint.Fields("Gross").Value), 0, lrsPrint.Fields("Gross").Value)
                        totGross = Val(totGross) + Val(tmpGross)
                        ' The line-level sums restart for the new document only after the previous
                        ' one has been closed above with the old values.
                        tmpqty = 0
                        tmpam = 0
                        tmptax = 0
                        tmpNet = 0
                        invLines = 0
                        ' TOTALINV counts documents, not lines. It decides below whether a grand
                        ' total row is shown.
                        TOTALINV = Val(TOTALINV) + 1
                    End If
                    ' The key is remembered only after the close/start logic, so the next record
                    ' is compared against this document.
                    PrevCompName = inv_typ & "-" & invno
                    .MSHFlexGrid1.set_TextMatrix(curRow, 7, lrsPrint.Fields("Product").Value)
                    .MSHFlexGrid1.set_TextMatrix(curRow, 8, lrsPrint.Fields("Pno").Value)
                    .MSHFlexGrid1.set_TextMatrix(curRow, 9, lrsPrint.Fields("Qty").Value)
                    ' Quantities are summed from the grid text through Val, so a non-numeric cell
                    ' counts as 0.
                    tmpqty = Val(tmpqty) + Val(.MSHFlexGrid1.get_TextMatrix(curRow, 9))
                    totqty = Val(totqty) + Val(.MSHFlexGrid1.get_TextMatrix(curRow, 9))
                    ' The Amount column shows the line total less its line discount. For example,
                    ' total 1000 and discount 50 give 950.00.
                    tam = lrsPrint.Fields("Amount").Value
                    tdisc = lrsPrint.Fields("discount").Value
                    tNet = Val(tam) - Val(tdisc)
                    .MSHFlexGrid1.set_TextMatrix(curRow, 10, Format(Val(tNet), "########0.00"))
                    ' Sums are taken from the formatted text, so each line is rounded to 2
                    ' decimals before it is added to the document and grand totals.
                    tmpam = Val(tmpam) + Val(.MSHFlexGrid1.get_TextMatrix(curRow, 10))
                    totam = Val(totam) + Val(.MSHFlexGrid1.get_TextMatrix(curRow, 10))
                    .MSHFlexGrid1.set_TextMatrix(curRow, 11, Format(lrsPrint.Fields("tax").Value, "########0.00"))
                    tmptax = Val(tmptax) + Val(.MSHFlexGrid1.get_TextMatrix(curRow, 11))
                    tottax = Val(tottax) + Val(.MSHFlexGrid1.get_TextMatrix(curRow, 11))
                    ' The Net column is Amount plus Tax, computed from the two cells already
                    ' written. For example, 950.00 + 47.50 gives 997.50, which the next line
                    ' reformats to two decimals.
                    .MSHFlexGrid1.set_TextMatrix(curRow, 12, Val(.MSHFlexGrid1.get_TextMatrix(curRow, 10)) + Val(.MSHFlexGrid1.get_TextMatrix(curRow, 11)))
                    .MSHFlexGrid1.set_TextMatrix(curRow, 12, Format(Val(.MSHFlexGrid1.get_TextMatrix(curRow, 12)), "########0.00"))
                    tmpNet = Val(tmpNet) + Val(.MSHFlexGrid1.get_TextMatrix(curRow, 12))
                    totNet = Val(totNet) + Val(.MSHFlexGrid1.get_TextMatrix(curRow, 12))
                    ' The line count tells the closing logic whether the document needs an INV.
                    ' TOTAL row (more than 1) or only its charges on its single row (exactly 1).
                    invLines = Val(invLines) + 1
                    lrsPrint.MoveNext()
                End While
                ' The last document is never followed by a key change, so it is closed here with
                ' the same two cases as inside the loop.
                If Val(invLines) > 1 Then
                    curRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = curRow + 1
                    .MSHFlexGrid1.set_TextMatrix(curRow, 2, "INV. TOTAL")
                    .MSHFlexGrid1.set_TextMatrix(curRow, 9, tmpqty)
                    .MSHFlexGrid1.set_TextMatrix(curRow, 10, Format(Val(tmpam), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(curRow, 11, Format(Val(tmptax), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(curRow, 12, Format(Val(tmpNet), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(curRow, 13, Format(Val(tmpdisc), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(curRow, 14, Format(Val(tmpFrieght), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(curRow, 15, Format(Val(tmpRoud), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(curRow, 16, Format(Val(tmpGross), "########0.00"))
                Else
                    If Val(invLines) > 0 Then
                        ' After the loop, curRow still points at the last detail row, which
                        ' belongs to this single-line document.
                        .MSHFlexGrid1.set_TextMatrix(curRow, 13, Format(Val(tmpdisc), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(curRow, 14, Format(Val(tmpFrieght), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(curRow, 15, Format(Val(tmpRoud), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(curRow, 16, Format(Val(tmpGross), "########0.00"))
                    End If
                End If
                ' Adds a blank row that separates the data from the grand total.
                curRow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = curRow + 1
            End If
            lrsPrint.Close()
            ' The grand total appears only for more than one document, since a single document's
            ' figures would just repeat its own row.
            If Val(TOTALINV) > 1 Then
                curRow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = curRow + 1
                .MSHFlexGrid1.set_TextMatrix(curRow, 2, "GRAND TOTAL")
                .MSHFlexGrid1.set_TextMatrix(curRow, 9, totqty)
                .MSHFlexGrid1.set_TextMatrix(curRow, 10, Format(Val(totam), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(curRow, 11, Format(Val(tottax), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(curRow, 12, Format(Val(totNet), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(curRow, 13, Format(Val(totdisc), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(curRow, 14, Format(Val(totFrieght), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(curRow, 15, Format(Val(totRoud), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(curRow, 16, Format(Val(totGross), "########0.00"))
                ' CellBackColor applies to the cell selected by Row and Col, so each column of the
                ' grand total row is selected in turn and coloured yellow.
                For kT = 0 To .MSHFlexGrid1.get_Cols - 1
                    .MSHFlexGrid1.Row = curRow
                    .MSHFlexGrid1.Col = kT
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                Next kT
            End If
            ' The connection is closed here, after the recordset, because all data is already in
            ' the grid.
            oCon.Close()
            ' A trailing blank row is appended after the report.
            curRow = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = curRow + 1
            If .MSHFlexGrid1.Rows > 1 Then
                ' FixedRows = 1 keeps the header row in place when the grid scrolls.
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If
            ' The form is shown only after the grid is completely filled.
            .Show()
            ' State 1 means open. The connection was already closed above, so this close happens
            ' only when that earlier call did not succeed.
            If oCon.State = 1 Then oCon.Close()
        End With
    End Sub

End Class
