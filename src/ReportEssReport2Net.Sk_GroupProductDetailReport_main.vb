' Gathers the options for the group-wise product detail report and then runs it. Dates come from
' the caller, from the company year or from a date dialog. A selection form then supplies the
' invoice type and the product groups. These become an invoice-type code and a quoted SQL list
' that are passed to Sk_GroupProductDetailReport. The parameters are also pushed onto a display
' stack so the report can be recalled.
Imports Microsoft.VisualBasic.Compatibility
Imports System.Collections.Specialized


Partial Public Class ReportEssReport2Net

#Region "SK_GROUP PRODUCT DETAIL REPORT  "

    ''' <summary>
    ''' Returns Nothing when any dialog is cancelled. Otherwise it returns retval11 holding the new
    ''' stack depth and the record array, because DispStack is passed by value.
    ''' </summary>
    Public Function Sk_GroupProductDetailReport_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' Runtime errors are skipped silently, so a failed statement does not stop the statements
        ' after it.
        On Error Resume Next
        Dim i As Object
        Dim err1 As New clsPmsErrorLog
        Dim xcon As New ADODB.Connection
        xcon.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = "" : myform.text = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim sSql01, rptQuerystring1 As String
        Dim reportHeading, RptQueryHeading1, RptQueryHeading2, TagValue As String
        Dim PmsBegDate As Date
        If Not UseReportDateUniv Then
            Dim xRs1 As New ADODB.Recordset
            sSql01 = "SELECT yearfrom, yearto,prefix From company"
            xRs1.Open(sSql01, xcon, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unset Date compares equal to "12:00:00 AM", so a missing date is treated like an
            ' invalid one and the company's yearfrom/yearto are used instead.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = CDate(xRs1.Fields("yearfrom").Value) : ReportFromDate.AddDays(-1)
                EndDate = CDate(xRs1.Fields("yearto").Value) : ReportFromDate.AddDays(1)

                'FOR THE BEGINING DATE FOR SELECT QUERY
                PmsBegDate = CDate(xRs1.Fields("yearfrom").Value) : ReportFromDate.AddDays(-1)

            Else
                'for proper date Setting
                ReportFromDate = cddt1 : EndDate = cddt2
            End If
            xRs1.Close()
            ' A return value of 5 from the date dialog means the user cancelled.
            If SK_CallDateDialog(constring, 0) = 5 Then
                xcon.Close()
                Exit Function  'when cancel is press for report data selection 
            End If
        Else
            ' With the universal report dates, the dialog appears only when a date is missing.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then
                    xcon.Close()
                    Exit Function  'when cancel is press for report data selection 
                End If
            End If
        End If
        ' The escaped slash keeps the separator a literal "/" whatever the regional settings, for
        ' example 05/11/2007.
        Dim Datefrom As String = Format(ReportFromDate, "MM\/dd\/yyyy") ' to modify the date format taken from 11-may-2007
        Dim Dateto As String = Format(EndDate, "MM\/dd\/yyyy")
        'COMMON
        Dim rptQuerystringcommom, crtext As String
        '---------------
        cddt1 = ReportFromDate : cddt2 = EndDate : Dim jcount As Integer
        rptQuerystringcommom = ""
        ' Rows 1 and 2 of the first selection grid are the two invoice types in this list, in this
        ' order.
        rptQuerystringcommom = "|SL|SALE, TRANSFEROUT"
        crtext = "Select type" : TagValue = "2000" : RptQueryHeading1 = "1" : RptQueryHeading2 = "Select Distinct Groupname As Groupname From Product order By Groupname"
        sSql01 = "GROUP NAME " : reportHeading = "3000" : rptQuerystring1 = "1"
        Dim Title As String = "Select Invoice Type / Group Wise Report"
        SK_LoadCusparty(rptQuerystringcommom, 1, crtext, TagValue, RptQueryHeading1, 1, xcon, 0, "", "", RptQueryHeading2, 0, sSql01, reportHeading, rptQuerystring1, 1, xcon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Title, "", "", False)

        ' The reject box is read after SK_LoadCusparty returns, so that call is expected to show
        ' the selection form until the user finishes.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            xcon.Close()
            Exit Function
        Else
            Dim InvType As Integer
            ' Both types ticked or neither ticked gives 3. Only row 1 (SALE) gives 1, and only row
            ' 2 (TRANSFEROUT) gives 2.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                InvType = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                InvType = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                InvType = 2
            End If

            Dim Descriptions As String
            Dim GroupCount As Integer = 0
            ' A grid holding only its header row has no groups to report on.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                xcon.Close()
                Exit Function
            End If
            ' Ticked group names are joined into an SQL IN list, doubling embedded quotes. For
            ' example, O'Neil and Tea become 'O''Neil','Tea'.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 1) = 1 Then
                    If Descriptions = "" Then
                        Descriptions = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") & "'"
                    Else
                        Descriptions = Descriptions & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") & "'"
                    End If
                    GroupCount = GroupCount + 1
                    jcount = jcount + 1
                End If
            Next
            ' If no group was ticked, every group in the grid is used.
            If GroupCount = 0 Then
                For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Descriptions = "" Then
                        Descriptions = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") & "'"
                    Else
                        Descriptions = Descriptions & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(I, 2), "'", "''") & "'"
                    End If
                    jcount = jcount + 1
                Next
            End If
            SK_FrmCusparty.Close()

            ' The report name, form, connection, both date formats, invoice type and group list
            ' are stored so the same report can be rebuilt from the stack later.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "GROUP WISE STOCK REPORT|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = DateFrom
            DispRecord(DispStack, 4) = DateTo
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = CStr(InvType)
            DispRecord(DispStack, 8) = Descriptions

            ' This call receives both the formatted strings and the Date values.
            Sk_GroupProductDetailReport(myform, constring, Datefrom, Dateto, ReportFromDate, EndDate, InvType, Descriptions, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            retval11.Clear()
            ' Key "1" holds the new stack depth and key "2" holds the updated record array for the
            ' caller.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            xcon.Close()
            Return retval11
        End If

    End Function
#End Region

End Class
