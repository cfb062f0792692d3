' Builds a remarks report that lists party, prefixed document number, date, gross and remarks for
' chosen parties and document types within a date range. The function clears the output form and
' settles the date range from its arguments, the company year or a date dialog. It then shows the
' party and type picker and turns the picks into a quoted party list and a UNION query. That query
' covers sale, transfer-out, pack, purchase, transfer-in and challan. A new entry is pushed onto
' the DispRecord stack, Sk_RemarksReport_160510 renders the query, and retval11 carries the stack
' depth and records back to the caller.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net

    Function Sk_RemarksReport_160510_MAIN(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any runtime error from here on moves execution to the next statement, so later steps run
        ' even if an earlier open or query failed.
        On Error Resume Next
        Dim mi As Object
        Dim ercntr As New clsPmsErrorLog
        Dim myconn As New ADODB.Connection
        myconn.Open(constring)
        ' The grid, its columns, the label and the form caption are emptied before any report work
        ' starts.
        myForm.mshflexgrid1.rows = 0
        myForm.mshflexgrid1.set_cols(0)
        myForm.label3.text = ""
        myForm.text = ""
        'Declare Variables for date range in report's wierd way
        Dim playdt1 As Date
        Dim mycn As Object
        Dim grpstr As String
        Dim mystr As String
        Dim mystr1 As String
        Dim mystr2 As String
        Dim mystr3 As String
        Dim mystr4 As String
        Dim pcodef1 As String
        Dim pcodef2 As String
        Dim pcodef3 As String
        Dim dbstr200 As String
        Dim rsIndia As New ADODB.Recordset
        Dim cbcat1, cbcat2, cbcat3, cbleng, rptstr As String
        Dim currino, dtxt As String
        Dim mins, mins1, mins2, resp As String
        Dim dbstr202, cctrlrp1, cctrlrp2, cctrlrp3, tinstr As String
        Dim dbstr203, dd1, clmw, dbstr204 As String
        Dim byitmgrp, bypartygrp, bycuscode, bycustyp As String

        mycn = myForm
        ReportFromDate = cddt1
        EndDate = cddt2



        'Check Date Range

        If UseReportDateUniv = False Then
            Dim rsIndia3 As New ADODB.Recordset
            dtxt = "SELECT yearfrom, yearto,prefix From company"
            rsIndia3.Open(dtxt, myconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A Date that was never set reads as midnight, so a bare "12:00:00 AM" counts as no
            ' date, and the company's yearfrom and yearto are used instead.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rsIndia3.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rsIndia3.Fields("yearto").Value
                ReportFromDate.AddDays(+1)
                playdt1 = rsIndia3.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsIndia3.Close()
            ' A dialog return value of 5 ends the report, closing the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then myconn.Close() : Exit Function
        Else
            'CHECK THE DATE RANGE
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then myconn.Close() : Exit Function
            End If

        End If

        'Date Range Report's Wierd way
        mins = Format(ReportFromDate, "MM\/dd\/yyyy")
        mins1 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        If IsDate(ReportFromDate) = False Then Exit Function
        If IsDate(EndDate) = False Then Exit Function
        ' The picker gets the invoice-type list, a party query and a column width of 3500 for the
        ' PARTY NAME column.
        byitmgrp = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,PACKING,PURCHASE,TRANSFERIN,CHALLAN"
        bypartygrp = "SELECT"
        bycustyp = "3000"
        bycuscode = "1"
        dbstr204 = "Select Party.PNAME AS [PARTY NAME] From Party Order By Party.Pname"
        dd1 = "PARTY NAME"
        clmw = "3500"
        dbstr203 = "1"
        cctrlrp3 = "Select Invoice Type / Party Wise Report"
        Sk_LoadCusparty(byitmgrp, 1, bypartygrp, bycustyp, bycuscode, 1, myconn, 1, "", "", dbstr204, 0, cbleng, clmw, dbstr203, 1, myconn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cctrlrp3, "", "", False)
        ' The report stops if the reject box is ticked or if the picker grids hold no data rows. A
        ' row count of 1 means only the header row is present.
        If SK_FrmCusparty.cbCheckReject.Checked = True OrElse SK_FrmCusparty.MSHFlexGrid1.Rows = -1 OrElse SK_FrmCusparty.MSHFlexGrid1.Rows = 1 OrElse SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            SK_FrmCusparty.Close()
            If myconn.State = ADODB.ObjectStateEnum.adStateOpen Then myconn.Close()
            Exit Function
        End If
        ' currino 0 means no party was ticked, so every listed party is used; 5 means only ticked
        ' parties are used.
        currino = 0
        For mi = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mi, 1) = 1 Then
                currino = 5
                Exit For
            End If
        Next mi
        For mi = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If currino = 0 Or SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mi, 1) = 1 Then
                If rptstr = "" Then
                    ' Each name is quoted and its apostrophes are doubled for SQL. For example,
                    ' ticked rows A and O'Neil give rptstr = 'A','O''Neil'.
                    rptstr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mi, 2), "'", "''") & "'"
                Else
                    rptstr = rptstr & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(mi, 2), "'", "''") & "'"

                End If
            End If
        Next mi
        If rsIndia.State = 1 Then rsIndia.Close()
        ' Only the current (first) row of Parameter is read for the four prefix words.
        rsIndia.Open("Select * From Parameter", myconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If IsDBNull(rsIndia.Fields("PurchaseReportWord").Value) = False Then
            ' A word such as INV becomes the SQL literal 'INV-', which is joined to the invoice
            ' number with +. A null word gives '', so numbers appear without a prefix.
            cbcat2 = "'" & Replace(CStr(rsIndia.Fields("PurchaseReportWord").Value), "'", "''") & "-" & "'"
        Else
            cbcat2 = "''"
        End If
        If IsDBNull(rsIndia.Fields("TinReportWord").Value) = False Then
            cbcat1 = "'" & Replace(CStr(rsIndia.Fields("TinReportWord").Value), "'", "''") & "-" & "'"
        Else
            cbcat1 = "''"
        End If

        If IsDBNull(rsIndia.Fields("SaleReportWord").Value) = False Then
            cbcat3 = "'" & Replace(CStr(rsIndia.Fields("SaleReportWord").Value), "'", "''") & "-" & "'"
        Else
            cbcat3 = "''"
        End If
        If IsDBNull(rsIndia.Fields("ToutReportWord").Value) = False Then
            cctrlrp2 = "'" & Replace(CStr(rsIndia.Fields("ToutReportWord").Value), "'", "''") & "-" & "'"
        Else
            cctrlrp2 = "''"
        End If
        rsIndia.Close()
        ' The seed SELECT has no date or party filter beyond Party.Pcode = (0). Because it is
        ' always present, each chosen type can simply be appended after " UNION ".
        dbstr202 = "SELECT party.pname As Party, " & cbcat3 & " + sale.invno As Invno, sale.invdate As Invdate, sale.gross As gross, sale.remarks As Remarks FROM sale INNER JOIN party ON sale.pcode = party.pcode Where Party.Pcode = (0)"
        dbstr200 = "SELECT party.pname As Party, " & cbcat3 & " + sale.invno As Invno, sale.invdate As Invdate, sale.gross As gross, sale.remarks As Remarks FROM sale INNER JOIN party ON sale.pcode = party.pcode Where Sale.Invdate Between #" & mins & "# And #" & mins1 & "# And Party.Pname In (" & rptstr & ")"


        ' Pack and challan use fixed prefixes below. Purchase, transfer-in and challan take their
        ' number and date from Sno and Sdate instead of Invno and Invdate.
        mystr1 = "SELECT party.pname As Party, " & cctrlrp2 & " + Transferout.invno As Invno, Transferout.invdate As Invdate, Transferout.gross As gross, Transferout.remarks As Remarks FROM Transferout INNER JOIN party ON Transferout.pcode = party.pcode Where Transferout.Invdate Between #" & mins & "# And #" & mins1 & "# And Party.Pname In (" & rptstr & ")"

        mystr2 = "SELECT party.pname As Party, 'PACK-' + Pack.invno As Invno, Pack.invdate As Invdate, Pack.gross As gross, Pack.remarks As Remarks FROM Pack INNER JOIN party ON Pack.pcode = party.pcode Where Pack.Invdate Between #" & mins & "# And #" & mins1 & "# And Party.Pname In (" & rptstr & ")"

        mystr3 = "SELECT party.pname As Party, " & cbcat2 & " + Purchase.Sno As Invno, Purchase.Sdate As Invdate, Purchase.gross As gross, Purchase.remarks As Remarks FROM Purchase INNER JOIN party ON Purchase.pcode = party.pcode Where Purchase.Sdate Between #" & mins & "# And #" & mins1 & "# And Party.Pname In (" & rptstr & ")"


        mystr4 = "SELECT party.pname As Party, " & cbcat1 & " + Transferin.Sno As Invno, Transferin.Sdate As Invdate, Transferin.gross As gross, Transferin.remarks As Remarks FROM Transferin INNER JOIN party ON Transferin.pcode = party.pcode Where Transferin.Sdate Between #" & mins & "# And #" & mins1 & "# And Party.Pname In (" & rptstr & ")"

        mystr = "SELECT party.pname As Party, 'CHLN-' + Challan.Sno As Invno, Challan.Sdate As Invdate, Challan.gross As gross, Challan.remarks As Remarks FROM Challan INNER JOIN party ON Challan.pcode = party.pcode Where Challan.Sdate Between #" & mins & "# And #" & mins1 & "# And Party.Pname In (" & rptstr & ")"

        ' Picker rows 1 to 6 map, in order, to sale, transfer-out, pack, purchase, transfer-in and
        ' challan. This follows the type order in byitmgrp. UNION also drops rows that are
        ' identical across branches.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            dbstr202 = dbstr202 & " UNION " & dbstr200 & ""
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            dbstr202 = dbstr202 & " UNION " & mystr1 & ""
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            dbstr202 = dbstr202 & " UNION " & mystr2 & ""
        End If


        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
            dbstr202 = dbstr202 & " UNION " & mystr3 & ""
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
            dbstr202 = dbstr202 & " UNION " & mystr4 & ""
        End If
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(6, 1) = 1 Then
            dbstr202 = dbstr202 & " UNION " & mystr & ""
        End If

        ' The picker must stay open until its grids have been read above.
        SK_FrmCusparty.Close()
        mycn = Nothing


        If myconn.State = 1 Then myconn.Close()

        ' DispStack is passed ByVal, so the raised depth reaches the caller only through retval11.
        ' Slot 0 holds the menu tag, and the other slots keep the inputs and the built query.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "OTHER REPORT->REMARKS REPORT" & "|PMS|" & 3
        DispRecord(DispStack, 1) = myForm
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)
        DispRecord(DispStack, 5) = mins
        DispRecord(DispStack, 6) = mins1
        DispRecord(DispStack, 7) = dbstr202
        DispRecord(DispStack, 8) = rptstr
        DispRecord(DispStack, 9) = currino
        ' The report itself is drawn from the finished query, the party list and the currino flag.
        Call Sk_RemarksReport_160510(myForm, constring, ReportFromDate, EndDate, mins, mins1, dbstr202, rptstr, currino, LoginOperator)


        ' retval11 is cleared so that only the keys "1" (stack depth) and "2" (record array) are
        ' returned.
        retval11.Clear()

        retval11.Add("1", DispStack)

        retval11.Add("2", DispRecord)

        Return retval11

    End Function
End Class
