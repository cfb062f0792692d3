' Builds and launches the invoice print report, and keeps comma-separated lists of distinct values
' for callers. The main routine opens an ADO connection and settles the report dates, using the
' company year when the dates are unset and UseReportDateUniv is False. It then requires a ticked
' row in the caller's grid and shows the SK_FrmCusparty selection form through SK_LoadCusparty.
' Column-2 values of the rows picked on that form are joined into a list, and a record is pushed
' onto DispStack/DispRecord. The grouped or ungrouped printing routine runs based on Check1, and
' retval11 carries the stack index and records back to the caller.
Option Strict Off
Option Explicit On

Imports SK_ModCusparty
Imports SK_ModGlobal

Partial Public Class ReportEssReport2Net
#Region "Must use retval"
#End Region
    ''' <summary>
    ''' Appends mnt to Monthlist only when it is not already an entry, so the list stays free of
    ''' duplicates. For example, ("MAR", "JAN,FEB") gives "JAN,FEB,MAR", ("FEB", "JAN,FEB") returns
    ''' the list unchanged, and ("JAN", "") gives "JAN" with no leading comma.
    ''' </summary>
    Public Function AddMonthToList(ByVal mnt As String, ByVal Monthlist As String) As String
        On Error Resume Next
        Dim obj As New clsPmsErrorLog
        Dim k As Integer
        Dim mntarray() As String
        Dim flag As Boolean
        mntarray = Split(Monthlist, ",")
        flag = False
        ' Entries are compared whole and case-sensitively, so "MAR" does not match "MARCH" or
        ' "mar".
        For k = LBound(mntarray) To UBound(mntarray)
            If mntarray(k) = mnt Then
                flag = True
                Exit For
            End If
        Next
        If flag = False Then
            If Monthlist = "" Then
                Monthlist = mnt
            Else
                Monthlist = Monthlist & "," & mnt
            End If
        End If
        AddMonthToList = Monthlist
    End Function
    ''' <summary>
    ''' Scans from row 1, past the header row 0, and stops at the first row whose column 1 holds 1.
    ''' A grid with one row or none returns False.
    ''' </summary>
    Private Function AS_CheckItemIsSelectedInGrid_040611(ByVal grid As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid) As Boolean
        On Error Resume Next
        Dim obj As New clsPmsErrorLog
        Dim i As Integer
        Dim select_flag As Boolean
        select_flag = False
        For i = 1 To grid.Rows - 1
            If grid.TextMatrix(i, 1) = 1 Then
                select_flag = True
                Exit For
            End If
        Next
        AS_CheckItemIsSelectedInGrid_040611 = select_flag
    End Function
    ''' <summary>
    ''' Returns retval11 only on the full path. Each early Exit Function, and the cbCheckReject
    ''' branch, ends with no value assigned.
    ''' </summary>
    Public Function as_invoiceprintreport_200911_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim obj As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        Dim i, k As Object
        cn = New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        Dim sqlstring, stdt, eddt, datestring As String
        Dim rptnamestr, invoicestring, sorttype, rptheadstr, stackstring, fieldstring, sorton, orderby As String
        Dim headername As String
        myform.Label3.Text = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim selectreport As Integer
        Dim bln_PrintInvoices As Boolean

        ' When UseReportDateUniv is False, the company table's yearfrom and yearto fill in any
        ' date that is unset.
        If UseReportDateUniv = False Then
            Dim rs_tmp As ADODB.Recordset
            rs_tmp = New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            rs_tmp.Open(sqlstring, cn, 3)
            ' A default Date compares equal to the midnight-only "12:00:00 AM" value, so an
            ' uninitialised cddt1 or cddt2 counts as unset.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs_tmp.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs_tmp.Fields("yearto").Value
                ReportFromDate.AddDays(1)

                YearFromDate = rs_tmp.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs_tmp.Close()
            ' Sk_CallDateDialog runs on this path whatever the dates are. A result of 5 closes the
            ' connection and ends the call.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ' Here the dialog is shown only when a date is unset or not a date.
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        ' The escaped slashes keep "/" literal whatever the culture's date separator is, so 5
        ' March 2010 becomes "03/05/2010".
        stdt = Format(ReportFromDate, "MM\/dd\/yyyy")
        eddt = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        If IsDate(ReportFromDate) = False Then Exit Function
        If IsDate(EndDate) = False Then Exit Function

        Dim hd, condstr, stockname, orderstr, srtstr, orstr, tempstr As String
        Dim frmstr, grpdelstr As String
        Dim vstring As String
        Dim dateview, datefrom, dateto As String
        Dim invoiceprinted As String
        Dim i_hd As String
        sorttype = ""
        sorton = ""
        orderby = ""
        headername = ""
        stackstring = ""
        ' letterformat 1 gives two header columns (Date, Challan No.), and any other value gives
        ' four.
        If letterformat = 1 Then
            hd = "Date,Challan No."
        Else
            hd = "Date,Challan No.,VAT/TIN,Remark"
        End If
        datefrom = "3600"
        dateto = "0"
        ' The same header names are kept in pipe form, for example "Date|Challan No.", and tempstr
        ' later uses this form.
        i_hd = Replace(hd, ",", "|")
        fieldstring = "SL," & hd
        sorton = "3600," & hd
        orderstr = "3600," & hd
        frmstr = "0," & hd
        orstr = "0," & hd
        stockname = "SALE,TOUT,PACKING SLIP,PURCHASE,TIN,SAMPLE,CREDIT NOTE,DEBIT NOTE,MONEY RECEIPT,VOUCHER,JOURNAL,MULTI VOUCHER,PURCHASE CHALLAN,REPLACEMENT IN,REPLACEMENT OUT,QUOTATION,PURCHASE ORDER,SALE ORDER,BREAKAGE,SHORTAGE,SURPLUS,HOLD,RELEASE"
        condstr = ""
        tempstr = "SL," & i_hd
        grpdelstr = ""
        vstring = "|SL|PRINTED,NOT PRINTED,ALL"
        dateview = ""
        datestring = "Between " & ReportFromDate & " And " & EndDate
        invoicestring = "Group by Selected Item"
        sorton = "3600," & hd

        orderby = "0"
        srtstr = "3600"
        selectreport = 1
        rptnamestr = "Additional Report->Invoice Print Report"
        rptheadstr = ""

        ' The letterhead text from RptMenuPath comes first, and a non-empty legend is added after
        ' a comma.
        rptheadstr = letterhead(RptMenuPath)
        If RptLegend <> "" Then
            rptheadstr = rptheadstr & "," & RptLegend
        End If

        ' The report needs at least one ticked row in the calling form's grid. Otherwise a message
        ' is shown and the connection closed before any selection form opens.
        If AS_CheckItemIsSelectedInGrid_040611(myform.mshflexgrid1) = False Then
            MsgBox("Please select item.", vbInformation)
            cn.Close()
            Exit Function
        End If


        SK_LoadCusparty(fieldstring, 1, "", sorton, orderstr, 2, cn, selectreport, "", invoicestring, stockname, 1, condstr, sorton, orderby, 1, vstring, dateview, 0, "", "", "", 0, "", dateview, 0, "", "", "", 0, "", dateview, 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A ticked cbCheckReject closes the form and connection, and no record is pushed.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
        Else
            ' A single row is only the header, so nothing is available to print.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : cn.Close() : Exit Function
            k = 0
            bln_PrintInvoices = False

            Dim ind As Integer

            ind = 0

            ' Collects column 2 of each MSHFlexGrid2 row ticked in column 1. For example, ticks on
            ' rows 1 and 3 holding "A" and "C" give "A,C".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If invoiceprinted = "" Then
                        invoiceprinted = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                    Else
                        invoiceprinted = invoiceprinted & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                    End If
                    ind = 1
                End If
            Next

            ' When no row is ticked, every row's column-2 value is used instead.
            If ind = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If invoiceprinted = "" Then
                        invoiceprinted = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                    Else
                        invoiceprinted = invoiceprinted & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2)
                    End If
                Next

            End If


            ' An empty list, as with a grid holding only its header, stops the report.
            If invoiceprinted = "" Then

                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If

            ' Row 2 is checked before row 3, so k is 1 when both are ticked. If neither is ticked,
            ' k stays 0.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                k = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                k = 2
            End If
            If SK_FrmCusparty.Check1.Checked = True Then

                bln_PrintInvoices = True

            End If

            ' Both branches push the same seven-slot record: a title with "|PMS|5", the form,
            ' connection string, k, the list and both dates as strings. The branches differ only
            ' in which printing routine runs afterwards.
            If bln_PrintInvoices = False Then
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Additional Report->Invoice Print Report|PMS|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = k
                DispRecord(DispStack, 4) = invoiceprinted
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)

                as_invoiceprintingreport_WithoutGrouping_200911(myform, constring, k, invoiceprinted)

            Else
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Additional Report->Invoice Print Report|PMS|" & 5
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = k
                DispRecord(DispStack, 4) = invoiceprinted
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)

                as_invoiceprintingreport_WithGrouping_200911(myform, constring, k, invoiceprinted)


            End If

            SK_FrmCusparty.Close()

            ' The connection is closed only if still open, since no earlier step on this path has
            ' closed it.
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
                cn.Close()
            End If

            myform = Nothing
            ' Clearing retval11 first stops keys from a previous call clashing with the "1" and
            ' "2" entries the caller reads.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return (retval11)
        End If
    End Function
End Class
