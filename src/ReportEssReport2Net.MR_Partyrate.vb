Imports ADODB
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Fills myform's three-column grid with each selected party's header rows followed by its
    ''' rated products. pcCode and pdCode are pasted unquoted into SQL IN lists, so each must be a
    ''' comma-separated list of codes such as "12,15,40".
    ''' </summary>
    Public Sub MR_Partyrate(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                            ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcCode As String, ByVal pdCode As String, ByVal LoginOperator As String, _
                            Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' With Resume Next, a statement that raises an error is skipped and the next one runs, so
        ' grid or field failures never stop the listing.
        On Error Resume Next
        Dim gstrLocalLetter As String
        Dim clserr As New clsPmsErrorLog
        Dim cnReport As New ADODB.Connection
        cnReport.Open(constring)
        Dim aryParamValues() As String
        Dim ctr, orow, ocol, TOTCTR As Integer
        Dim StrSQL, PrCode, prRNAME, PrAssortName, pRINT_ADD, PRINT_DED, StrQty, myName As String
        Dim TBRAND, PQR_AMT, PQDs, pQty As Double
        Dim strTitle, strCaption As String
        Dim MpcodeInfo, PAssCode30 As String
        Dim lngRecords As Long
        Dim lngCurrRec As Long
        Dim lngReturn As Integer
        Dim tx, pty_names As String
        Dim pDate As Date
        Dim rsProc As New ADODB.Recordset
        Dim prevpno As String
        Dim slno As Integer
        Dim PSrno As Integer

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Product Listing, Party Wise Product Rate ||"
        myform.Label3.Text = " PARTY WISE PRODUCT RATE REPORT "
        myform.Show()
        myform.MSHFlexGrid1.Clear()
        ' Row 0 is the fixed header row. Rows reaches 3 before the loop and writing starts at row
        ' 2, which leaves row 1 as a blank spacer.
        myform.MSHFlexGrid1.set_Cols(3)
        myform.MSHFlexGrid1.Rows = 2
        myform.mshflexgrid1.fixedrows = 1
        ocol = 0

        myform.MSHFlexGrid1.set_TextMatrix(0, ocol, "PNO1")
        myform.MSHFlexGrid1.set_ColWidth(ocol, 800)
        ' Alignment 1 is left-centre and 7 (used for RATE) is right-centre, so amounts line up on
        ' the right.
        myform.MSHFlexGrid1.set_ColAlignment(ocol, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(ocol, 1)
        ocol = ocol + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, ocol, "PARTY[PCODE] ADDRESS / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(ocol, 4000)
        myform.MSHFlexGrid1.set_ColAlignment(ocol, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(ocol, 1)
        ocol = ocol + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, ocol, "RATE")
        myform.MSHFlexGrid1.set_ColWidth(ocol, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(ocol, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ocol, 7)
        ocol = ocol + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        Dim prevpcode As String = 0
        ' orow always points at the next empty row. The grid is kept one row longer than orow so
        ' that row already exists when it is written.
        orow = 2
        ocol = 0

        ' Ordering by party name first keeps all of a party's products together. The header logic
        ' below needs this, because it prints a header only when the party changes from the
        ' previous row.
        StrSQL = "Select party.pcode,party.pname,party.address1,party.city,party.prefby,product.pno1,product.pname as product,partydetailrate.rate from (partydetailrate left join party on partydetailrate.pcode=party.pcode)left join product on partydetailrate.product=product.pno1 where party.pcode in(" & pcCode & ") and product.pno1 in(" & pdCode & ")  order by party.pname,product.pname "
        rsProc = Nothing
        rsProc = New ADODB.Recordset
        ' A static cursor is used so RecordCount and AbsolutePosition return real values; the
        ' progress handling depends on that position.
        rsProc.Open(StrSQL, cnReport, ADODB.CursorTypeEnum.adOpenStatic)
        If rsProc.RecordCount > 0 Then rsProc.MoveFirst()
        Dim ky As String = ""
        Dim prevky As String = ""
        Dim pbal, prij, bprd As Double
        pbal = 0 : prij = 0 : bprd = 0
        Dim pQnos As String
        While Not rsProc.EOF

            TOTCTR = rsProc.AbsolutePosition
            lngCurrRec = TOTCTR
            strTitle = " Party Wise Product Rate Listing "
            ' The progress window opens on the first record. On later records, a True result from
            ' pmsProcessStatus cancels the report: everything is closed and the sub exits before
            ' the user log is written.
            If Val(lngCurrRec) = 1 Then
                lngReturn = pmsSetProcess("Please Wait !!! Preparing Report.....", strTitle)
            Else
                If pmsProcessStatus(lngReturn, "") = False Then
                Else
                    rsProc.Close()
                    cnReport.Close()
                    Call pmsCloseProcess(lngReturn)
                    Exit Sub
                End If
            End If
            strCaption = "Gathering Information....."
            ocol = 0

            ' The key joins name and code, so two parties with the same name but different codes
            ' still get separate headers. The comparison ignores case.
            tx = rsProc.Fields("pname").Value & " and " & rsProc.Fields("pcode").Value
            If UCase(tx) <> UCase(prevky) Then
                ' CellBackColor colours the current cell, so Row and Col must be set before each
                ' yellow header line.
                myform.MSHFlexGrid1.Row = orow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(orow, 1, rsProc.Fields("pname").Value & " [" & rsProc.Fields("pcode").Value & "]")
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                orow = orow + 1
                myform.MSHFlexGrid1.Row = orow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(orow, 1, "ADD : " & rsProc.Fields("address1").Value)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                orow = orow + 1

                ' The third header line depends on the data. With a non-empty prefby and a
                ' non-null city it reads "REF BY : x, CITY : y". With only prefby it reads "REF BY
                ' : x", with only city it reads "CITY : y", and with neither no line is added. An
                ' empty-string city still prints.
                If IsDBNull(rsProc.Fields("prefby").Value) = False And rsProc.Fields("prefby").Value.ToString <> "" And IsDBNull(rsProc.Fields("city").Value) = False Then
                    myform.MSHFlexGrid1.Row = orow
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(orow, 1, "REF BY : " & rsProc.Fields("prefby").Value & ", CITY : " & rsProc.Fields("city").Value)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    orow = orow + 1
                Else
                    If IsDBNull(rsProc.Fields("prefby").Value) = False And rsProc.Fields("prefby").Value.ToString <> "" Then
                        myform.MSHFlexGrid1.Row = orow
                        myform.MSHFlexGrid1.Col = 1
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(orow, 1, "REF BY : " & rsProc.Fields("prefby").Value)
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        orow = orow + 1
                    Else
                        If IsDBNull(rsProc.Fields("city").Value) = False Then
                            myform.MSHFlexGrid1.Row = orow
                            myform.MSHFlexGrid1.Col = 1
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            myform.MSHFlexGrid1.set_TextMatrix(orow, 1, "CITY : " & rsProc.Fields("city").Value)
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            orow = orow + 1
                        End If
                    End If
                End If
            End If

            ' prevky is updated only after the header check, so the next record is compared with
            ' this party.
            prevky = rsProc.Fields("pname").Value & " and " & rsProc.Fields("pcode").Value
            myform.MSHFlexGrid1.set_TextMatrix(orow, ocol, rsProc.Fields("pno1").Value)
            ocol = ocol + 1
            myform.MSHFlexGrid1.set_TextMatrix(orow, ocol, rsProc.Fields("product").Value)
            ocol = ocol + 1
            ' The format always shows two decimals, for example 12.5 becomes "12.50" and 1234
            ' becomes "1234.00".
            myform.MSHFlexGrid1.set_TextMatrix(orow, ocol, Format(rsProc.Fields("rate").Value, "########0.00"))
            ocol = ocol + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            orow = orow + 1

            bprd = bprd + 1
            rsProc.MoveNext()
        End While

        ' State 1 means the recordset is open. A cancelled run never reaches this point because it
        ' has already closed the recordset.
        If Not IsNothing(rsProc) Then
            If rsProc.State = 1 Then
                rsProc.Close()
            End If
            rsProc = Nothing
        End If

        ' The audit entry records the window title and at most the first 200 characters of the
        ' report label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' The progress window opened for the first record is closed here. This runs even when
        ' there were no rows, in which case lngReturn is still 0.
        Call pmsCloseProcess(lngReturn)
        cnReport.Close()
        rsProc = Nothing
        GC.Collect()
    End Sub
End Class
