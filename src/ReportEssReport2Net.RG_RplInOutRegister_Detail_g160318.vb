' Builds a replacement out-and-in register on the caller's form grid for the chosen parties over a
' date range, using an ADODB connection opened from constring. The dates come from the arguments
' or from the company year and a date dialog, and the parties come from a selection dialog whose
' ticked codes form an IN list. For each party, one query lists the out documents with their
' lines. The out numbers collected there feed a second query for the in lines raised against them,
' and per-party totals and balances follow. Running sums across all parties are written as grand
' balances after the last party, and irow always names the next grid row to fill.
Imports ADODB
Imports NorneNor.Module1


Partial Public Class ReportEssReport2Net
    Public Sub RG_RplInOutRegister_Detail_g160318(ByVal myform As Object, _
                                             ByVal constring As String, _
                                             ByVal UseReportDateUniv As Object, _
                                             ByVal cddt1 As Date, _
                                             ByVal cddt2 As Date, _
                                             ByVal DispStack As Integer, _
                                             ByVal DispRecord(,) As Object, _
                                             ByVal LoginOperator As String)
        ' Any runtime error is skipped and execution carries on at the next statement, so a
        ' failing query or field read does not stop the report from being drawn.
        On Error Resume Next
        Dim cnt As New ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim strqry As String
        Dim pcd As String
        Dim cpcode As String

        Dim j1, k1 As Integer
        'opens the connection
        cnt.Open(constring)
        ' The output grid is cleared before any dialog appears; it gets its eight columns and
        ' header only after a party choice has been made.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        ' ReportFromDate and EndDate start as the caller's dates; the branches below may replace
        ' them with the company-year bounds or the dialog's result before they are formatted for
        ' the queries.
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim RplInOutRegU_Date1 As String
        Dim RplInOutRegU_Date2 As String
        Dim strcomp As String
        Dim irow As Integer

        Dim k As Integer
        Dim TotAmt As Double
        Dim TotRQty As Double
        Dim RecBalQty As Double
        Dim RecBalAmt As Double

        Dim rs3 As ADODB.Recordset
        Dim GrandTotBalQty As Double
        Dim TotQty As Double
        Dim GrandTotAmt As Double
        Dim TotAmt1 As Double

        Dim uniquename As Object

        ' When UseReportDateUniv is False the company year is read and the date dialog is always
        ' shown; otherwise the dialog appears only when a bound is missing.
        If UseReportDateUniv = False Then
            Dim rsComp As New ADODB.Recordset
            strcomp = "SELECT yearfrom, yearto,prefix From company"
            Call rsComp.Open(strcomp, cnt, ADODB.CursorTypeEnum.adOpenStatic)

            ' A midnight time value is how an unset Date prints, so it is treated like a non-date;
            ' if either bound is unset, both are taken from the company table's yearfrom and
            ' yearto.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" _
                                Or (IsDate(EndDate) = False Or EndDate = "12:00:00 AM") Then
                ReportFromDate = rsComp.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rsComp.Fields("yearto").Value
                ReportFromDate.AddDays(+1)
                YearFromDate = rsComp.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsComp.Close()

            'Calling Datepicker
            Call Sk_CallDateDialog(constring, 0)
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" _
                                Or (IsDate(EndDate) = False Or EndDate = "12:00:00 AM") Then
                Call Sk_CallDateDialog(constring, 0)
            End If
        End If
        ' The backslashes make each slash a literal so regional settings do not change the
        ' separator; the month-first text sits between # signs in the Jet SQL below, e.g. day 5 of
        ' month 3 of 2016 becomes 03/05/2016.
        RplInOutRegU_Date1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        RplInOutRegU_Date2 = Format(EndDate, "MM\/dd\/yyyy")
        ' cddt1 and cddt2 are passed ByVal, so these assignments change only the local copies, not
        ' the caller's values.
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ' Only parties with accounttype 1 are offered in the picker.
        strqry = "SELECT Pname,pcode,address1,city,state from party where accounttype=1"

        ' Shows the party picker with five captioned columns and their widths; the choice is read
        ' back afterwards from SK_FrmCusparty's grid and check box.
        Call Sk_LoadCusparty(strqry, 0, "PARTY,CODE,ADDRESS,CITY,STATE", _
        "3000,1000,2500,1500,1000", _
        "1,1,1,1,1", 1, cnt, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", _
        0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, _
        "Select The Range", "", "", False)

        ' A checked cbCheckReject ends the report with only the connection closed, so the grid
        ' stays empty.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnt.Close()
        Else
            ' A picker grid with one row holds only its header, so there are no parties to report
            ' on.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cnt.Close()
                Exit Sub
            End If

            Dim pcode As String
            k1 = 0

            pcode = ""
            ' A row whose column 1 equals 1 is ticked and column 3 gives its code; the codes join
            ' into a plain list such as 12,15,40 for the IN clause, and k1 records that at least
            ' one row was ticked.
            For j1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j1, 1) = 1 Then
                    If pcode = "" Then
                        pcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j1, 3)
                    Else
                        pcode = pcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j1, 3)
                    End If
                    k1 = 1
                End If
            Next

            ' With nothing ticked, every listed party is used, so an empty choice means all
            ' parties.
            If k1 = 0 Then
                For j1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If pcode = "" Then
                        pcode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j1, 3)
                    Else
                        pcode = pcode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j1, 3)
                    End If
                Next
            End If
            rs = New ADODB.Recordset

            ' Row 0 is the header and row 1 stays blank; filling starts at row 2, and Rows is
            ' raised by the same step as irow each time so the row being written always exists.
            myform.MSHFlexGrid1.Rows = 3
            myform.MSHFlexGrid1.set_Cols(8)
            myform.MSHFlexGrid1.FixedCols = 0

            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColWidth(0, 1200)

            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColWidth(1, 1400)

            myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Party/Product Name")
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColWidth(2, 4000)

            myform.MSHFlexGrid1.set_TextMatrix(0, 3, "Batch No")
            myform.MSHFlexGrid1.set_ColAlignment(3, 1)
            myform.MSHFlexGrid1.set_ColWidth(3, 1600)

            myform.MSHFlexGrid1.set_TextMatrix(0, 4, "Rim Qty")
            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColWidth(4, 1000)

            myform.MSHFlexGrid1.set_TextMatrix(0, 5, "Fix Qty")
            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColWidth(5, 1000)

            myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
            myform.MSHFlexGrid1.set_ColAlignment(6, 7)
            myform.MSHFlexGrid1.set_ColWidth(6, 1500)

            myform.MSHFlexGrid1.set_TextMatrix(0, 7, "Remarks")
            myform.MSHFlexGrid1.set_ColAlignment(7, 1)
            myform.MSHFlexGrid1.set_ColWidth(7, 2000)
            myform.Text = "Rpl In Out Register (Detail)"
            myform.Label3.Text = "Rpl In Out Register Detail From " & _
                                        CDate(ReportFromDate) & " To " & CDate(EndDate)
            myform.Show()

            irow = 2
            ' Only parties with at least one replaceout document in the range are listed, sorted
            ' by name so that equal names arrive next to each other.
            strqry = "select distinct party.pname,party.pcode from replaceout left join party on replaceout.pcode=party.pcode where replaceout.invdate between #" & RplInOutRegU_Date1 & "# and #" & RplInOutRegU_Date2 & "# and party.pcode in " & _
                     "(" & pcode & ") order by party.pname"
            rs3 = New ADODB.Recordset

            rs3.Open(strqry, cnt, ADODB.CursorTypeEnum.adOpenStatic)


            ' Each pass handles one party and writes an Out block, an In block and two balance
            ' lines, leaving a blank row between blocks.
            Do While rs3.EOF = False
                pcd = rs3.Fields("pname").Value
                ' uniquename starts as Nothing, which compares as an empty string, so the first
                ' name gets a yellow bold italic header; a following pcode with the same pname
                ' shares that header and only adds its own Out and In blocks.
                If pcd <> uniquename Then
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.Row = irow
                    myform.MSHFlexGrid1.CellFontItalic = True
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 2, rs3.Fields("pname").Value)
                    irow = irow + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                End If
                uniquename = rs3.Fields("pname").Value

                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.Row = irow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(irow, 2, "Out Report")
                irow = irow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                ' The per-party sums are reset here; GrandTotBalQty, GrandTotAmt, TotQty and
                ' TotAmt1 are not, so they accumulate over every party.
                cpcode = ""
                TotRQty = 0
                TotAmt = 0
                RecBalQty = 0
                RecBalAmt = 0

                k = 0
                ' Out documents are left-joined to their lines and products for this party's
                ' pcode, and val() sorts invno numerically, so 9 comes before 10.
                strqry = "SELECT replaceout.invno, replaceout.invdate, product.pname, " & _
                    "replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, " & _
                    "replaceoutdetail.FixRate,replaceout.remarks " & _
                     "FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) " & _
                     "LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 " & _
                     "where replaceout.pcode=" & rs3.Fields("pcode").Value & " and replaceout.invdate between #" & _
                     RplInOutRegU_Date1 & "# and #" & RplInOutRegU_Date2 & "# " & _
                     " order by val(replaceout.invno)"
                ' rs is reused for every query, so it has to be closed before each reopen.
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs.Open(strqry, cnt, ADODB.CursorTypeEnum.adOpenStatic)

                Do While rs.EOF = False
                    ' Each out number is quoted and added once per line, so a document with two
                    ' lines appears twice, e.g. '101','101','102'; repeats do not change the
                    ' result of the IN test later.
                    If cpcode = "" Then
                        cpcode = "'" & rs.Fields("invno").Value & "'"

                    Else
                        cpcode = cpcode & ",'" & rs.Fields("invno").Value & "'"
                    End If

                    myform.MSHFlexGrid1.set_TextMatrix(irow, 0, rs.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 1, rs.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 2, rs.Fields("pname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 3, rs.Fields("batchno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 4, rs.Fields("quantity").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 5, rs.Fields("FixQty").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 6, Format(rs.Fields("FixRate").Value, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 7, rs.Fields("remarks").Value)
                    ' TotRQty and TotAmt add FixQty and FixRate exactly as stored on each line,
                    ' and the grand sums take the same values.
                    TotRQty = TotRQty + rs.Fields("FixQty").Value
                    TotAmt = TotAmt + rs.Fields("FixRate").Value
                    k = k + 1
                    GrandTotBalQty = GrandTotBalQty + rs.Fields("FixQty").Value
                    GrandTotAmt = GrandTotAmt + rs.Fields("FixRate").Value
                    irow = irow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rs.MoveNext()

                Loop

                myform.MSHFlexGrid1.Row = irow
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True


                ' k counts out lines, not distinct documents.
                myform.MSHFlexGrid1.set_TextMatrix(irow, 2, "Total : " & _
                         k)

                'current row
                myform.MSHFlexGrid1.Row = irow
                'starting column for grid
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                'displaying text at appropriate item

                myform.MSHFlexGrid1.set_TextMatrix(irow, 5, TotRQty)


                'current row
                myform.MSHFlexGrid1.Row = irow
                'starting column for grid
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellFontBold = True
                'displaying text at appropriate item

                myform.MSHFlexGrid1.set_TextMatrix(irow, 6, Format(TotAmt, "########0.00"))

                irow = irow + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.Row = irow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(irow, 2, "In Report")

                irow = irow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                If rs.State = 1 Then
                    rs.Close()
                End If

                ' In lines are matched to this party's out documents only through Rploutno against
                ' the quoted list, not by party or date, so an in document dated outside the range
                ' still counts when it refers to an out number inside it.
                strqry = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, " & _
                "replaceindetail.batchno, replaceindetail.quantity, " & _
                " replaceindetail.amount,replacein.remarks" & _
                " FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) " & _
                "LEFT JOIN product ON replaceindetail.pno1 = product.pno1 " & _
                "where replacein.Rploutno IN " & _
                     "(" & cpcode & ") order by val(replacein.Rploutno)"

                rs.Open(strqry, cnt, ADODB.CursorTypeEnum.adOpenStatic)
                ' k is reset so that the In block's total row counts only in lines.
                k = 0
                Do While rs.EOF = False

                    myform.MSHFlexGrid1.set_TextMatrix(irow, 0, rs.Fields("Rploutno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 1, rs.Fields("creditdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 2, rs.Fields("pname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 3, rs.Fields("batchno").Value)
                    ' In lines have no separate fix quantity, so quantity is written under Fix Qty
                    ' and amount under Fix Amt, and column 4 is left blank.
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 5, rs.Fields("quantity").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 6, Format(rs.Fields("amount").Value, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(irow, 7, rs.Fields("remarks").Value)
                    ' RecBalQty and RecBalAmt cover this party only; TotQty and TotAmt1 keep
                    ' running over all parties for the grand balances.
                    RecBalQty = RecBalQty + rs.Fields("quantity").Value
                    RecBalAmt = RecBalAmt + rs.Fields("amount").Value
                    TotQty = TotQty + rs.Fields("quantity").Value
                    TotAmt1 = TotAmt1 + rs.Fields("amount").Value
                    k = k + 1
                    irow = irow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rs.MoveNext()

                Loop
                'current row
                myform.MSHFlexGrid1.Row = irow
                'starting column for grid
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                'displaying text at appropriate item

                myform.MSHFlexGrid1.set_TextMatrix(irow, 2, "Total : " & _
                         k)
                'current row
                myform.MSHFlexGrid1.Row = irow
                'starting column for grid
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                'displaying text at appropriate item

                myform.MSHFlexGrid1.set_TextMatrix(irow, 5, RecBalQty)


                'current row
                myform.MSHFlexGrid1.Row = irow
                'starting column for grid
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellFontBold = True
                ' displaying text at appropriate item

                myform.MSHFlexGrid1.set_TextMatrix(irow, 6, Format(RecBalAmt, "########0.00"))

                irow = irow + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2


                'current row
                myform.MSHFlexGrid1.Row = irow
                'starting column for grid
                myform.MSHFlexGrid1.Col = 2

                myform.MSHFlexGrid1.CellFontBold = True
                'displaying text at appropriate item

                myform.MSHFlexGrid1.set_TextMatrix(irow, 2, "Balance Qty. : " & _
                         TotRQty - RecBalQty)

                irow = irow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                'current row
                myform.MSHFlexGrid1.Row = irow
                'starting column for grid
                myform.MSHFlexGrid1.Col = 2

                myform.MSHFlexGrid1.CellFontBold = True
                'displaying text at appropriate item

                myform.MSHFlexGrid1.set_TextMatrix(irow, 2, "Balance Amt. : " & _
                Format(TotAmt - RecBalAmt, "########0.00"))

                irow = irow + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                rs3.MoveNext()

            Loop

            ' After the last party, two rows are skipped and the grand balances use the totals
            ' gathered across both inner loops.
            irow = irow + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            'current row
            myform.MSHFlexGrid1.Row = irow
            'starting column for grid
            myform.MSHFlexGrid1.Col = 2

            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            'displaying text at appropriate item

            myform.MSHFlexGrid1.set_TextMatrix(irow, 2, "Total Balance Qty. : " & _
                      GrandTotBalQty - TotQty)

            irow = irow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            'current row
            myform.MSHFlexGrid1.Row = irow
            'starting column for grid
            myform.MSHFlexGrid1.Col = 2

            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            'displaying text at appropriate item

            myform.MSHFlexGrid1.set_TextMatrix(irow, 2, "Total Balance Amt. : " & _
            Format(GrandTotAmt - TotAmt1, "########0.00"))

            ' The connection is closed here once the report has been built.
            If cnt.State = 1 Then
                cnt.Close()
            End If


        End If
    End Sub
End Class
