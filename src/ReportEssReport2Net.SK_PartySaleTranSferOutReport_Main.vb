' Prepares and launches the party-wise sale and transfer-out detail report. It first settles the
' report period. When the passed dates are blank, it may take them from the company year range and
' shows a date dialog. It then has the user pick invoice types on SK_FrmCusparty and sets the
' form's caption and heading to match. Finally it pushes the form and its parameters onto
' DispRecord, calls SK_PartySaleTranSferOutReport to fill the grid, and returns the stack depth
' and record array through retval11.
#Region "Imports"
Imports System
Imports ADODB
Imports Microsoft.VisualBasic
Imports System.Drawing
#End Region

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Returns retval11 with the new stack depth under key "1" and the record array under key "2".
    ''' On cancel or rejection it leaves without setting a result, so the caller gets Nothing.
    ''' </summary>
    Public Function SK_PartySaleTranSferOutReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Under On Error Resume Next, any failing step, such as a missing company row or a
        ' late-bound form member, is skipped and the next line runs.
        On Error Resume Next
        Dim i As Object
        Dim sk_ErrorLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The grid, heading and caption are cleared first, so a cancelled run leaves the form
        ' blank rather than showing the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        With myform

            ' ReportFromDate and EndDate are class-level fields. They are read again after the
            ' date dialog calls below, so the values used later come from these fields, not from
            ' cddt1 and cddt2.
            ReportFromDate = cddt1
            EndDate = cddt2
            Dim rs3 As Recordset
            Dim yearfrom As Date
            Dim sqlstr As String
            '''''''''''''''''''''''''''''''''''''''''''
            If UseReportDateUniv = False Then
                rs3 = New ADODB.Recordset
                sqlstr = "SELECT yearfrom, yearto,prefix From company"
                rs3.Open(sqlstr, cn, 3)

                ' A date counts as blank if it is not a date or equals midnight with no date part,
                ' which is what an uninitialised Date compares equal to.
                If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                    ReportFromDate = rs3.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                    EndDate = rs3.Fields("yearto").Value
                    ReportFromDate.AddDays(1)
                    yearfrom = rs3.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                Else
                    ReportFromDate = cddt1
                    EndDate = cddt2
                End If
                rs3.Close()

                ' A return of 5 from Sk_CallDateDialog is handled as a cancel: the connection is
                ' closed and nothing is returned.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If


            Else
                ' With UseReportDateUniv True, the dialog is shown only when a date is blank;
                ' otherwise the dates passed in are used as they stand.
                If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then

                    If Sk_CallDateDialog(constring, 0) = 5 Then
                        cn.Close()
                        Exit Function
                    End If

                End If
            End If
            '''''''''''''''''''''''''''''''''''''''''''

            Dim cdt111 As String, cdt211 As String
            ' The escaped slashes keep a literal "/" whatever the locale's date separator, giving
            ' month/day/year strings for the report call.
            cdt111 = Format(ReportFromDate, "MM\/dd\/yyyy")
            cdt211 = Format(EndDate, "MM\/dd\/yyyy")

            cddt1 = ReportFromDate
            cddt2 = EndDate
            If Not IsDate(ReportFromDate) Then
                Exit Function
            End If
            If Not IsDate(EndDate) Then
                Exit Function
            End If

            Dim reporttitle As String
            Dim xrptdate As String
            Dim xrptfield As String
            Dim sorttType As String
            Dim SrtTpDesc As String
            Dim invoiceType As String
            Dim returncount As String
            ' This option list is passed to Sk_LoadCusparty. The code below reads selection-grid
            ' rows 1 and 2 as Sale and Transferout.
            SrtTpDesc = "|SL|Sale,Transferout"
            sorttType = "Select Type"
            xrptfield = "1500"
            xrptdate = "1"
            reporttitle = "Select Invoice Type Report"
            Sk_LoadCusparty(SrtTpDesc, _
                    1, _
                     sorttType, xrptfield, xrptdate, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, reporttitle, "", "", False)

            ' A checked cbCheckReject means the selection was rejected: the connection is closed
            ' and the function ends without a result.
            If SK_FrmCusparty.cbCheckReject.Checked Then
                cn.Close()
            Else
                If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
                    Exit Function
                End If
                returncount = "0"

                ' Counts the rows whose column 1 holds 1, that is, the selected types. Row 0 is
                ' not counted.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                        returncount = Val(returncount) + 1
                    End If
                Next i
                myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

                ' With rows 1 and 2 both selected, or neither, the type is "Both". With only row 1
                ' it is "Sale"; with only row 2 it is "Transferout". For example, a count of 1
                ' with row 2 selected gives "Transferout" and a "TransferOut Detail" heading.
                If returncount > 0 Then
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                            invoiceType = "Both"
                            myform.text = "|| Party Wise Bill Detail Accounts Special ||"
                            myform.Label3.Text = "Sale And TransferOut Detail From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                        Else
                            invoiceType = "Sale"
                            myform.text = "|| Party Wise Bill Detail Accounts Special ||"
                            myform.Label3.Text = "Sale Detail From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                        End If
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                                invoiceType = "Both"
                                myform.text = "|| Party Wise Bill Detail Accounts Special ||"
                                myform.Label3.Text = "Sale And TransferOut Detail From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                            Else
                                invoiceType = "Transferout"
                                myform.text = "|| Party Wise Bill Detail Accounts Special ||"
                                myform.Label3.Text = "TransferOut Detail From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                            End If
                        End If
                    End If
                Else
                    invoiceType = "Both"
                    myform.text = "|| Party Wise Bill Detail Accounts Special ||"
                    myform.Label3.Text = "Sale And TransferOut Detail From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")

                End If

                myform.Show()
                ' DispStack grows by one. That slot then holds a tag, the form, the connection
                ' string and the same parameters passed to the report call below.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "PARTYWISE BILL DETAIL|PMS|" & 3
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(ReportFromDate)
                DispRecord(DispStack, 4) = CStr(EndDate)
                DispRecord(DispStack, 5) = cdt111
                DispRecord(DispStack, 6) = cdt211
                DispRecord(DispStack, 7) = returncount
                DispRecord(DispStack, 8) = invoiceType

                ' The report routine receives the dates both as Date values and as month/day/year
                ' strings, along with the selection count and type.
                Call SK_PartySaleTranSferOutReport(myform, constring, ReportFromDate, EndDate, cdt111, cdt211, returncount, invoiceType, LoginOperator)

                ' retval11 is cleared before use, so it carries only this run's stack depth and
                ' record array.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                cn.Close()
                Return retval11
            End If
        End With
    End Function

End Class
