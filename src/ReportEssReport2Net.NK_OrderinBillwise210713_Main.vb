' Builds an order-in report for a chosen date range and set of parties, then returns the display
' history to the caller. The method clears the target form, settles the date range from the
' company year, the caller's dates or a date dialog, and lists parties with orders in that range
' in the SK_FrmCusparty picker. It joins the ticked party codes into a comma list, stores this run
' in DispRecord and hands everything to NK_OrderinBillwise210713. The class fields ReportFromDate,
' EndDate and retval11 carry state between these steps.
Imports System.Collections.Specialized

Partial Public Class ReportEssReport2Net



    Function NK_OrderinBillwise210713_Main(ByVal myform As Object, ByVal constring As String, _
              ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, _
              ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, _
              Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
              Optional ByVal letterformat As Integer = 0) As Object
        'rptmenutree ( for treeview selection on report with report name) WITH ASSOCIATED MENU IN ONE STRING 
        On Error Resume Next
        Dim i As Object

        Dim C As New clsPmsErrorLog

        Dim DBCon As New ADODB.Connection
        ' The connection is opened before any check and is closed before most of the early exits
        ' below.
        DBCon.Open(constring)

      

        ' Empties the grid and captions so nothing from an earlier report shows if the run stops
        ' partway.
        myform.mshflexgrid1.Rows = 0 : myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = "" : myform.text = ""

        ' These are class fields, not locals, so the date dialog and the later formatting both
        ' work on the same pair.
        ReportFromDate = cddt1 : EndDate = cddt2

        Dim Sql As String
        Dim SelectedPCode As String
        Dim qtyOrderby As String
        Dim FDate As String, Tdate As String
        Dim FDate1 As Date
        Dim RecCount As Integer
        Dim XL As Integer

        If UseReportDateUniv = False Then
            Dim rsCompany As ADODB.Recordset
            rsCompany = New ADODB.Recordset
            Sql = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(Sql, DBCon, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that is not valid, or that prints as plain midnight, counts as not supplied,
            ' and the company's yearfrom and yearto are used instead.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = CDate(rsCompany("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(rsCompany("yearto").Value)
                ReportFromDate.AddDays(1)
                FDate1 = CDate(rsCompany("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsCompany.Close()
            ' In this branch the date dialog is always shown, and a return of 5 stops the run.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                DBCon.Close()
                Exit Function
            End If

        Else
            ' With universal report dates, the dialog appears only when a date is missing.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    DBCon.Close()
                    Exit Function
                End If
            End If
        End If
        ' AUTOMATIC PARAMETER INFORMATION
        FDate = Format(ReportFromDate, "MM\/dd\/yyyy") : Tdate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate : cddt2 = EndDate

        '- PARTY ___________________________________________________________________________________________________

        Sql = "SELECT DISTINCT(party.pname),party.pcode FROM (party RIGHT JOIN orderIN ON OrderIn.pcode=party.pcode) WHERE " _
            & " ORDERIN.[DATE] between # " & FDate & "# And # " & Tdate & "# " _
            & " union select 'BLANK' as pname,0 as pcode from orderin order by pname"
        qtyOrderby = "Select Party Wise Report"
        Sk_LoadCusparty(Sql, 0, "PARTY NAME,PCODE", "3000,2000", "1,1", 1, DBCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, qtyOrderby, "", "", False)

        ' When this box is ticked, the connection is closed and control reaches the end of the
        ' function, so Nothing is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            DBCon.Close()
        Else
            XL = 0
            ' A single row means only the header is there and no parties are listed.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                DBCon.Close()
                Exit Function
            End If

            ' Column 1 holds 1 on ticked rows and column 3 holds the pcode; for example, ticking
            ' codes 12 and 40 gives "12,40".
            For i = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1) : With SK_FrmCusparty
                    If CDbl(.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                        If SelectedPCode = "" Then
                            SelectedPCode = .MSHFlexGrid1.TextMatrix(i, 3)
                        Else
                            SelectedPCode = SelectedPCode & "," & .MSHFlexGrid1.TextMatrix(i, 3)
                        End If
                        RecCount = RecCount + 1 : XL = XL + 1
                    End If
                End With
            Next
            ' When no row is ticked, every listed party is used.
            If XL = 0 Then
                For i = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1) : With SK_FrmCusparty
                        If SelectedPCode = "" Then
                            SelectedPCode = .MSHFlexGrid1.TextMatrix(i, 3)
                        Else
                            SelectedPCode = SelectedPCode & "," & .MSHFlexGrid1.TextMatrix(i, 3)
                        End If
                        RecCount = RecCount + 1
                    End With
                Next
            End If
            ' On this single-line If, both the Close and the Exit happen only when the code list
            ' is empty.
            SK_FrmCusparty.Close() : If SelectedPCode = "" Then DBCon.Close() : Exit Function

            '_________________________________________________________________________________________

            'ADD HISTORY
            DispStack = DispStack + 1
            ' Slots 0 to 7 store the caption, the form, the connection string, both date forms and
            ' the codes for this history entry.
            DispRecord(DispStack, 0) = "Godown Transfer Product Wise|PMS|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = FDate
            DispRecord(DispStack, 4) = Tdate
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = SelectedPCode
            If SelectedPCode = "" Then
                Exit Function
            End If
            'END OF DATA ENTRY REPORT DIALOG
            NK_OrderinBillwise210713(myform, constring, FDate, Tdate, ReportFromDate, EndDate, SelectedPCode, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' Cleared first, so it holds only this run's keys "1" and "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)


            DBCon.Close()
            Return retval11
        End If
    End Function

End Class
