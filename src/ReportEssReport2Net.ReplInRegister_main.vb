' Collects a date range and a set of parties for a replace-in register report, then runs it. The
' shared ReportFromDate and EndDate are set from the passed dates and may come from the company
' table's year bounds or from Sk_CallDateDialog. A query of distinct parties with replacein credit
' dates in the range feeds the SK_FrmCusparty picker. The chosen rows become a comma list that is
' pushed onto DispStack/DispRecord and passed to ReplInRegister. The new stack depth and the
' record array are returned through retval11.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' DispStack is passed ByVal, so the caller sees the incremented depth only through retval11
    ''' entry "1". DispRecord's elements are written through the passed array reference.
    ''' </summary>
    Function ReplInRegister_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Any failing statement is skipped and execution carries on with the next one, so later
        ' steps still run after an earlier failure.
        On Error Resume Next
        ' Set only in the company-year fallback branch.
        Dim SK_FromDate As Date
        Dim rpo As New clsPmsErrorLog
        ' Every early exit below closes this connection before leaving.
        Dim SK_cn1 As New ADODB.Connection
        SK_cn1.Open(constring) ' CONNECT TO THE DATABASE

        ' Clears the target form's grid, label and caption before ReplInRegister fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        ' ReportFromDate and EndDate are not declared here, so they are state held outside this
        ' method. Later steps read them back after any dialog has run.
        ReportFromDate = cddt1
        EndDate = cddt2

65024:     If UseReportDateUniv = False Then
            ' Used only when UseReportDateUniv is False, to read the company year bounds as
            ' default dates when the passed dates are invalid or just midnight.
            Dim SK_Rs As New ADODB.Recordset
            Dim SK_SqlStr As String
65026:         SK_SqlStr = "SELECT yearfrom, yearto,prefix From company"
65027:         SK_Rs.Open(SK_SqlStr, SK_cn1, ADODB.CursorTypeEnum.adOpenStatic,
                          ADODB.LockTypeEnum.adLockUnspecified)
65028:         If Not IsDate(ReportFromDate) = True Or ReportFromDate = "12:00:00 AM" Or
                  Not IsDate(EndDate) = True Or EndDate = "12:00:00 AM" Then
65030:             ReportFromDate = SK_Rs.Fields("yearfrom").Value
65031:             ReportFromDate.AddDays(-1)
65032:             EndDate = SK_Rs.Fields("yearto").Value
65033:             ReportFromDate.AddDays(1)
65034:             SK_FromDate = SK_Rs.Fields("yearfrom").Value
65035:             ReportFromDate.AddDays(-1)
            Else
65036:             ReportFromDate = cddt1
65037:             EndDate = cddt2
            End If
65038:         SK_Rs.Close()
65039:         If Sk_CallDateDialog(constring, 0) = 5 Then
                ' A dialog result of 5 ends the report with no output.
                SK_cn1.Close()
65040:             Exit Function
            End If
        Else
65041:         If Not IsDate(ReportFromDate) = True Or ReportFromDate = "12:00:00 AM" Or
                  Not IsDate(EndDate) = True Or EndDate = "12:00:00 AM" Then
65043:             If Sk_CallDateDialog(constring, 0) = 5 Then
                    ' With universal dates, the dialog is shown only when the dates are unusable.
                    SK_cn1.Close()
65044:                 Exit Function
                End If
            End If
        End If

65047:     Dim SK_fdt As String
65048:     Dim SK_Tdt As String
65049:     Dim SK_Sqlstr1 As String
65050:     SK_fdt = Format(ReportFromDate, "MM\/dd\/yyyy")
65051:     SK_Tdt = Format(EndDate, "MM\/dd\/yyyy")


65052:     cddt1 = ReportFromDate
65053:     cddt2 = EndDate


65054:     SK_Sqlstr1 = "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN replacein ON replacein.pcode=party.pcode WHERE party.accounttype IN(1,2)AND replacein.CREDITDATE between # " & SK_fdt & "# and # " & SK_Tdt & "#  ORDER BY PNAME"
        ' Column captions for the party picker, paired one-to-one with the widths and flags below.
        Dim SK_Txt3 As String
65055:     SK_Txt3 = "PARTY NAME, PCODE"

        ' One width per caption: 3500 for the name column, 1500 for the code column.
        Dim SK_lst3 As String
65056:     SK_lst3 = "3500,1500"

        Dim SK_lstymsg As String
65057:     SK_lstymsg = "1,1"
65058:     Sk_LoadCusparty(SK_Sqlstr1, 0, SK_Txt3, SK_lst3, SK_lstymsg, 1, SK_cn1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0,
                          0, 0, 0, 0, 0, False, "Select Party Wise Report", "", "", False)

65059:     If SK_FrmCusparty.cbCheckReject.Checked = True Then
            'transaction will be rejected as reject produced
            SK_FrmCusparty.Close()
            ' When the reject box is ticked, the picker and connection are closed and nothing is
            ' queued.
            SK_cn1.Close()
            Exit Function
        End If
65060:     Dim SK_Flag As Integer
65061:     SK_Flag = 0
65062:     If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ' The loops below start at row 1, so a grid with one row has no parties to report.
            SK_FrmCusparty.Close()
            SK_cn1.Close()
65063:         Exit Function
        End If


        ' Column 3 of each row whose column 1 equals 1 is joined into SK_PNameStr. For example,
        ' rows with column 1 values 1,0,1 and column 3 values A,B,C give "A,C". If none are
        ' ticked, every row is taken, giving "A,B,C".
        Dim SK_cnt, SK_cnt1 As Integer, SK_PNameStr As String
65064:     For SK_cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
65065:         If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_cnt1, 1) = 1 Then
65066:             If SK_PNameStr = "" Then
65067:                 SK_PNameStr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_cnt1, 3)
                Else
65068:                 SK_PNameStr = SK_PNameStr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_cnt1, 3)
                End If
65069:             SK_cnt = SK_cnt + 1
65070:             SK_Flag = SK_Flag + 1
            End If
        Next
65071:     If SK_Flag = 0 Then
65072:         For SK_cnt1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
65073:             If SK_PNameStr = "" Then
65074:                 SK_PNameStr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_cnt1, 3)
                Else
65075:                 SK_PNameStr = SK_PNameStr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(SK_cnt1, 3)
                End If
65076:             SK_cnt = SK_cnt + 1
            Next
        End If

65077:     SK_FrmCusparty.Close()
65078:     SK_cn1.Close()
65079:     If SK_PNameStr = "" Then
65080:         Exit Function
        End If


65081:     DispStack = DispStack + 1
65082:     DispRecord(DispStack, 0) = "Replace In Report All|PMS|" & 5
65083:     DispRecord(DispStack, 1) = myform
65084:     DispRecord(DispStack, 2) = constring
65085:     DispRecord(DispStack, 3) = SK_fdt
65086:     DispRecord(DispStack, 4) = SK_Tdt
65087:     DispRecord(DispStack, 5) = CStr(ReportFromDate)
65088:     DispRecord(DispStack, 6) = CStr(EndDate)
65089:     DispRecord(DispStack, 7) = SK_PNameStr


65090:     ReplInRegister(myform, constring, SK_fdt, SK_Tdt, ReportFromDate, EndDate, SK_PNameStr, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

65091:     retval11.Clear()
65092:     retval11.Add("1", DispStack)
65093:     retval11.Add("2", DispRecord)

65094:     Return retval11
    End Function


End Class
