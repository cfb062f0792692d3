' Builds an address-label report for parties chosen by account group: it picks a date range, asks
' the user for groups, then parties, then the address fields to print with their prefixes, and
' passes all of these to SK_CreateGroupLabelReport. Each step's choices come back through the
' shared SK_FrmCusparty form. Col 1 of its grids flags ticked rows, and an untouched grid counts
' as "all rows". The date range is kept in Module1 fields between steps. On success it records the
' call in the caller's DispStack/DispRecord pair and returns both in retval11. If the user ticks
' Check1, it returns only the party code list.
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports ADODB
Imports MSHierarchicalFlexGridLib
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Collections.Specialized
Partial Public Class ReportEssReport2Net
    '***************creation of label for all
    Public Function SK_CreateGroupLabelReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement is skipped and execution carries on with the next one, so later
        ' steps run even when an earlier query or form call did not succeed.
        On Error Resume Next

        Dim o As New clsPmsErrorLog

        Dim rsd As Recordset
        Dim yearfromdate As Date
        Dim qrystr As String

        Dim cnstring As String

        cnstring = constring
        Dim cn As New Connection
        cn.Open(cnstring)

        ' myform is late-bound, so these members are resolved at run time; this clears the
        ' caller's grid, label and caption before the new report fills them.
        With myform
            .mshflexgrid1.rows = 0
            .mshflexgrid1.set_cols(0)
            .Label3.Text = ""
            .text = ""
        End With

        ' The dates are stored in shared Module1 fields because the rest of the routine reads the
        ' range back from there after the date dialog.
        Module1.ReportFromDate = cddt1
        Module1.EndDate = cddt2

        Dim cust() As String
        Dim custpref() As String

        Dim purprefix As String
        Dim custcount As Integer
        Dim icnt As Integer
        Dim ii As Integer

        Dim colwidth1 As String
        Dim numcol As String

        Dim query As String

        Dim custcodelist As String

        Dim colheadnames As String
        Dim colmethod As String
        Dim allprefix As String
        Dim frmref As String

        Dim custacclistin As String

        Dim fromcdt1 As String
        Dim tocdt2 As String

        ' When the universal report date is not used, an unset start or end date falls back to the
        ' company's year range. A date is treated as unset if it equals CDate of midnight.
        If UseReportDateUniv = False Then
            rsd = New Recordset
            qrystr = "SELECT yearfrom, yearto,prefix From company"
            rsd.Open(qrystr, cn, CursorTypeEnum.adOpenStatic)
            If Not IsDate(Module1.ReportFromDate) Or Module1.ReportFromDate = CDate("12:00:00 AM") Or (Not IsDate(Module1.EndDate) Or Module1.EndDate = CDate("12:00:00 AM")) Then
                Module1.ReportFromDate = CDate(rsd.Fields("yearfrom").Value)
                Module1.ReportFromDate.AddDays(-1)
                Module1.EndDate = CDate(rsd.Fields("yearto").Value)
                Module1.ReportFromDate.AddDays(1)
                yearfromdate = CDate(rsd.Fields("yearfrom").Value)
                Module1.ReportFromDate.AddDays(-1)
            Else
                Module1.ReportFromDate = cddt1
                Module1.EndDate = cddt2
            End If
            rsd.Close()
            ' A return value of 5 from the date dialog ends the function, returning Nothing.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal report date, the dialog is only shown if either stored date is
            ' unset.
            If Not IsDate(Module1.ReportFromDate) Or Module1.ReportFromDate = CDate("12:00:00 AM") Or (Not IsDate(Module1.EndDate) Or Module1.EndDate = CDate("12:00:00 AM")) Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slash keeps a literal "/" whatever the culture's date separator is, giving
        ' text such as 04/01/2023 for use in queries.
        fromcdt1 = Format(Module1.ReportFromDate, "MM\/dd\/yyyy")
        tocdt2 = Format(Module1.EndDate, "MM\/dd\/yyyy")

        ' cddt1 and cddt2 are ByVal, so these assignments only update the local copies to match
        ' the chosen range.
        cddt1 = Module1.ReportFromDate
        cddt2 = Module1.EndDate

        qrystr = "Select groupname,groupaccno From groupaccount order By groupname"
        query = "1"
        colwidth1 = "3000,1000"
        colheadnames = "SELECT GROUPNAME,GROUPNO"
        frmref = "Select Group Wise Report"

        ' The first picker lists account groups. Its choices are read back from
        ' SK_FrmCusparty.MSHFlexGrid1, where col 1 is 1 for a ticked row and col 3 holds the group
        ' account number.
        Sk_LoadCusparty(qrystr, 0, colheadnames, colwidth1, query, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, frmref, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
        Else
            Dim custcount1 As Integer
            Dim addall1 As Integer

            custcount1 = 0
            addall1 = 0

            ' A grid with one row has only its header, so there is nothing to choose and the
            ' function ends.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If

            ' Ticked group numbers are joined with commas. For example, ticking groups 12 and 15
            ' gives "12,15", which becomes IN(12,15) in the party query.
            For icnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 1)) = 1 Then

                    If custacclistin = "" Then
                        custacclistin = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)

                    Else
                        custacclistin = custacclistin & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)

                    End If
                    custcount = custcount + 1
                    custcount1 = custcount1 + 1

                    If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)) = 1 Then
                        addall1 = 1

                    End If

                End If
            Next icnt

            ' When no group is ticked, every listed group is used.
            If custcount1 = 0 Then
                For icnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If custacclistin = "" Then
                        custacclistin = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)

                    Else
                        custacclistin = custacclistin & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)

                    End If
                    custcount = custcount + 1

                Next icnt

            End If

            ' Parties are filtered by their numeric account type against the group list. If the
            ' list is empty, the IN clause has no values.
            qrystr = "Select pname,pcode From Party Where val(accounttype) In(" & custacclistin & ") Order By Pname"
            query = "1"
            colwidth1 = "3000,1000"
            colheadnames = "SELECT PNAME,PCODE"
            colmethod = "Address1,Address2,City,State,Pincode,Phone1,Phone2,Phone3,Faxno,CSTno,BSTno,DLno,ContactPerson"
            allprefix = ""
            numcol = "3000"
            SK_FrmCusparty.text1.Visible = True
            ' text1 is labelled "No. Of Columns" by the next call and starts at 4. Its final value
            ' is read later as pageperlabel.
            SK_FrmCusparty.text1.Text = 4

            frmref = "Select Party Wise Label Creation"

            ' This second picker also fills MSHFlexGrid2 from colmethod with the address fields
            ' the user may print on each label.
            Sk_LoadCusparty(qrystr, 0, colheadnames, colwidth1, query, 1, cn, 0, "No. Of Columns", "Window Print", colmethod, 1, allprefix, numcol, query, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, frmref, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If

            Dim custcount2 As Integer
            custcount2 = 0

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If

            ' Ticked party codes are collected the same way as the groups; when none are ticked,
            ' the code list holds every listed party.
            For icnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 1)) = 1 Then

                    If custcodelist = "" Then
                        custcodelist = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)

                    Else
                        custcodelist = custcodelist & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)

                    End If
                    custcount = custcount + 1
                    custcount2 = custcount2 + 1

                End If
            Next icnt

            If custcount2 = 0 Then
                For icnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If custcodelist = "" Then
                        custcodelist = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)

                    Else
                        custcodelist = custcodelist & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)

                    End If
                    custcount = custcount + 1

                Next icnt

            End If

            ' When Check1 is ticked, the function returns only the comma-separated party codes and
            ' builds no report.
            If SK_FrmCusparty.Check1.Checked = True Then
                SK_CreateGroupLabelReport_Main = custcodelist
                SK_FrmCusparty.Close()
                cn.Close()
            Else
                Dim custcount4 As Double
                custcount4 = 0

                ' Counts ticked field rows in MSHFlexGrid2, or every row when none is ticked; that
                ' count sizes the field and prefix arrays.
                For icnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 1)) = 1 Then
                        custcount4 = Val(custcount4) + 1

                    End If
                Next icnt
                If custcount4 = 0 Then
                    For icnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                        custcount4 = Val(custcount4) + 1

                    Next icnt
                End If

                If Val(custcount4) > 0 Then
                    ' ReDim n gives indices 0 to n, so three chosen fields give cust(0..3). Slot 0
                    ' is reserved for the party name and slots 1 to 3 hold the fields.
                    ReDim cust(CInt(custcount4))
                End If

                If Val(custcount4) > 0 Then

                    ReDim custpref(CInt(custcount4))
                End If


                ' purprefix starts as "Pname", so the first appended field gives "Pname , City".
                purprefix = "Pname"
                cust(0) = "Pname"

                Dim custcount3 As Integer
                custcount3 = 0

                ii = 1

                If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                    Exit Function
                End If

                ' One prefix is asked for each printed column: first the party name, then each
                ' chosen field in grid order. Each prefix is stored at the same index as its field
                ' in cust.
                custpref(0) = InputBox("Please Enter Prefix For Party Name", "Create Label")

                For icnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 1)) = 1 Then
                        cust(ii) = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 2)
                        custpref(ii) = InputBox("Please Enter Prefix For " & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 2), "Create Label")

                        If purprefix = "" Then
                            purprefix = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 2)

                        Else
                            purprefix = purprefix & " , " & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 2)

                        End If
                        custcount = custcount + 1
                        custcount3 = custcount3 + 1
                        ii = ii + 1

                    End If
                Next icnt

                ' With no field ticked, every field row is used and a prefix is asked for each
                ' one.
                If custcount3 = 0 Then
                    For icnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        cust(ii) = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 2)
                        custpref(ii) = InputBox("Please Enter Prefix For " & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 2), "Create Label")

                        If purprefix = "" Then
                            purprefix = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 2)

                        Else
                            purprefix = purprefix & " , " & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 2)

                        End If

                        custcount = custcount + 1
                        ii = ii + 1

                    Next icnt
                End If

                Dim pageperlabel As String

                ' Val reads the columns-per-label figure as a number; it is stored here as text.
                pageperlabel = Val(SK_FrmCusparty.Text1.Text)

                SK_FrmCusparty.Close()

                ' Pushes one record onto the caller's display stack describing this report. Slot 0
                ' holds the title, module and a parameter count, and the other slots hold the
                ' inputs needed to run it again.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "CREATE GROUP LABEL REPORT" & "|" & "PMS|" & 5

                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = fromcdt1
                DispRecord(DispStack, 4) = tocdt2
                DispRecord(DispStack, 5) = CStr(Module1.ReportFromDate)
                DispRecord(DispStack, 6) = CStr(Module1.EndDate)
                DispRecord(DispStack, 7) = custacclistin
                DispRecord(DispStack, 8) = custcodelist
                ' ii has moved one past the last filled slot, so ii - 1 points to the last chosen
                ' field and its prefix.
                DispRecord(DispStack, 9) = cust(ii - 1)
                DispRecord(DispStack, 10) = custpref(ii - 1)
                DispRecord(DispStack, 11) = pageperlabel
                DispRecord(DispStack, 12) = purprefix

                ' The full field and prefix arrays are passed, together with both date forms and
                ' both id lists, to the routine that builds the label report.
                SK_CreateGroupLabelReport(myform, constring, fromcdt1, tocdt2, Module1.ReportFromDate, Module1.EndDate, custacclistin, custcodelist, cust, custpref, pageperlabel, purprefix, LoginOperator, RptMenuPath, RptLegend, letterformat)

                ' retval11 is cleared so that only this call's stack depth (key "1") and record
                ' table (key "2") are returned to the caller.
                retval11.Clear()

                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)

                cn.Close()
                SK_CreateGroupLabelReport_Main = retval11
            End If
        End If

    End Function
End Class
