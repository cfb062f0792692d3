' Runs a headquarters outstandings report: it opens an ADODB connection, settles the report date
' range, and shows a selection form for districts, summary or detail, and a type filter. It then
' hands the chosen values to SK_HeadQtrOutstandings_NOV2009 to fill myform's grid. The class-level
' ReportFromDate, EndDate and retval11 are shared with that call and with the caller. Each
' completed run is also pushed onto the caller's DispRecord stack so it can be replayed.
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System

Partial Public Class ReportEssReport2Net


    Public Function SK_HeadQtrOutstandings_NOV2009_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error is skipped and execution moves to the next statement, so a failed
        ' query or control access does not stop the function.
        On Error Resume Next
        Dim i As Integer
        Dim ErrLog As New clsPmsErrorLog
        Dim myconn As ADODB.Connection
        Dim cddtf1 As String
        Dim cddtf2 As String

        myconn = New ADODB.Connection
        myconn.Open(constring)

        ' The grid and captions are cleared before any dialog appears, so a cancelled run leaves
        ' an empty form rather than stale output.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""
        myform.text = ""
        Dim YearFromDate As Date

        ' ReportFromDate and EndDate are class-level fields, so Sk_CallDateDialog and the report
        ' routine see the values set here.
        ReportFromDate = cddt1
        EndDate = cddt2

        If UseReportDateUniv = False Then
            Dim cpy As ADODB.Recordset
            cpy = New ADODB.Recordset
            Dim sass As String
            sass = "SELECT yearfrom, yearto,prefix From company"
            cpy.Open(sass, myconn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A date equal to CDate("12:00:00 AM") is the default Date value, meaning no range was
            ' supplied. In that case the company's yearfrom and yearto become the range.
            If Not (IsDate(ReportFromDate)) Or ReportFromDate = CDate("12:00:00 AM") Or Not (IsDate(EndDate)) Or EndDate = CDate("12:00:00 AM") Then
                ReportFromDate = CDate(cpy.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(cpy.Fields("yearto").Value)
                ReportFromDate.AddDays(1)

                YearFromDate = CDate(cpy.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            cpy.Close()
            ' A return value of 5 from the date dialog ends the run, closes the connection and
            ' returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                myconn.Close()
                Exit Function
            End If
        Else
            ' When UseReportDateUniv is True, the dialog is only shown if the supplied dates are
            ' unset.
            If Not (IsDate(ReportFromDate)) Or ReportFromDate = CDate("12:00:00 AM") Or Not (IsDate(EndDate)) Or EndDate = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    myconn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slashes keep "/" as a literal separator whatever the culture date separator
        ' is; for example, 5 March 2009 becomes "03/05/2009".
        cddtf1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        cddtf2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        '================================================DISTRICT======================================================================================================
        Dim Hisretstr As String
        Dim Hissqlstr As String
        Dim HisTitlestr As String
        Dim Hiscolwidth As String
        Dim Hisshowstr As String
        '=======================Summary OR Detail ===================================================
        Dim SummaryStr11 As String
        Dim TitleStr11 As String
        Dim width_str11 As String
        Dim show_str11 As String
        Dim cap_str11 As String
        Dim left_str11 As String
        Dim dec_str11 As String

        Dim decide_Str1 As String

        SummaryStr11 = "|SL|SUMMARY,DETAIL "
        TitleStr11 = "3000"
        width_str11 = "0"
        show_str11 = "Select Type"
        cap_str11 = "|SL| All,Only Dr,Only Cr"
        left_str11 = "3000"
        dec_str11 = "1"
        decide_Str1 = "Select Type"
        '==============================================================================================
        Hisretstr = "Select districtname,DISTRICTNO From district Order By districtname"
        Hissqlstr = "HQtr NAME, HQtr No"
        HisTitlestr = "5000,1500"
        Hiscolwidth = "0,1"
        Hisshowstr = "Select Invoice Type HQtr Wise Report"

        ' Builds the selection form, which has three grids: districts from the district table, a
        ' summary/detail choice, and an All/Only Dr/Only Cr choice.
        Call Sk_LoadCusparty(Hisretstr, 0, Hissqlstr, HisTitlestr, Hiscolwidth, 1, myconn, 0, , , SummaryStr11, 1, show_str11, TitleStr11, width_str11, 2, myconn, cap_str11, 1, decide_Str1, left_str11, dec_str11, 2, myconn, , 0, , , , 0, , , 0, 0, 0, 0, 0, 0, 0, False, Hisshowstr)    ' new 1.8

        If SK_FrmCusparty.cbCheckReject.Checked <> True Then
            Dim ProductKount As Integer
            Dim ProductString As String
            Dim ProductNoKount As Integer

            ProductString = ""

            ProductNoKount = 0

            ProductKount = 0
            ' A grid with only one row has no district rows, so there is nothing to report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                myconn.Close()
                Exit Function
            End If
            ' Collects column 3 of every row whose column 1 is 1, joined with commas; with column
            ' 3 values 4, 7 and 9 and rows 4 and 9 ticked, ProductString is "4,9".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If ProductString = "" Then
                        ProductString = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        ProductString = ProductString & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If

                    ProductNoKount = ProductNoKount + 1
                    ProductKount = ProductKount + 1
                End If
            Next
            ' If nothing is ticked, every row is included, giving "4,7,9" in the same example.
            If ProductKount = 0 Then  'for telvilio client all hqtr
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If ProductString = "" Then
                        ProductString = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        ProductString = ProductString & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If

                    ProductNoKount = ProductNoKount + 1
                Next
            End If

            Dim Productsort As Integer

            ' Productsort stays 0 if neither summary nor detail is ticked.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                Productsort = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                Productsort = 2
            End If
            Dim Product_Reason As Integer

            Product_Reason = 0
            ' The three rows map to 0, 1 and 2 for All, Only Dr and Only Cr; with none ticked the
            ' value stays 0.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                Product_Reason = 0
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                Product_Reason = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                Product_Reason = 2
            End If

            ' The form is closed only after all three grids have been read, since their values
            ' come from its controls.
            SK_FrmCusparty.Close()

            ' Records this run's parameters in a new DispRecord row, tagged "|PMS|5", so it can be
            ' re-run later with the same inputs.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "HQtr Outstandings SuMMary" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cddtf1
            DispRecord(DispStack, 4) = cddtf2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = ProductString
            DispRecord(DispStack, 8) = CStr(Productsort)
            DispRecord(DispStack, 9) = CStr(Product_Reason)
            Call SK_HeadQtrOutstandings_NOV2009(myform, constring, cddtf1, cddtf2, ReportFromDate, EndDate, ProductString, Productsort, LoginOperator, RptMenuPath, RptLegend, LetterFormat, Product_Reason)

            ' DispStack is passed ByVal, so the caller gets the incremented count only through
            ' this returned collection.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            myconn.Close()

            Return retval11
        Else
            ' When the selection form is rejected, the function returns Nothing without running
            ' the report.
            myconn.Close()
            Exit Function
        End If

    End Function

End Class
