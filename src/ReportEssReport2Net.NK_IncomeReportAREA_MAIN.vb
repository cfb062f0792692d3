' Converts a quantity into case-and-piece text, and drives the area-wise income report. The report
' entry point settles the date range, lets the user pick areas on a selection form, and records
' the request on the caller's display stack. It then hands the formatted dates and the
' comma-joined area list to NK_IncomeReportAREA. It shares the class fields ReportFromDate,
' EndDate and retval11 with that call and with callers. Every early exit closes the connection,
' and also the picker form once it is open.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Specialized
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Public Class ReportEssReport2Net


    '============================================================================
    Public Function CaseConv(ByVal noofcase As Double, ByVal Qty As Double, Optional ByVal ReturnType As Integer = Nothing) As Object
        ' Any failing statement is skipped and execution carries on, so a bad input yields
        ' whatever RetNoOfCase held at that point.
        On Error Resume Next
        Dim RetNoOfCase, CurrNoOfCase, CurrQty
        Dim pmsErrorLog As New clsPmsErrorLog


        'ReturnType Paramter
        'Case conversion
        '0 = To Return Both Case And Qty
        '1 = To Return Only CaseQty
        '2 = To Return Only Qty
        'NO OF CASE & QTY Conversion

        RetNoOfCase = ""
        CurrNoOfCase = 0

        CurrNoOfCase = noofcase
        CurrQty = Qty

        ' A zero quantity, or a case size of zero or less, gives "0" for every ReturnType, which
        ' also avoids dividing by zero.
        If CurrQty <> 0 And CurrNoOfCase > 0 Then
            If ReturnType = 0 Then
                ' Str puts a leading space before positive numbers, hence LTrim. For example, with
                ' noofcase 12 and Qty 30, Int(30/12) gives "2" and 30 Mod 12 gives 6, so the
                ' result is "2-6"; Qty 24 gives "2-0".
                RetNoOfCase = LTrim(Str(Int(CurrQty / CurrNoOfCase)))
                If Int(CurrQty Mod CurrNoOfCase) > 0 Then
                    RetNoOfCase = RetNoOfCase & "-" & LTrim(Str(Int(CurrQty Mod CurrNoOfCase)))
                Else
                    RetNoOfCase = RetNoOfCase & "-0"
                End If
            ElseIf ReturnType = 1 Then  'Return Only Case Qty
                RetNoOfCase = LTrim(Str(Int(CurrQty / CurrNoOfCase)))
            ElseIf ReturnType = 2 Then  'Return Only Qurt Qty
                ' Only the leftover pieces are returned. With no remainder (for example 24 in
                ' cases of 12), the result stays "", not "0".
                If Int(CurrQty Mod CurrNoOfCase) > 0 Then
                    RetNoOfCase = LTrim(Str(Int(CurrQty Mod CurrNoOfCase)))
                End If
            End If
        Else
            RetNoOfCase = "0"
        End If

        ' A ReturnType other than 0, 1 or 2 falls through every branch and returns "".
        CaseConv = RetNoOfCase

    End Function


    Public Function NK_IncomeReportAREA_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim Rscompany As Recordset
        Dim strSQL, CDT1, CDT2, HeaderSelect, HeaderSelected, HeaderSize As Object

        Dim CP_str As String
        Dim area As Object
        Dim i_area, T_area As Object

        Dim pmsErrorLog As New clsPmsErrorLog

        Dim Mcn As ADODB.Connection
        Mcn = New ADODB.Connection()
        Mcn.Open(constring)
        ' Empties the caller's grid before the report refills it.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)


        CP_str = ""
        ReportFromDate = cddt1
        EndDate = cddt2

        ' When the universal report date is not in use, the company's financial year is the
        ' fallback range. It applies only if a passed date is missing or still holds the default
        ' midnight-only value.
        If UseReportDateUniv = False Then
            Rscompany = New Recordset
            strSQL = "SELECT yearfrom, yearto,prefix From company"
            Rscompany.Open(strSQL, Mcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = Rscompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = Rscompany.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                YearFromDate = Rscompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            Rscompany.Close()
            ' A dialog result of 5 ends the report with nothing pushed onto the display stack.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                Mcn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    Mcn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slashes keep a literal "/" whatever the machine's date separator, so the SQL
        ' date text stays MM/dd/yyyy.
        CDT1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        CDT2 = Format(EndDate, "MM\/dd\/yyyy")


        cddt1 = ReportFromDate
        cddt2 = EndDate

        strSQL = "SELECT area.areaname,area.areano FROM area ORDER BY areaname"
        HeaderSelected = "SELECT AREA NAME, AREA NO"
        HeaderSize = "1,1"
        HeaderSelect = "3500,2000"
        ' Opens the area picker filled from the area table, sorted by name.
        Call Sk_LoadCusparty(strSQL, 0, HeaderSelected, HeaderSelect, HeaderSize, 1, Mcn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            Mcn.Close()
            Exit Function
        End If
        T_area = 0
        area = ""
        ' A grid holding only its header row means no areas exist.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            Mcn.Close()
            Exit Function
        End If
        For i_area = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
            ' A 1 in column 1 marks a ticked row, and its column 3 value joins the comma list.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i_area, 1) = 1 Then
                If CP_str = "" Then
                    CP_str = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i_area, 3)
                Else
                    CP_str = CP_str & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i_area, 3)
                End If
                area = area + 1
                T_area = T_area + 1
            End If
        Next i_area
        ' Ticking nothing means all areas.
        If T_area = 0 Then
            For i_area = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                If CP_str = "" Then
                    CP_str = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i_area, 3)
                Else
                    CP_str = CP_str & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i_area, 3)
                End If
                area = area + 1
            Next i_area
        End If


        If CP_str = "" Then
            SK_FrmCusparty.Close()
            Mcn.Close()
            Exit Function
        End If

        Mcn.Close()
        SK_FrmCusparty.Close()
        ' DispStack is passed by value, so the new depth reaches the caller only through retval11.
        ' Writes to DispRecord land in the caller's array because arrays are reference types.
        DispStack = DispStack + 1
        ' Row slots 0–7 hold the title, form, connection string, formatted and raw dates, and the
        ' area list, which together are what NK_IncomeReportAREA needs to run again.
        DispRecord(DispStack, 0) = "Income Report Area Wise|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(CDT1)
        DispRecord(DispStack, 4) = CStr(CDT2)
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CP_str
        NK_IncomeReportAREA(myform, constring, CDT1, CDT2, ReportFromDate, EndDate, CP_str, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is shared class state and is cleared on each run. Key "1" holds the stack depth
        ' and key "2" the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function


End Class
