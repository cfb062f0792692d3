' Builds the invoice printing report by opening an ADO connection, clearing the caller's grid,
' fixing the report date range and then asking the user what to include through a selection
' dialog. The date range comes from the arguments, from the company table's year bounds, or from
' the date dialog, and it is stored in the class-level ReportFromDate and EndDate. Ticked voucher
' types from the dialog's second grid are joined into a comma list. A print-status choice sets
' Sls, and a grouping checkbox decides which of the two report builders receives both.
Partial Public Class ReportEssReport2Net
    Sub as_invoiceprintreport_200911_MAIN_g160318(myform As Object, constring As String, UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, a failing statement is skipped and execution carries on, so later
        ' checks and connection closes still run after an error.
        On Error Resume Next
        Dim FromDateText As Object
        Dim EndDateText As Object
        Dim Cnt As Object

        Dim Cn As New ADODB.Connection

        Cn.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""

        Dim DataA1 As String
        Dim Sls As Integer
        Dim Loopflg As Boolean

        ReportFromDate = cddt1
        EndDate = cddt2

        ' When UseReportDateUniv is False, a range that is not a date or equals midnight falls
        ' back to the company table's year bounds, and the date dialog is shown either way.
        ' Otherwise the dialog opens only for such a range.
        If UseReportDateUniv = False Then
            Dim rscom As New ADODB.Recordset

            DataA1 = "SELECT yearfrom, yearto,prefix From company"
            rscom.Open(DataA1, Cn, ADODB.CursorTypeEnum.adOpenStatic)

            If (Not IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then

                ReportFromDate = rscom.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rscom.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                YearFromDate = rscom.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            rscom.Close()

            Sk_CallDateDialog(constring, 0)
        Else
            If (Not IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then
                Call Sk_CallDateDialog(constring, 0)
            End If
        End If

        FromDateText = Format$(ReportFromDate, "MM\/dd\/yyyy")
        EndDateText = Format$(EndDate, "MM\/dd\/yyyy")

        ' cddt1 and cddt2 are ByVal, so this only updates the local copies and the caller's values
        ' are unchanged.
        cddt1 = ReportFromDate
        cddt2 = EndDate

        ' If the range is still not a valid date after the fallbacks and dialog, nothing is
        ' reported.
        If Not IsDate(ReportFromDate) Then Cn.Close() : Exit Sub
        If Not IsDate(EndDate) Then Cn.Close() : Exit Sub

        Dim gnvar As String
        Dim gncaption As String
        Dim gndesc As String
        Dim gndesc1 As String
        Dim stkncdesc As String
        Dim stknumfield As String
        Dim stknumdesc As String
        Dim bankdesc As String
        Dim n As Object
        Dim Selitems1 As String

        ' The pipe-delimited status options fill the dialog's first grid. Rows 2 and 3 of that
        ' grid are read back below to set Sls.
        gnvar = "|SL|PRINTED,NOT PRINTED,ALL"
        gndesc = ""
        gndesc1 = "3600"
        gncaption = "0"
        stkncdesc = "SALE,TOUT,PACKING SLIP,PURCHASE,TIN,SAMPLE,CREDIT NOTE,DEBIT NOTE,MONEY RECEIPT,VOUCHER,JOURNAL,MULTI VOUCHER,PURCHASE CHALLAN,REPLACEMENT IN,REPLACEMENT OUT,QUOTATION,PURCHASE ORDER,SALE ORDER,BREAKAGE,SHORTAGE,SURPLUS,HOLD,RELEASE"
        bankdesc = ""
        stknumdesc = "3600"
        stknumfield = "0"

        Call Sk_LoadCusparty(gnvar, 1, gndesc, gndesc1, gncaption, 2, Cn, 1, "", "Group by Selected Item", stkncdesc, 1, bankdesc, stknumdesc, gncaption, 1, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' The reject checkbox on the dialog acts as a cancel.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

            Cn.Close()
            Exit Sub

        End If

        ' A first grid holding only its header row leaves no option to read.
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then Cn.Close() : Exit Sub

        Sls = 0
        Loopflg = False

        n = 0


        ' A row counts as selected when column 1 holds 1, and its column 2 text is appended. For
        ' example, ticked SALE and CREDIT NOTE rows give "SALE,CREDIT NOTE".
        For Cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1

            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(Cnt), CInt(1)) = 1 Then

                If Selitems1 = "" Then
                    Selitems1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(Cnt), CInt(2))

                Else
                    Selitems1 = Selitems1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(Cnt), CInt(2))

                End If

                n = 1

            End If

        Next

        ' If no row was ticked, every row's column 2 text is used instead.
        If n = 0 Then

            For Cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.rows - 1

                If Selitems1 = "" Then

                    Selitems1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(Cnt), CInt(2))

                Else

                    Selitems1 = Selitems1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(Cnt), CInt(2))

                End If

            Next
        End If


        If Selitems1 = "" Then

            SK_FrmCusparty.Close()
            Cn.Close()
            Exit Sub

        End If


        ' Sls is 1 when row 2 is ticked and 2 when row 3 is ticked, with row 2 taking priority. It
        ' stays 0 when neither is ticked.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then

            Sls = 1

        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then

            Sls = 2

        End If

        If SK_FrmCusparty.Check1.Checked = True Then

            Loopflg = True

        End If

        ' Both builders get the same form, connection string, status and item list. Only Check1
        ' decides which one runs.
        If Loopflg = False Then
            as_invoiceprintingreport_WithoutGrouping_200911_g160318(myform, constring, Sls, Selitems1)
        Else

            ''''with grouping''''

            as_invoiceprintingreport_WithGrouping_200911_g160318(myform, constring, Sls, Selitems1)

        End If


        SK_FrmCusparty.Close()

        ' The state check closes the connection only if it is still open.
        If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then Cn.Close()

        Exit Sub


    End Sub

End Class
