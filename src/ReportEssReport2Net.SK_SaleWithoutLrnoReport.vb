' Fills the grid on a passed-in form with invoices dated within a range whose LR number is null or
' blank. The rows come from Sale, Transferout or both, chosen by P_RTYPE, and a grand total row
' for cases and gross is added at the end. For each row that has a party code, it fetches that
' party's balance as of the invoice date through ReturnBalance and caches it per party and date. A
' progress window is opened on the first record and polled on each later one, and a True poll
' result ends the work early. Finally it writes a user log entry and closes the progress window
' and the connection.
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' myform is late-bound and must expose Show, Text, Label3 and MSHFlexGrid1. cdt1 and cdt2 only
    ''' feed the captions. p_Dt1 and p_Dt2 are pasted between # delimiters in the SQL, so they must
    ''' already be date literals the provider accepts. P_RTYPE 1 reads Sale, 2 reads Transferout and
    ''' 3 reads both; any other value leaves sql empty, so no data rows are produced.
    ''' </summary>
    Public Sub SK_SaleWithoutLrnoReport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Integer, ByVal LoginOperator As String)
        ' Every runtime error falls through to the next statement, so a failed Open, field read or
        ' grid call is silent and the rest of the routine still runs.
        On Error Resume Next
        Dim objclsPmsErrorLog As New clsPmsErrorLog
        Dim integRet As Integer
        Dim ADOCon As New ADODB.Connection
        ADOCon.Open(constring)

        Dim rowcntr As Integer, rowcount As Integer
        Dim ErrMsg As String, Msg As String, sql As String
        Dim vform As String, vcondition As String
        Dim p_invno As String, p_cnno As String, p_type As String, p_cnamt As Double
        Dim tmpcondition As String, vorderby As String, tmpsql As String, tmpsql1 As String
        Dim vParamList As String, ParamTitle As String, rcntr As Integer, Msg1 As Long
        Dim cnt1 As Integer, tmpdt As String, ctr As Integer
        Dim RecordSet As New ADODB.Recordset
        ' Keys are party code and invoice date as "pcode|yyyyMMdd", compared case-insensitively.
        ' The cache lives only for this call, so ReturnBalance runs once per distinct party and
        ' day.
        Dim dctBalances As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)


        ' The condition is constant, so the form is always shown and the Hide branch never runs.
        If 0 = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Not Having LR No Other Report ||"
        myform.Label3.Text = "Bill Wise Report For Not Having LR No From :" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            ' Row 0 holds the headers and row 1 stays blank, so the first data row is appended at
            ' index 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(14)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "INV NO")
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "INV DATE")
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(2, 3000)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "CITY")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "HQtr")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "CHALLAN NO ")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 6, "CH DATE")
            .MSHFlexGrid1.set_ColWidth(6, 1100)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 7, "N CASES")
            .MSHFlexGrid1.set_ColWidth(7, 1100)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 8, "ROAD PERMIT")
            .MSHFlexGrid1.set_ColWidth(8, 2000)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 9, "TRANSPORT")
            .MSHFlexGrid1.set_ColWidth(9, 2000)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 10, "PVT MARK")
            .MSHFlexGrid1.set_ColWidth(10, 2000)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
            .MSHFlexGrid1.set_ColAlignment(10, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 11, "GROSS")
            .MSHFlexGrid1.set_ColWidth(11, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 12, "CUR. BALANCE")
            .MSHFlexGrid1.set_ColWidth(12, 2000)
            .MSHFlexGrid1.set_ColAlignmentFixed(12, 7)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 13, "CONTACT NO")
            .MSHFlexGrid1.set_ColWidth(13, 2000)
            .MSHFlexGrid1.set_ColAlignmentFixed(13, 7)
            .MSHFlexGrid1.set_ColAlignment(13, 7)


            ' The Sale and Transferout queries select the same aliased columns in the same order,
            ' which is what lets P_RTYPE 3 union them. Both use left joins, so an invoice with no
            ' matching party or district still appears, with those columns null.
            If P_RTYPE = 1 Then
                ' An LR number made only of spaces counts as missing, because it is trimmed on
                ' both sides before its length is tested.
                tmpsql = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party ," & _
                               " Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate," & _
                               "Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark," & _
                               "Sale.Gross As Gross,Party.phone1,Party.phone2,Party.phone3,Party.pcode  " & _
                               "From Sale LEFT JOIN (Party LEFT JOIN District On Party.Partydistrict = District.Districtno) On " & _
                               "Sale.Pcode = Party.Pcode Where Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                               "And (Sale.Lrno is Null or len(ltrim(rtrim(Sale.Lrno))) = 0)"

                sql = tmpsql & " Order By Invdate,invno"

            ElseIf P_RTYPE = 2 Then
                tmpsql = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party ," & _
                                " Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases," & _
                                "Transferout.Rdpermit As Rdpermit," & _
                                "Transferout.Transport As Transport,Transferout.Privatemark As Privatemark," & _
                                "Transferout.Gross As Gross,Party.phone1,Party.phone2,Party.phone3,Party.pcode  " & _
                                "From Transferout LEFT JOIN (Party LEFT JOIN District On Party.Partydistrict = District.Districtno) On " & _
                                "Transferout.Pcode = Party.Pcode Where Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                                "And (Transferout.Lrno is Null or len(ltrim(rtrim(Transferout.Lrno))) = 0)"

                sql = tmpsql & " Order By Invdate,invno"
            ElseIf P_RTYPE = 3 Then
                tmpsql = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party ," & _
                               " Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate," & _
                               "Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark," & _
                               "Sale.Gross As Gross,Party.phone1,Party.phone2,Party.phone3,Party.pcode  " & _
                               "From Sale LEFT JOIN (Party LEFT JOIN District On Party.Partydistrict = District.Districtno) On " & _
                               "Sale.Pcode = Party.Pcode Where Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                               "And (Sale.Lrno is Null or len(ltrim(rtrim(Sale.Lrno))) = 0)"

                tmpsql1 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party ," & _
                               " Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases," & _
                               "Transferout.Rdpermit As Rdpermit," & _
                               "Transferout.Transport As Transport,Transferout.Privatemark As Privatemark," & _
                               "Transferout.Gross As Gross,Party.phone1,Party.phone2,Party.phone3,Party.pcode  " & _
                               "From Transferout LEFT JOIN (Party LEFT JOIN District On Party.Partydistrict = District.Districtno) On " & _
                               "Transferout.Pcode = Party.Pcode Where Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                               "And (Transferout.Lrno is Null or len(ltrim(rtrim(Transferout.Lrno))) = 0)"

                ' Union, not Union All, drops rows that are identical in every selected column.
                ' The combined set is ordered only by Invdate, so invoices on the same day come
                ' back in no set order.
                sql = tmpsql & " Union " & tmpsql1 & " Order By Invdate"
            End If

            RecordSet = Nothing
            RecordSet = New ADODB.Recordset

            ' A static cursor is used so that RecordCount gives a real count and AbsolutePosition
            ' gives each row's 1-based position, which the progress logic relies on.
            RecordSet.Open(sql, ADOCon, ADODB.CursorTypeEnum.adOpenStatic)
            rowcount = RecordSet.RecordCount
            If rowcount > 0 Then
                Do While RecordSet.EOF = False
                    rowcntr = RecordSet.AbsolutePosition
                    Msg1 = rowcntr
                    Msg = "Bill Wise Report For Not Having LR No From :" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' The progress window opens on the first record. On later records, a True
                    ' result from pmsProcessStatus closes the recordset, the connection and the
                    ' progress window and leaves the sub, before the totals and the user log.
                    If Val(Msg1) = 1 Then
                        integRet = pmsSetProcess("Please Wait !!! Preparing Report.....", Msg)
                    Else
                        If pmsProcessStatus(integRet, "") = True Then
                            RecordSet.Close()
                            ADOCon.Close()
                            pmsCloseProcess(integRet)
                            Exit Sub
                        End If
                    End If
                    Msg = "Gathering Information....."
                    Dim tmpinvno As String, pajekey As String
                    ' The current row count becomes the index of the new row; for example, with
                    ' Rows at 2 the record goes into row 2 and Rows becomes 3.
                    ctr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = ctr + 1
                    p_invno = RecordSet.Fields("Invno").Value
                    p_type = RecordSet.Fields("Type").Value
                    ' The first column joins type and number with a hyphen, so type "S" with
                    ' invoice 12 shows as "S-12".
                    tmpinvno = p_type & "-" & p_invno
                    .MSHFlexGrid1.set_TextMatrix(ctr, 0, tmpinvno)
                    ' Unlike the other columns, the invoice date has no null check before it is
                    ' formatted.
                    .MSHFlexGrid1.set_TextMatrix(ctr, 1, Format(RecordSet.Fields("Invdate").Value, "dd/MM/yy"))
                    If IsDBNull(RecordSet.Fields("Party").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 2, RecordSet.Fields("Party").Value)
                    If IsDBNull(RecordSet.Fields("City").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 3, RecordSet.Fields("City").Value)
                    If IsDBNull(RecordSet.Fields("HQR").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 4, RecordSet.Fields("HQR").Value)
                    If IsDBNull(RecordSet.Fields("Challanno").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 5, RecordSet.Fields("Challanno").Value)
                    If IsDBNull(RecordSet.Fields("Challandate").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 6, Format(RecordSet.Fields("Challandate").Value, "dd/MM/yy"))
                    If IsDBNull(RecordSet.Fields("nofcases").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 7, RecordSet.Fields("nofcases").Value)
                    ' p_cnno is a String used as a running total of cases: the old total is parsed
                    ' with Val and the cell just written is added. A blank cell adds 0, so totals
                    ' of 3 then 5 give "8".
                    p_cnno = Val(p_cnno) + Val(.MSHFlexGrid1.get_TextMatrix(ctr, 7))
                    If IsDBNull(RecordSet.Fields("rdpermit").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 8, RecordSet.Fields("rdpermit").Value)
                    If IsDBNull(RecordSet.Fields("transport").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 9, RecordSet.Fields("transport").Value)
                    If IsDBNull(RecordSet.Fields("Privatemark").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 10, RecordSet.Fields("Privatemark").Value)
                    ' Gross is written with two decimals and no grouping, for example 1234.5
                    ' becomes "1234.50". Val can read that back at the running total below.
                    If IsDBNull(RecordSet.Fields("gross").Value) = False Then .MSHFlexGrid1.set_TextMatrix(ctr, 11, Format(RecordSet.Fields("gross").Value, "########0.00"))
                    Dim curstock As Double
                    If IsDBNull(RecordSet.Fields("pcode").Value) = False Then
                        ' Party 17 with an invoice on a given day yields the key "17|" followed by
                        ' that day as yyyyMMdd. Several invoices for the same party on the same
                        ' day share one balance lookup.
                        pajekey = CStr(RecordSet.Fields("pcode").Value) & "|" & Format(CDate(RecordSet.Fields("Invdate").Value), "yyyyMMdd")
                        ' On a cache hit TryGetValue fills curstock directly. On a miss the
                        ' balance is fetched and stored, so the next matching key skips the
                        ' database call.
                        If dctBalances.TryGetValue(pajekey, curstock) = False Then
                            curstock = ReturnBalance(CInt(RecordSet.Fields("pcode").Value), CDate(RecordSet.Fields("Invdate").Value), constring)
                            dctBalances.Add(pajekey, curstock)
                        End If
                        ' Rows without a party code skip this block and leave the balance column
                        ' empty.
                        .MSHFlexGrid1.set_TextMatrix(ctr, 12, Format(curstock, "########0.00"))
                    End If
                    .MSHFlexGrid1.set_TextMatrix(ctr, 13, RecordSet.Fields("phone1").Value & "," & RecordSet.Fields("phone2").Value & "," & RecordSet.Fields("phone3").Value)

                    ' The gross total is read back from the formatted cell rather than from the
                    ' field, so a row with null gross adds 0.
                    p_cnamt = Val(p_cnamt) + Val(.MSHFlexGrid1.get_TextMatrix(ctr, 11))
                    rcntr = rcntr + 1
                    RecordSet.MoveNext()
                Loop
                ' A total row is added only when more than one record was processed; a single
                ' invoice gets none. The first Rows increment leaves a blank spacer row, and the
                ' second adds the total row. With three data rows, Rows goes from 5 to 7: the
                ' spacer is row 5 and the total is row 6.
                If Val(rcntr) > 1 Then
                    ctr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = ctr + 1
                    ctr = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = ctr + 1
                    .MSHFlexGrid1.set_TextMatrix(ctr, 0, "GRAND TOTAL : ")
                    ' CellBackColor and CellFontBold act on the current cell, so Row and Col must
                    ' be set again before each cell is styled.
                    .MSHFlexGrid1.Row = ctr
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.set_TextMatrix(ctr, 7, Val(p_cnno))
                    .MSHFlexGrid1.Row = ctr
                    .MSHFlexGrid1.Col = 7
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(ctr, 11, Format(Val(p_cnamt), "########0.00"))
                    .MSHFlexGrid1.Row = ctr
                    .MSHFlexGrid1.Col = 11
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True

                End If


            End If
            If Not IsNothing(RecordSet) Then
                ' State 1 is the ADO open state, so Close is called only on a recordset that
                ' actually opened; an empty P_RTYPE query never opens.
                If RecordSet.State = 1 Then
                    RecordSet.Close()
                End If
                RecordSet = Nothing

            End If
            ' A trailing blank row is always appended. Because Rows starts at 2 and only grows,
            ' the count here is above 1, so FixedRows = 1 freezes the header row and the Else
            ' branch does not run.
            ctr = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = ctr + 1
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1

            End If
            ' The log entry uses the form caption and at most the first 200 characters of the
            ' report title shown in Label3.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(integRet)
        End With
        ' The connection is closed only here or at the early exit. A forced collection then lets
        ' the released ADO recordset and connection wrappers be finalized without waiting for the
        ' next normal collection.
        ADOCon.Close()
        RecordSet = Nothing
        GC.Collect()

    End Sub

End Class
