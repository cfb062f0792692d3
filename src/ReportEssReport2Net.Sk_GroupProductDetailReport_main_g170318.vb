' Produces a product-group detail report for a date range after the user picks transaction types
' and product groups on a shared selection form. The single routine settles the dates, either from
' the company year or through the date dialog, and then fills the selection form's two grids. It
' turns the ticked rows into a report type and a quoted SQL list of group names, pushes the
' parameters onto the caller's display array, and hands everything to the report builder.
Imports ADODB

Partial Public Class ReportEssReport2Net

    Sub Sk_GroupProductDetailReport_main_g170318(ByVal myform As Object, _
                                            ByVal constring As String, _
                                            ByVal UseReportDateUniv As Boolean, _
                                            ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                            ByVal DispStack As Integer, _
                                            ByVal DispRecord(,) As Object, _
                                            ByVal LoginOperator As String, _
                                            Optional ByVal RptMenuPath As String = "", _
                                           Optional ByVal RptLegend As String = "", _
                                           Optional ByVal LetterFormat As Integer = 0)

        ' Any runtime error is skipped and execution continues at the next statement, so a failed
        ' query or grid read does not stop the routine.
        On Error Resume Next
        Dim dd As Date
        Dim I, K, J, ReportType As Integer
        Dim ss1, ss, ll0, ll1, ll2, SSgroupname, ss8, ss9, ss2, SSform, SSto, ss4, ss3 As String
        Dim Cn As New ADODB.Connection
        AdoConnectionString = constring
        Cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        ReportFromDate = cddt1
        EndDate = cddt2

        If UseReportDateUniv = False Then
            Dim r As New ADODB.Recordset
            ss = "SELECT yearfrom, yearto,prefix From company"
            r.Open(ss, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date equal to midnight with no day part counts as unset, and the company's
            ' financial year bounds are used in its place.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = r("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = r("yearto").Value
                ReportFromDate.AddDays(1)
                dd = r("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            r.Close()
            ' On this path the date dialog is opened whether or not the company year was used.
            Sk_CallDateDialog(constring, 0)
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If

        ' The escaped slashes keep the separator a literal "/" under any culture, giving for
        ' example 04/01/2023.
        SSform = Format(ReportFromDate, "MM\/dd\/yyyy")
        SSto = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ss = ""
        ss = "|SL|SALE, TRANSFEROUT"
        ll0 = "Select type"
        ll1 = "2000"
        ll2 = "1"
        SSgroupname = "Select Distinct Groupname As Groupname From Product order By Groupname"
        ss8 = "GROUP NAME "
        ss9 = "3000"
        ss2 = "1"
        ' Fills the selection form with two fixed type rows and the distinct product group names,
        ' then shows it for the user's choice.
        Sk_LoadCusparty(ss, 1, ll0, ll1, ll2, 1, Cn, 0, "", "", SSgroupname, 0, ss8, ss9, ss2, 1, Cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A ticked reject box means the user cancelled, so the connection is closed and no report
        ' is built.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Cn.Close()
        Else
            ' Column 1 of each type row is its tick flag. Both or neither ticked gives type 3,
            ' only the first row gives 1, and only the second gives 2.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                ReportType = 3
            ElseIf (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1) Then
                ReportType = 1
            ElseIf (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Then
                ReportType = 2
            End If
            J = 0
            ' A grid with one row holds only its header, so there are no groups to report on.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                Cn.Close()
                Exit Sub
            End If

            ' Ticked group names are joined with embedded quotes doubled. Ticking "A" and "B's"
            ' gives 'A','B''s'.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 1) = 1 Then
                    If ss1 = "" Then
                        ss1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") & "'"
                    Else
                        ss1 = ss1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") & "'"
                    End If
                    K = K + 1
                    J = J + 1
                End If
            Next

            ' When no group is ticked, every listed group is included.
            If J = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If ss1 = "" Then
                        ss1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") & "'"
                    Else
                        ss1 = ss1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") & "'"
                    End If
                    K = K + 1
                Next
            End If
            Cn.Close()

            ' Each entry stores a title, the form, the connection string, the raw and formatted
            ' dates, and the report type in columns 0 to 9.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "GODOWN WISE GROUP DETAIL"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = SSform
            DispRecord(DispStack, 6) = SSto
            DispRecord(DispStack, 7) = CStr(ReportType)
            DispRecord(DispStack, 8) = ss3
            DispRecord(DispStack, 9) = ss4

            ' The formatted dates and the quoted group list feed the builder's query.
            Sk_GroupProductDetailReport_g170318(myform, constring, SSform, SSto, ReportFromDate, EndDate, ReportType, ss1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        End If

    End Sub

End Class
