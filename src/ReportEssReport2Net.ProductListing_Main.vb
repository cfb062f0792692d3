' Builds a product listing report for a date range, filtered by groups, companies or compositions
' the user picks. ProductListing_Main first settles the date range, either from the company year
' limits or from a date dialog. It then uses the SK_FrmCusparty picker twice: once to choose the
' filter kind, which arptname can skip, and once to choose items. It reads the ticked rows into a
' list and pushes a record onto the caller's display stack. It then runs the matching report
' routine and logs the run. The shared fields ReportFromDate, EndDate and retval11 carry the dates
' and the return value, and each picker grid must be read before the form is closed.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Text.RegularExpressions

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns retval11 holding the new stack depth under key "1" and DispRecord under key "2". If
    ''' the user cancels, rejects a picker, or finds the list empty, the function exits early and
    ''' returns Nothing. arptname values 1, 2 and 3 pick group, company or composition directly; 0
    ''' asks the user.
    ''' </summary>
    Public Function ProductListing_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, _
                                     ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, _
                                        ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                        Optional ByVal letterformat As Integer = 0, Optional ByVal arptname As Integer = 0) As Object

        ' Any runtime error is ignored and execution continues with the next statement, so a
        ' failed open or query does not stop the later steps.
        On Error Resume Next

        Dim objWriter As New clsPmsErrorLog
        Dim dbConnection As New ADODB.Connection
        dbConnection.Open(constring)

        ' Clears the target form's grid and captions before the report routine fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""


        ReportFromDate = cddt1
        EndDate = cddt2
        Dim SAttrib, SWidth, SBreak, sTitle As String
        Dim vSQL, SDt1, SDt2 As String
        Dim vBackDate As Date
        Dim objRs As ADODB.Recordset

        '**********************************
        'Read the Date Range from
        'a dialog.
        '***********************************
        If UseReportDateUniv = False Then
            objRs = New ADODB.Recordset
            vSQL = "SELECT yearfrom, yearto,prefix From company"
            objRs.Open(vSQL, dbConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A Date equal to CDate("12:00:00 AM") is the default value 1/1/0001 00:00, so this
            ' test treats an unset date like a non-date.
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM") Then
                ' When either incoming date is unset, the range falls back to the company's
                ' yearfrom and yearto columns.
                ReportFromDate = objRs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = objRs.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                vBackDate = objRs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            objRs.Close()

            ' The dialog returning 5 means cancel, so the connection is closed and nothing is
            ' returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then dbConnection.Close() : Exit Function
        Else
            ' With UseReportDateUniv set, the dialog is shown only when a date is missing; valid
            ' incoming dates are used as they are.
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then dbConnection.Close() : Exit Function
            End If
        End If


        ' The escaped slashes force a literal "/" whatever the culture, so 5 March 2024 becomes
        ' "03/05/2024".
        SDt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        SDt2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        Dim y As Integer

        ' A value of 0 shows a three-row picker (group, company, composition) so the user can
        ' choose the filter kind.
        If arptname = 0 Then

            vSQL = "|SL|GROUP,COMPANY,COMPOSITION"
            SWidth = "1"
            SAttrib = "3000"
            SBreak = ""
            sTitle = "Select Group Or Company Or Composition"
            Sk_LoadCusparty(vSQL, 1, SBreak, SAttrib, SWidth, 2, dbConnection, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sTitle, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then dbConnection.Close() : Exit Function


            ' Column 1 holds 1 on a ticked row, and rows 1 to 3 map to y = 1 to 3. If no row is
            ' ticked, y stays 0, so none of the report branches below runs and the function ends
            ' at the final close.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then

                y = 1

            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then

                y = 2

            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then

                y = 3

            End If

            SK_FrmCusparty.Close()
        Else
            y = arptname
        End If

        ' Each kind sets the query and column headings for the second picker. SAttrib gives the
        ' column widths, 3000 for the name and 1000 for the number.
        If y = 1 Then
            vSQL = "select groupname,gno  from [group] order by groupname"
            SWidth = "1"
            SAttrib = "3000,1000"
            SBreak = " Group Name,Group No"


        ElseIf y = 2 Then
            vSQL = "select pname,pcode from party where accounttype = 2  order by pname"
            SWidth = "1"
            SAttrib = "3000,1000"
            SBreak = "Company Name,Company Code"

        ElseIf y = 3 Then
            vSQL = "Select compname,compno From [Comp] Order By Compname"
            SWidth = "1"
            SAttrib = "3000,1000"
            SBreak = "Composition Name,Composition No"
        End If

        sTitle = "Select Group / Party / Composition Wise"
        ' The second picker lists the rows of that query for the user to tick.
        Sk_LoadCusparty(vSQL, 0, SBreak, SAttrib, SWidth, 1, dbConnection, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sTitle, "", "", False)

        ' A rejected picker ends the run without a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then dbConnection.Close() : Exit Function


        If y = 1 Then

            Dim SGnoSelected As String
            Dim incr As Integer
            Dim j As Object
            Dim checkrecordsorno As Integer
            checkrecordsorno = 0

            ' A grid with only one row has no data rows under its header, so there is nothing to
            ' report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then

                dbConnection.Close()
                Exit Function
            Else

                ' Only ticked rows are collected at first. checkrecordsorno counts them so that a
                ' run with nothing ticked can fall back to every row.
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                        If SGnoSelected = "" Then
                            ' Group values come from column 2 and are quoted, as in "'4','7'", with
                            ' any apostrophe in them doubled.
                            ' Company and composition values come from column 3 unquoted, as in
                            ' "12, 30".
                            SGnoSelected = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2), "'", "''") & "'"
                        Else
                            SGnoSelected = SGnoSelected & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2), "'", "''") & "'"
                        End If
                        incr = incr + 1
                        checkrecordsorno = checkrecordsorno + 1
                    End If
                Next
                ' If nothing was ticked, every listed group is used, for example all three rows
                ' give "'4','7','9'".
                If checkrecordsorno = 0 Then
                    For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SGnoSelected = "" Then
                            SGnoSelected = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2), "'", "''") & "'"
                        Else
                            SGnoSelected = SGnoSelected & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2), "'", "''") & "'"
                        End If
                        incr = incr + 1
                    Next
                End If

            End If

            ' The list is still empty only when every collected cell was blank.
            If SGnoSelected = "" Then
                MsgBox("No Selection..., Exiting..!!")
                dbConnection.Close()
                Exit Function
            End If

            SK_FrmCusparty.Close()

            dbConnection.Close()
            ' Pushes one display record. Slot 0 holds title|PMS|5, then come the form, the
            ' connection string, both formatted dates, both dates as strings, and the selection
            ' list.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Product Report By Group" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = SDt1
            DispRecord(DispStack, 4) = SDt2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = SGnoSelected
            ' Runs after the stack entry is written, with the same dates and list that were stored
            ' in it.
            ProdReportGroup(myform, constring, SDt1, SDt2, ReportFromDate, EndDate, SGnoSelected, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' Logs the form caption and at most the first 200 characters of Label3 for the
            ' operator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            If dbConnection.State = 1 Then dbConnection.Close()

            ' retval11 is cleared first so that keys "1" and "2" can be added again without a
            ' duplicate-key failure.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        ElseIf y = 2 Then

            Dim SCnoSelected As String
            Dim incr As Integer
            Dim j As Object
            Dim checkrecordsorno As Integer
            checkrecordsorno = 0

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                dbConnection.Close()
                Exit Function
            Else


                ' For companies, column 3 supplies pcode. Ticked codes are joined with ", ", for
                ' example "12, 30".
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                        If SCnoSelected = "" Then
                            SCnoSelected = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        Else
                            SCnoSelected = SCnoSelected & ", " & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        End If
                        incr = incr + 1
                        checkrecordsorno = checkrecordsorno + 1
                    End If
                Next
                ' With nothing ticked, every listed company code is joined instead.
                If checkrecordsorno = 0 Then
                    For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SCnoSelected = "" Then
                            SCnoSelected = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        Else
                            SCnoSelected = SCnoSelected & ", " & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        End If
                        incr = incr + 1
                    Next
                End If

            End If

            If SCnoSelected = "" Then
                MsgBox("No Selection..., Exiting..!!")
                dbConnection.Close()
                Exit Function
            End If

            SK_FrmCusparty.Close()

            dbConnection.Close()
            DispStack = DispStack + 1
            ' The title in slot 0 is the only stack field that differs from the group branch.
            DispRecord(DispStack, 0) = "Product Report By Company" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = SDt1
            DispRecord(DispStack, 4) = SDt2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = SCnoSelected
            ProdReportCompany(myform, constring, SDt1, SDt2, ReportFromDate, EndDate, SCnoSelected, LoginOperator, RptMenuPath, RptLegend, letterformat)
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            If dbConnection.State = 1 Then dbConnection.Close()

            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        ElseIf y = 3 Then

            Dim SCompositionnoSelected As String
            Dim incr As Integer
            Dim j As Object
            Dim checkrecordsorno As Integer
            checkrecordsorno = 0

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then

                dbConnection.Close()
                Exit Function
            Else


                ' Composition numbers are also read from column 3 and joined with ", " in the same
                ' way as company codes.
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                        If SCompositionnoSelected = "" Then
                            SCompositionnoSelected = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        Else
                            SCompositionnoSelected = SCompositionnoSelected & ", " & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        End If
                        incr = incr + 1
                        checkrecordsorno = checkrecordsorno + 1
                    End If
                Next
                ' Again, an empty selection falls back to every listed composition.
                If checkrecordsorno = 0 Then

                    For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If SCompositionnoSelected = "" Then
                            SCompositionnoSelected = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        Else
                            SCompositionnoSelected = SCompositionnoSelected & ", " & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                        End If
                        incr = incr + 1
                    Next
                End If


            End If

            ' An empty list here means the picked or listed rows had blank numbers.
            If SCompositionnoSelected = "" Then
                MsgBox("No Selection..., Exiting..!!")
                dbConnection.Close()
                Exit Function
            End If

            SK_FrmCusparty.Close()


            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Product Report By Composition" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = SDt1
            DispRecord(DispStack, 4) = SDt2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = SCompositionnoSelected
            ' The composition report receives the same arguments as the group and company reports,
            ' with the composition list in place of the other lists.
            SK_CompositionProductList(myform, constring, SDt1, SDt2, ReportFromDate, EndDate, SCompositionnoSelected, LoginOperator, RptMenuPath, RptLegend, letterformat)
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            If dbConnection.State = 1 Then dbConnection.Close()

            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            dbConnection.Close()
            Return retval11

        End If
        ' This is reached only when y matched no branch. Falling off the end of the function
        ' returns Nothing.
        If dbConnection.State = ADODB.ObjectStateEnum.adStateOpen Then dbConnection.Close()

    End Function
End Class
