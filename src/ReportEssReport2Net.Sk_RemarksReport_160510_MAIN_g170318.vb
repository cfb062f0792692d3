' Builds a party-wise remarks report covering sales, transfers, packing, purchases and challans
' within a date range, then passes the finished query to Sk_RemarksReport_160510_g170318 to
' display it. The date range comes from the arguments, the company year or Sk_CallDateDialog.
' Sk_LoadCusparty fills SK_FrmCusparty, whose two grids supply the chosen document types and
' parties. The SQL is assembled by joining one SELECT per ticked document type with UNION. Every
' SELECT returns the same five columns: party, prefixed number, date, gross and remarks.
Imports System.IO.Directory
Imports ADODB
Partial Public Class ReportEssReport2Net

    Public Sub Sk_RemarksReport_160510_MAIN_g170318(ByVal myform As Object, _
                                             ByVal constring As String, _
                                             ByVal UseReportDateUniv As Object, _
                                             ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                             ByVal DispStack As Object, _
                                             ByVal DispRecord As Object, _
                                             ByVal LoginOperator As String, _
                                             Optional ByVal RptMenuPath As String = "", _
                                             Optional ByVal RptLegend As String = "", _
                                             Optional letterformat As Integer = 0)
        ' Any statement that raises an error is skipped and execution goes on with the next one,
        ' so a missing field or a failed open does not stop the routine.
        On Error Resume Next
        Dim x As New ADODB.Connection
        Dim Sql
        Dim rs As New ADODB.Recordset
        Dim cddbgrid1 As Object

        Dim frdate As Object, todate As Object

        x.Open(constring)

        ' Empties the caller's grid before the report is built, so rows from an earlier run never
        ' remain on display.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)

        cddbgrid1 = myform

        ReportFromDate = cddt1
        EndDate = cddt2

        ' When the universal report dates are not in use, the financial year in the company table
        ' is the fallback range.
        If UseReportDateUniv = False Then
            Dim mrs As New ADODB.Recordset
            Dim Sqlmrs

            Sqlmrs = "SELECT yearfrom, yearto,prefix From company"
            mrs.Open(Sqlmrs, x, 3, -1)

            ' A Date that was never set shows as bare midnight ("12:00:00 AM"), so that text is
            ' treated the same as an invalid date and the company year is used instead.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = CDate(mrs.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(mrs.Fields("yearto").Value)
                ReportFromDate.AddDays(+1)
                YearFromDate = CDate(mrs.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            mrs.Close()

            ' ReportFromDate and EndDate are read again after this call, so any value it leaves in
            ' them is the range the report uses.
            Sk_CallDateDialog(constring, 0)

        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If

        ' The escaped slashes keep "/" as the separator whatever the locale, giving month-first
        ' text such as 03/31/2017 that fits the #...# date literals in the queries below.
        frdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        todate = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        ' If the dates are still not valid after the dialog, the routine closes the connection and
        ' ends without building a report.
        If Not IsDate(ReportFromDate) Then x.Close() : Exit Sub
        If Not IsDate(EndDate) Then x.Close() : Exit Sub


        Dim tmp


        ' Six document types are listed here, in the same order as the rows of MSHFlexGrid1 that
        ' are tested later: row 1 is sale and row 6 is challan.
        tmp = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,PACKING,PURCHASE,TRANSFERIN,CHALLAN"
        Dim SPLITCHECKDTA, TFFRMDRAWER, TFTODRAWER, ORDERBY
        SPLITCHECKDTA = "SELECT"
        TFFRMDRAWER = "3000"
        TFTODRAWER = "1"
        ORDERBY = "Select Party.Pname From Party Order By Party.Pname"

        Dim Heading, NAMINGTYPE
        Heading = "PARTY NAME"
        NAMINGTYPE = "3500"
        Dim VISIBLECOL
        VISIBLECOL = "1"

        Sk_LoadCusparty(tmp, 1, SPLITCHECKDTA, TFFRMDRAWER, TFTODRAWER, 1, x, 1, "", "", ORDERBY, 0, Sql, NAMINGTYPE, VISIBLECOL, 1, x, _
                        "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' The routine stops if the selection form was rejected or if either grid holds only its
        ' header row, since there is then nothing to report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            x.Close()
            Exit Sub
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then x.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then x.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then x.Close() : Exit Sub


        Dim bsp
        Dim tsid
        Dim i As Object

        bsp = 0

        ' bsp becomes 5 as soon as one party row is ticked in column 1. It stays 0 when no party
        ' is ticked.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                bsp = 5   ' 5=Selected
                Exit For
            End If
        Next

        ' With bsp at 0, every party is included. Otherwise only ticked rows are. Names are quoted
        ' and any single quotes are doubled, so three parties A, O'Neil and C give
        ' 'A','O''Neil','C' for the IN list.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If bsp = 0 Or SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If tsid = "" Then
                    tsid = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    tsid = tsid & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If
            End If
        Next


        rs.Open("Select * From Parameter", x, 3, -1)

        Dim cddrs6199 As Object

        ' Each report word from Parameter becomes a quoted SQL prefix with a trailing hyphen. For
        ' example, a SaleReportWord of INV yields 'INV-', so sale 123 shows as INV-123. A null
        ' word gives a quoted empty literal, so the number carries no prefix.
        If Not IsDBNull(rs.Fields("PurchaseReportWord").Value) Then
            cddrs6199 = "'" & Replace(rs.Fields("PurchaseReportWord").Value, "'", "''") & "-'"
        Else
            cddrs6199 = "''"
        End If

        Dim cddrs6299 As Object

        If Not IsDBNull(rs.Fields("TinReportWord").Value) Then
            cddrs6299 = "'" & Replace(rs.Fields("TinReportWord").Value, "'", "''") & "-'"
        Else
            cddrs6299 = "''"
        End If

        Dim cddrs6499 As Object

        If Not IsDBNull(rs.Fields("SaleReportWord").Value) Then
            cddrs6499 = "'" & Replace(rs.Fields("SaleReportWord").Value, "'", "''") & "-'"
        Else
            cddrs6499 = "''"
        End If

        Dim cddrs6399 As Object

        If Not IsDBNull(rs.Fields("ToutReportWord").Value) Then
            cddrs6399 = "'" & Replace(rs.Fields("ToutReportWord").Value, "'", "''") & "-'"
        Else
            cddrs6399 = "''"
        End If

        rs.Close()


        Dim cddsql1permitao
        ' This SELECT matches only party code 0. It is the fixed first member of the statement, so
        ' each ticked source can be attached with " UNION " and the columns always stay aligned.
        cddsql1permitao = "SELECT party.pname As Party, " & cddrs6499 & " + sale.invno As Invno, sale.invdate As Invdate, sale.gross As gross, sale.remarks As Remarks FROM sale INNER JOIN party ON sale.pcode = party.pcode Where Party.Pcode = (0)"

        Dim cddsql2permitao
        ' Between is inclusive, so documents dated on frdate or todate are both included. The
        ' purchase, transfer-in and challan queries filter on Sdate and use Sno, while the others
        ' use Invdate and Invno.
        cddsql2permitao = "SELECT party.pname As Party, " & cddrs6499 & " + sale.invno As Invno, sale.invdate As Invdate, sale.gross As gross, sale.remarks As Remarks FROM sale INNER JOIN party ON sale.pcode = party.pcode Where Sale.Invdate Between #" & frdate & "# And #" & todate & "# And Party.Pname In (" & tsid & ")"

        Dim cddsql3permitao
        cddsql3permitao = "SELECT party.pname As Party, " & cddrs6399 & " + Transferout.invno As Invno, Transferout.invdate As Invdate, Transferout.gross As gross, Transferout.remarks As Remarks FROM Transferout INNER JOIN party ON Transferout.pcode = party.pcode Where Transferout.Invdate Between #" & frdate & "# And #" & todate & "# And Party.Pname In (" & tsid & ")"

        Dim cddsql4permitao
        ' Packing and challan use fixed prefixes ('PACK-' and 'CHLN-') rather than words from
        ' Parameter.
        cddsql4permitao = "SELECT party.pname As Party, 'PACK-' + Pack.invno As Invno, Pack.invdate As Invdate, Pack.gross As gross, Pack.remarks As Remarks FROM Pack INNER JOIN party ON Pack.pcode = party.pcode Where Pack.Invdate Between #" & frdate & "# And #" & todate & "# And Party.Pname In (" & tsid & ")"

        Dim cddsql5permitao
        cddsql5permitao = "SELECT party.pname As Party, " & cddrs6199 & " + Purchase.Sno As Invno, Purchase.Sdate As Invdate, Purchase.gross As gross, Purchase.remarks As Remarks FROM Purchase INNER JOIN party ON Purchase.pcode = party.pcode Where Purchase.Sdate Between #" & frdate & "# And #" & todate & "# And Party.Pname In (" & tsid & ")"

        Dim cddsql6permitao
        cddsql6permitao = "SELECT party.pname As Party, " & cddrs6299 & " + Transferin.Sno As Invno, Transferin.Sdate As Invdate, Transferin.gross As gross, Transferin.remarks As Remarks FROM Transferin INNER JOIN party ON Transferin.pcode = party.pcode Where Transferin.Sdate Between #" & frdate & "# And #" & todate & "# And Party.Pname In (" & tsid & ")"

        Dim cddsql7permitao
        cddsql7permitao = "SELECT party.pname As Party, 'CHLN-' + Challan.Sno As Invno, Challan.Sdate As Invdate, Challan.gross As gross, Challan.remarks As Remarks FROM Challan INNER JOIN party ON Challan.pcode = party.pcode Where Challan.Sdate Between #" & frdate & "# And #" & todate & "# And Party.Pname In (" & tsid & ")"

        Dim cddsqlfinal
        cddsqlfinal = cddsql1permitao

        ' A 1 in column 1 of a row means that document type was ticked. Because UNION drops
        ' duplicate rows, two identical lines from one source appear only once.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            cddsqlfinal = "" & cddsqlfinal & " UNION " & cddsql2permitao & ""
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            cddsqlfinal = "" & cddsqlfinal & " UNION " & cddsql3permitao & ""
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            cddsqlfinal = "" & cddsqlfinal & " UNION " & cddsql4permitao & ""
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
            cddsqlfinal = "" & cddsqlfinal & " UNION " & cddsql5permitao & ""
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
            cddsqlfinal = "" & cddsqlfinal & " UNION " & cddsql6permitao & ""
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(6, 1) = 1 Then
            cddsqlfinal = "" & cddsqlfinal & " UNION " & cddsql7permitao & ""
        End If


        ' The selection form is closed only after both of its grids have been fully read. The
        ' connection is closed next, so the called routine receives only constring and the built
        ' SQL.
        SK_FrmCusparty.Close()

        cddbgrid1 = Nothing
        If x.State = 1 Then x.Close()



        ' Hands over the assembled SQL, the dates in both Date and text form, the party list and
        ' the bsp flag for display.
        Call Sk_RemarksReport_160510_g170318(myform, constring, ReportFromDate, EndDate, frdate, todate, cddsqlfinal, tsid, bsp, LoginOperator)


    End Sub

End Class
