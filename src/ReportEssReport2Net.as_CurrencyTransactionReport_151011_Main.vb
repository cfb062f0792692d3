' Builds a currency collection report for a date range, a set of invoice types and a set of
' parties, then passes these choices to AS_CurrencyTransaction_151011 to fill the given form. The
' dates come from the caller, or from the company year when the caller's dates are empty, and the
' user can change them in a date dialog. Two selection dialogs then run through Sk_FrmCusparty:
' the first picks invoice types and two flag rows, the second picks parties drawn from five
' document tables. The choices are pushed onto the DispRecord stack and returned in retval11;
' paths that jump to CloseCn return Nothing.
Imports System.Collections.Specialized
Imports ADODB

Partial Public Class ReportEssReport2Net

    Public Function as_CurrencyTransactionReport_151011_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "") As Object

        ' Any runtime error below is skipped and the next statement runs, so no exception reaches
        ' the caller.
        On Error Resume Next
        Dim i As Object
        Dim tmpi As Object
        Dim ERR As New clsPmsErrorLog

        Dim Cn As New ADODB.Connection
        Cn.Open(constring)

        ' Empties the target grid and titles first, so a cancelled run leaves a blank form rather
        ' than an earlier report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0


        myform.Label3.Text = ""
        myform.Text = ""

        ' ReportFromDate and EndDate are class-level state shared with the dialog and report code,
        ' not locals.
        ReportFromDate = cddt1
        EndDate = cddt2

        Dim rssales As ADODB.Recordset
        Dim rsclient As ADODB.Recordset
        Dim myrecord As Object
        Dim addno As String
        Dim rsrate As ADODB.Recordset
        Dim voucherno As String
        Dim narration As String
        Dim accode As String
        Dim amt As Double
        Dim prec As Boolean
        Dim ccode As Boolean
        Dim myvoucherno1 As String
        Dim myvoucherno As String

        '01/03/2011
        Dim prefix As String
        Dim xno As Integer
        '01/03/2011
        Dim tr As Boolean
        Dim sql As String
        Dim ft As Boolean
        Dim newbillno As Boolean
        Dim pp As Boolean
        Dim dt As Date
        Dim voucherdate As Date
        Dim SQLstrout As String
        Dim rswallet As ADODB.Recordset

        '60-02-2010
        Dim xar As Object
        Dim xbr As Object
        Dim xcr As Object
        '60-02-2010

        If UseReportDateUniv = False Then
            ' When the caller does not force its own dates, the company table supplies the year
            ' bounds (yearfrom, yearto) used as defaults.
            Dim rsco As ADODB.Recordset
            rsco = New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rsco.Open(sql, Cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A value that is not a date, or equals CDate("12:00:00 AM"), the zero date an unset
            ' Date holds, counts as missing. A check on either end is enough to switch both ends
            ' to the company year.
            If IsDate(ReportFromDate) = False Or ReportFromDate = CDate("12:00:00 AM") Or IsDate(EndDate) = False Or EndDate = CDate("12:00:00 AM") Then

                ReportFromDate = rsco!yearfrom
                ReportFromDate.AddDays(-1)
                EndDate = rsco!yearto
                ReportFromDate.AddDays(+1)
                dt = rsco!yearfrom
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2

            End If

            rsco.Close()

            ' Here the date dialog is always shown; a return value of 5 ends the report without
            ' output.
            If Sk_CallDateDialog(constring, 0) = 5 Then GoTo CloseCn
        Else

            ' With caller dates in use, the dialog appears only when one of them is missing.
            If IsDate(ReportFromDate) = False Or ReportFromDate = CDate("12:00:00 AM") Or IsDate(EndDate) = False Or EndDate = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then GoTo CloseCn
            End If
        End If

        Dim reportDate1 As String
        Dim reportDate2 As String
        ' The backslash escapes the slash so it stays literal whatever the culture's date
        ' separator is, giving e.g. 03/15/2011 for use between # marks in the queries below.
        reportDate1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        reportDate2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        With myform

            Dim Sk1 As String
            Dim Sk2 As String
            Dim Sk3 As String
            Dim Sk4 As String
            Dim Sk5 As String
            Dim Sk6 As String
            Dim Sk7 As String

            Dim Sk8 As String
            Dim Sk9 As String
            Dim Sk10 As String
            Dim Sk11 As String
            Dim Sk12 As String
            Dim Sk13 As String
            Dim Sk14 As String

            Dim sk17 As String
            Dim Sk18 As String
            Dim sk19 As String
            Dim sk20 As String


            Dim Sk15 As Boolean
            Dim Sk16 As Boolean

            Sk14 = ""
            Sk15 = False
            Sk16 = False

            Sk1 = ""
            Sk2 = ""
            Sk3 = ""
            Sk4 = ""
            Sk5 = ""
            Sk6 = ""
            Sk7 = ""


            Sk9 = ""
            Sk10 = ""
            Sk11 = ""
            Sk12 = ""
            Sk13 = ""


            ' The invoice types listed come from the distinct invtype values already present in
            ' rscollectiondetail.
            Sk4 = "Select distinct invtype,invtype from rscollectiondetail order by invtype"

            Sk11 = Sk4

            Sk9 = "INVOICE TYPE,NO"
            Sk10 = "3600,1000"
            Sk13 = "GROUP BY TYPE, GROUP BY PARTY"
            Sk14 = "3600"

            Sk12 = "Select Invoice Type / Group Wise Report"


            ' Shows the first dialog with the type list and the two group-by rows; its grids are
            ' read back through Sk_FrmCusparty below.
            Call Sk_LoadCusparty(Sk11, 0, Sk9, Sk10, "1,1", 1, Cn, 0, "", "", Sk13, 1, "3600", Sk14, "1", 1, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Sk12, "", "", False)

            With Sk_FrmCusparty

                ' On reject this branch is empty, so control falls through to CloseCn and the
                ' function returns Nothing.
                If .cbCheckReject.Checked = True Then


                Else

                    Sk4 = ""

                    xno = 0

                    ' A grid with only its header row has nothing to choose from, so the report
                    ' stops.
                    If .MSHFlexGrid1.Rows = 1 Then GoTo CloseCn

                    ' A row is selected when column 1 holds 1; its column 3 value is joined with
                    ' colons, e.g. SALE and PACK ticked gives "SALE:PACK" with xno = 2.
                    For i = 1 To .MSHFlexGrid1.Rows - 1
                        If .MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                            If Sk4 = "" Then

                                Sk4 = .MSHFlexGrid1.get_TextMatrix(i, 3)

                            Else
                                Sk4 = Sk4 & ":" & .MSHFlexGrid1.get_TextMatrix(i, 3)

                            End If
                            xno = xno + 1
                        End If
                    Next


                    ' When nothing is ticked, every listed type is used, so an empty selection
                    ' means all types.
                    If xno = 0 Then

                        For tmpi = 1 To .MSHFlexGrid1.Rows - 1

                            If Sk4 = "" Then

                                Sk4 = .MSHFlexGrid1.get_TextMatrix(tmpi, 3)

                            Else
                                Sk4 = Sk4 & ":" & .MSHFlexGrid1.get_TextMatrix(tmpi, 3)

                            End If

                        Next
                    End If

                    ' Rows 1 and 2 of the second grid are the two group-by options; their column 1
                    ' flags become prec and ccode for the report call.
                    If .MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                        prec = True
                    Else
                        prec = 0
                    End If

                    If .MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                        ccode = True
                    Else
                        ccode = False
                    End If

                    ' The dialog is closed only after all its grids have been read.
                    .Close()
                    Sk5 = ""

                    Sk1 = ""

                    Sk2 = ""
                    Sk3 = ""
                    sk17 = ""
                    Sk18 = ""
                    sk19 = ""
                    sk20 = ""

                    ' Each of the five queries lists the parties that have collection rows of one
                    ' invtype (SALE, TIN, PACK, TOUT, PUR) on documents dated within the range.
                    ' Each one joins its own document table on its own number and date columns.
                    Sk1 = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (sale INNER JOIN RsCollectionDetail ON sale.invno = RsCollectionDetail.Invno) LEFT JOIN party ON sale.pcode = party.pcode where sale.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# AND rscollectiondetail.invtype='SALE'"
                    Sk2 = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (transferin INNER JOIN RsCollectionDetail ON transferin.sno = RsCollectionDetail.Invno) LEFT JOIN party ON transferin.pcode = party.pcode where transferin.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# AND rscollectiondetail.invtype='TIN'"
                    Sk3 = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (pack INNER JOIN RsCollectionDetail ON pack.invno = RsCollectionDetail.Invno) LEFT JOIN party ON pack.pcode = party.pcode where pack.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# AND rscollectiondetail.invtype='PACK'"
                    sk17 = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (transferout INNER JOIN RsCollectionDetail ON transferout.invno = RsCollectionDetail.Invno) LEFT JOIN party ON transferout.pcode = party.pcode where transferout.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# AND rscollectiondetail.invtype='TOUT'"
                    sk20 = "SELECT distinct party.pname, party.pcode, party.address1, party.city, party.phone1, party.prefby FROM (purchase INNER JOIN RsCollectionDetail ON purchase.sno = RsCollectionDetail.Invno) LEFT JOIN party ON purchase.pcode = party.pcode where purchase.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# AND rscollectiondetail.invtype='PUR'"

                    ' DISTINCT applies within each branch only, so UNION ALL can list a party once
                    ' for each document type it appears in.
                    Sk5 = Sk1 & " union all " & Sk2 & " union all " & Sk3 & " union all " & sk17 & " union all " & sk20
                    Sk11 = Sk5

                    Sk9 = "PARTY NAME,PCODE,ADDRESS 1,CITY,PHONE,REF BY"
                    Sk10 = "3600,1000,2000,2000,1500,1000"
                    Sk8 = "0,0,0,0,0,0"
                    Sk12 = "Select Party Wise Report"


                    ' The second dialog lists those parties with six columns; its grid is read the
                    ' same way as the first.
                    Call Sk_LoadCusparty(Sk11, 0, Sk9, Sk10, Sk8, 1, Cn, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Sk12, "", "", False)

                    With Sk_FrmCusparty

                        If .cbCheckReject.Checked = True Then

                            GoTo CloseCn

                        Else

                            Sk18 = ""

                            xno = 0

                            If .MSHFlexGrid1.Rows = 1 Then GoTo CloseCn

                            ' Ticked party codes from column 3 are joined with commas this time,
                            ' e.g. "P01,P07", while the types above use colons.
                            For i = 1 To .MSHFlexGrid1.Rows - 1
                                If .MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                                    If Sk18 = "" Then

                                        Sk18 = .MSHFlexGrid1.get_TextMatrix(i, 3)

                                    Else
                                        Sk18 = Sk18 & "," & .MSHFlexGrid1.get_TextMatrix(i, 3)

                                    End If
                                    xno = xno + 1
                                End If
                            Next


                            ' As with types, ticking no party selects every listed party.
                            If xno = 0 Then

                                For tmpi = 1 To .MSHFlexGrid1.Rows - 1

                                    If Sk18 = "" Then

                                        Sk18 = .MSHFlexGrid1.get_TextMatrix(tmpi, 3)

                                    Else
                                        Sk18 = Sk18 & "," & .MSHFlexGrid1.get_TextMatrix(tmpi, 3)

                                    End If

                                Next

                            End If

                            ' An empty code list, e.g. when the grid rows hold blank codes, ends
                            ' the report.
                            If Sk18 = "" Then GoTo CloseCn

                            .Close()


                            ' The connection is closed before the hand-off; the report routine
                            ' gets constring and not Cn.
                            If Cn.State = 1 Then Cn.Close()


                            ' DispStack is advanced before writing, so the new entry goes in the
                            ' next free row of DispRecord.
                            DispStack = DispStack + 1


                            ' Slot 0 holds a pipe-separated caption with a trailing 7, slot 1 the
                            ' form, slot 2 the connection string. Slots 3 and 4 hold the type and
                            ' party lists, slots 5 and 6 the formatted dates, and slots 7 and 8
                            ' the dates as CStr text.
                            DispRecord(DispStack, 0) = "Currency Collection Report" & "|" & "PMS|" & 7

                            DispRecord(DispStack, 1) = myform

                            DispRecord(DispStack, 2) = constring

                            DispRecord(DispStack, 3) = Sk4
                            DispRecord(DispStack, 4) = Sk18

                            DispRecord(DispStack, 5) = reportDate1
                            DispRecord(DispStack, 6) = reportDate2

                            DispRecord(DispStack, 7) = CStr(ReportFromDate)
                            DispRecord(DispStack, 8) = CStr(EndDate)

                            ' Runs the report with the chosen lists, dates and the two group-by
                            ' flags, then shows the filled form.
                            Call AS_CurrencyTransaction_151011(myform, constring, Sk4, Sk18, reportDate1, reportDate2, ReportFromDate, EndDate, prec, ccode, LoginOperator, RptMenuPath, RptLegend)

                            myform.Show()

                            ' retval11 is a shared collection, cleared so it holds only this run's
                            ' stack index under key "1" and the record array under key "2".
                            retval11.Clear()
                            retval11.Add("1", DispStack)
                            retval11.Add("2", DispRecord)

                            Return retval11

                        End If
                    End With
                End If
            End With
        End With

CloseCn:
        ' Early exits reach here with the connection possibly still open; the state check keeps
        ' the normal path, which closed it already, from closing it twice.
        If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then Cn.Close()
    End Function

End Class
