' Prepares the purchase and transfer-in report, then hands off to
' SK_PartyPurchTranSferInReport_g220318 to produce it. It first settles the date range from the
' given dates, the company year bounds or a date dialog. It then shows a selection form with the
' two categories and reads the user's ticks into a category word and a title. The shared fields
' ReportFromDate, EndDate and YearFromDate carry the range between these steps. Each early exit
' closes the connection first.
Partial Public Class ReportEssReport2Net

    Public Sub SK_PartyPurchTranSferInReport_Main_g220318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,) _
                     , ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped rather than stopping the method, so the later date and
        ' grid checks decide whether it goes on.
        On Error Resume Next
        Dim cnt As New ADODB.Connection

        Dim IsTrue As String
        Dim ik As Integer
        Dim st1 As String
        Dim fdt As String
        Dim tdt As String
        Dim cusparty As String = ""
        Dim custype As String
        Dim customer As String
        Dim brokerid As String
        Dim myfrm As String
        Dim status As String
        Dim sql As String
        Dim tpercent As Double
        Dim maxlocation As Integer
        Dim i As Integer
        Dim j As Integer
        cnt.Open(constring)
        ' The output grid is emptied to zero rows and columns before any input is gathered.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        With myform

            ReportFromDate = cddt1
            EndDate = cddt2
            ' The company table is read only in this branch, and its year bounds replace the range
            ' only when a date is missing.
            If UseReportDateUniv = False Then

                Dim rs As New ADODB.Recordset
                st1 = "SELECT yearfrom, yearto,prefix From company"
                rs.Open(st1, cnt, ADODB.CursorTypeEnum.adOpenStatic)
                ' Comparing a Date to "12:00:00 AM" is true for a value with only the default
                ' midnight time, which is how an unset date reads.
                If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                    ReportFromDate = rs.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                    EndDate = rs.Fields("yearto").Value
                    ReportFromDate.AddDays(1)
                    YearFromDate = rs.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                Else
                    ReportFromDate = cddt1
                    EndDate = cddt2
                End If
                rs.Close()


                ' In this branch the date dialog is called even when valid dates were passed in.
                Sk_CallDateDialog(constring, 0)

            Else

                ' In the other branch the dialog is called only when a date is missing or unset.
                If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                    Sk_CallDateDialog(constring, 0)
                End If

            End If

            ' The backslash keeps the slash literal whatever the locale, so 5 March 2022 becomes
            ' "03/05/2022".
            fdt = Format(ReportFromDate, "MM\/dd\/yyyy")

            tdt = Format(EndDate, "MM\/dd\/yyyy")

            ' cddt1 and cddt2 are ByVal, so these writes change only the local copies.
            cddt1 = ReportFromDate
            cddt2 = EndDate
            If IsDate(ReportFromDate) = False Then
                If cnt.State = ADODB.ObjectStateEnum.adStateOpen Then cnt.Close()
                Exit Sub
            End If

            If IsDate(EndDate) = False Then
                If cnt.State = ADODB.ObjectStateEnum.adStateOpen Then cnt.Close()
                Exit Sub
            End If

            Dim cusparty1 As String
            ' The selection form is loaded with the two categories named here.
            cusparty1 = "Purchase,TransferIn"
            Dim cuspartyFilter As String
            cuspartyFilter = "3600"
            Dim cusparty2 As String
            cusparty2 = "1"


            Call Sk_LoadCusparty(cusparty1, 1, "", cuspartyFilter, cusparty2, 1, cnt, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            ' A ticked reject box on the selection form ends the report.
            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then

                If cnt.State = ADODB.ObjectStateEnum.adStateOpen Then cnt.Close()
                Exit Sub

            End If


            ' A grid with just one row has no category rows to choose from.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                If cnt.State = ADODB.ObjectStateEnum.adStateOpen Then cnt.Close()
                Exit Sub
            End If
            ' status counts the rows whose column 1 reads 1, meaning ticked.
            status = "0"
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1)) = 1 Then
                    status = Val(status) + 1
                End If
            Next i
            ' Row 1 maps to Purchase and row 2 to TransferIn; for example, row 1 = 1 and row 2 = 0
            ' gives "Purchase". If only other rows are ticked, cusparty stays empty and the title
            ' is unchanged.
            If status > 0 Then
                If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
                    If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
                        cusparty = "Both"
                        .Label3.Text = "PURCHASE AND TRANSFER IN DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")
                    Else
                        cusparty = "Purchase"
                        .Label3.Text = "PURCHASE DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")
                    End If
                Else
                    If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
                        If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
                            cusparty = "Both"
                            .Label3.Text = "PURCHASE AND TRANSFER IN DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")
                        Else
                            cusparty = "TransferIn"
                            .Label3.Text = "TRANSFER IN DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")
                        End If
                    End If
                End If
            Else
                ' Nothing ticked is treated the same as both ticked.
                cusparty = "Both"
                .Label3.Text = "PURCHASE AND TRANSFER IN DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")

            End If
        End With
        ' State 1 is adStateOpen, so the connection is closed before the report routine, which
        ' gets only the connection string.
        If cnt.State = 1 Then cnt.Close()
        ' Both the Date fields and the month-first strings are passed on, with the chosen category
        ' and the operator.
        Call SK_PartyPurchTranSferInReport_g220318(myform, constring, ReportFromDate, EndDate, fdt, tdt, cusparty, LoginOperator)

    End Sub

End Class
