' Builds an EMI due list on a caller-supplied form by settling a report date range, letting the
' operator choose parties from the emi table, and filling the form's grid with each unpaid
' instalment of those parties whose month falls in the range. The range lives in ReportFromDate
' and EndDate, which are declared outside this method. The party choice is read back from
' SK_FrmCusparty after Sk_LoadCusparty returns. Rows arrive ordered by party and month, and the
' loop relies on that order to emit a heading row per party, one row per instalment, per-party
' subtotals and a closing grand total.
Partial Public Class ReportEssReport2Net
    Public Function MR_EmiDueList_Original(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With this in force, any failing statement, such as a missing field or a late-bound
        ' member the form lacks, is skipped and execution carries on with the next one. A failure
        ' therefore shows up as missing or partial grid content rather than an exception.
        On Error Resume Next
        Dim OBJErr As New clsPmsErrorLog
        Dim CN As New ADODB.Connection
        CN.Open(constring)
        ' myform is late bound, so it must expose MSHFlexGrid1 and Label3. The grid and captions
        ' are blanked first, so nothing from an earlier report stays visible if the method exits
        ' early.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim RsRepOrder As New ADODB.Recordset
        ' ReportFromDate and EndDate are not local, and they hold the range that the checks, the
        ' SQL date literals and the caption below all read.
        ReportFromDate = cddt1 : EndDate = cddt2
        Dim sqlst, fromdate, todate As String
        Dim strHead, strWidth, strHide, strTitle As String
        Dim i, SR As Integer
        Dim sysdate As Date
        If UseReportDateUniv = False Then
            Dim rsDteRange As New ADODB.Recordset
            sqlst = "SELECT yearfrom, yearto,prefix From company"
            rsDteRange.Open(sqlst, CN, ADODB.CursorTypeEnum.adOpenStatic)
            ' Comparing to the string "12:00:00 AM" matches a Date with no date part, which is how
            ' an unset Date prints. Such a date, or an invalid one, makes the company's yearfrom
            ' and yearto replace the range.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rsDteRange.Fields("yearfrom").Value : ReportFromDate.AddDays(-1)
                EndDate = rsDteRange.Fields("yearto").Value : ReportFromDate.AddDays(1)
                sysdate = rsDteRange.Fields("yearfrom").Value : ReportFromDate.AddDays(-1)
            Else : ReportFromDate = cddt1 : EndDate = cddt2
            End If
            rsDteRange.Close()
            ' A date dialog result of 5 ends the report with the connection closed and no grid
            ' output, and both branches use the same exit.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then CN.Close() : Exit Function
        Else
            ' With the universal report date in use, the dialog is shown only when the current
            ' range is invalid or unset.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then CN.Close() : Exit Function
            End If
        End If

        ' The backslashes make the slashes literal, so the text is month/day/year whatever the
        ' regional date separator is, which suits the #...# date literals in the detail query.
        fromdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        todate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate : cddt2 = EndDate
        sqlst = "select partyname,pcode,mobileno from emi"
        strWidth = "4000,800,3500"
        strHide = "1,1,1"
        strHead = "Select Party  "
        strTitle = "Party Selection"
        ' Loads party choices from name, code and mobile number. Afterwards SK_FrmCusparty's
        ' reject checkbox and grid are read to learn what the operator chose.
        Sk_ModCusparty.Sk_LoadCusparty(sqlst, 0, strHead, strWidth, strHide, 1, CN, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strTitle, "", "", False)
        Dim Popup As Integer
        Dim Exclude As Integer
        Dim numstr As String
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            CN.Close()
            Exit Function
        End If
        ' A grid holding only its header row means there are no parties, so there is nothing to
        ' report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then CN.Close() : Exit Function
        ' Column 1 is the tick flag and column 3 the value fed to the pcode filter. Ticked rows
        ' are joined with commas, so values 12 and 15 give "12,15" and later "pcode in(12,15)".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If numstr = "" Then
                    numstr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    numstr = numstr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                Popup = Popup + 1
                Exclude = 5
            End If
        Next i
        ' If nothing was ticked, every listed party is included instead of none.
        If Popup = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If numstr = "" Then
                    numstr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    numstr = numstr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                Exclude = 5
            Next i
        End If
        If numstr = "" Then
            CN.Close()
            Exit Function
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Text = "|| EMI Due List Interest Calculation ||"
        myform.Label3.Text = "EMI Due List From : " & Format(ReportFromDate, "dd/MM/yy") & " To : " & Format(EndDate, "dd/MM/yy")
        myform.Show()
        SR = 0
        myform.MSHFlexGrid1.Clear()
        ' Row 0 is the fixed header, row 1 is left blank, and the first data write goes to row 2,
        ' which is why xaxis starts at 2.
        myform.MSHFlexGrid1.Rows = 3 : myform.MSHFlexGrid1.set_Cols(10) : myform.mshflexgrid1.fixedrows = 1

        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "EMINO")
        myform.MSHFlexGrid1.set_ColWidth(SR, 800)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 1)
        SR = SR + 1
        ' This column is shared: party heading rows and total rows write their labels here, while
        ' instalment rows put the invoice type here.
        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "PARTY / INVTYPE")
        myform.MSHFlexGrid1.set_ColWidth(SR, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 1)
        SR = SR + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(SR, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 1)

        SR = SR + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "MOBILE")
        myform.MSHFlexGrid1.set_ColWidth(SR, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 1)

        SR = SR + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "LOAN AMT")
        myform.MSHFlexGrid1.set_ColWidth(SR, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 7)

        SR = SR + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "INT")
        myform.MSHFlexGrid1.set_ColWidth(SR, 500)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 1)
        SR = SR + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "N.EMI")
        myform.MSHFlexGrid1.set_ColWidth(SR, 800)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 7)
        SR = SR + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "M.NO")
        myform.MSHFlexGrid1.set_ColWidth(SR, 800)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 7)

        SR = SR + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "EMI MONTH")
        myform.MSHFlexGrid1.set_ColWidth(SR, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 1)

        SR = SR + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SR, "EMI AMT")
        myform.MSHFlexGrid1.set_ColWidth(SR, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(SR, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SR, 7)


        ' Only unpaid instalments (paid=0) inside the chosen range are fetched. The order by
        ' partyname is what lets the loop below detect a new party just by comparing names.
        sqlst = "select emidetail.MONTHNO,emidetail.EMIMONTH,emidetail.EMIAMOUNT,emi.* from emi inner join emidetail on emi.emino=emidetail.emino where emi.pcode in(" & numstr & ") and emidetail.paid=0 and  emimonth between # " & fromdate & "# and # " & todate & " # order by partyname,emimonth"
        RsRepOrder = Nothing
        RsRepOrder = New ADODB.Recordset
        RsRepOrder.Open(sqlst, CN, ADODB.CursorTypeEnum.adOpenStatic)
        Dim prevparty As String = ""
        Dim currparty As String = ""
        ' xaxis always points at the row being filled, and after each write the grid grows by one
        ' row and xaxis moves to the new last row. Tracing from Rows=3: the heading goes to row 2,
        ' making xaxis 3 and Rows 4, then the first instalment goes to row 3, making xaxis 4 and
        ' Rows 5.
        Dim xaxis As Integer = 2
        Dim pcount, PartyWiseEmicountTOTAL As Integer
        Dim EmiDueAmt, gtotal As Double
        Dim dueday As Object

        While Not RsRepOrder.EOF
            currparty = RsRepOrder.Fields("partyname").Value
            ' On a party change, the previous party's subtotal row is written only if it had more
            ' than one instalment. Its count is then added to the grand count, and a yellow
            ' heading row with the new party name follows.
            If currparty <> prevparty Then
                If pcount > 1 Then
                    myform.MSHFlexGrid1.Row = xaxis
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(xaxis, 1, "Total " & Val(pcount))
                    myform.MSHFlexGrid1.Row = xaxis
                    myform.MSHFlexGrid1.Col = 9
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(xaxis, 9, Format(EmiDueAmt, "########0.00"))
                    xaxis = myform.MSHFlexGrid1.rows
                    myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                End If
                EmiDueAmt = 0
                PartyWiseEmicountTOTAL = PartyWiseEmicountTOTAL + pcount
                pcount = 0
                myform.MSHFlexGrid1.Row = xaxis
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(xaxis, 1, RsRepOrder.Fields("partyname").Value)
                xaxis = myform.MSHFlexGrid1.rows
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            End If
            prevparty = RsRepOrder.Fields("partyname").Value
            SR = 0
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, RsRepOrder.Fields("emino").Value)
            SR = SR + 1
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, RsRepOrder.Fields("invtype").Value)
            SR = SR + 1
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, RsRepOrder.Fields("invno").Value)
            SR = SR + 1
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, RsRepOrder.Fields("mobileno").Value)
            SR = SR + 1
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, Format(RsRepOrder.Fields("loanamount").Value, "########0.00"))
            SR = SR + 1
            ' Rates whose calculationon is "EMI %" (any letter case) show as a percentage, and any
            ' other value shows the rate as a rupee amount.
            If UCase(RsRepOrder.Fields("calculationon").Value) = UCase("EMI %") Then
                myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, RsRepOrder.Fields("rateofinterest").Value & "%")
                SR = SR + 1
            Else
                myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, "Rs." & RsRepOrder.Fields("rateofinterest").Value)
                SR = SR + 1
            End If
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, RsRepOrder.Fields("noifemi").Value)
            SR = SR + 1
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, RsRepOrder.Fields("monthno").Value)
            SR = SR + 1
            ' The due day of the row's own loan is followed by the instalment month, for example
            ' "5 Mar 24".
            dueday = RsRepOrder.Fields("emiduedateday").Value
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, dueday & " " & Format(CDate(RsRepOrder.Fields("emimonth").Value), "MMM yy"))
            SR = SR + 1
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, SR, Format(RsRepOrder.Fields("emiamount").Value, "########0.00")) : SR = SR + 1
            ' EmiDueAmt is the per-party sum and is reset at each party change, while gtotal keeps
            ' growing across all parties for the final row.
            EmiDueAmt = EmiDueAmt + RsRepOrder.Fields("emiamount").Value
            gtotal = gtotal + RsRepOrder.Fields("emiamount").Value
            pcount = pcount + 1
            xaxis = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            RsRepOrder.MoveNext()
        End While
        ' The last party never meets a name change, so its count and subtotal are settled here
        ' after the loop, again only when it had more than one instalment.
        PartyWiseEmicountTOTAL = PartyWiseEmicountTOTAL + pcount
        If pcount > 1 Then
            myform.MSHFlexGrid1.Row = xaxis
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, 1, "Total : " & Val(pcount))
            myform.MSHFlexGrid1.Row = xaxis
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(xaxis, 9, Format(EmiDueAmt, "########0.00"))
            xaxis = myform.MSHFlexGrid1.rows
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        End If
        ' The grand total row is always written, even when the query returned nothing, in which
        ' case it lands on row 2 with a count of 0 and 0.00. The count is the number of instalment
        ' rows over all parties, summed from each party's pcount.
        myform.MSHFlexGrid1.Row = xaxis
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(xaxis, 1, "G Total : " & Val(PartyWiseEmicountTOTAL))
        myform.MSHFlexGrid1.Row = xaxis
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(xaxis, 9, Format(gtotal, "########0.00"))
        xaxis = myform.MSHFlexGrid1.rows
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        RsRepOrder.Close()
        CN.Close()
    End Function
End Class
