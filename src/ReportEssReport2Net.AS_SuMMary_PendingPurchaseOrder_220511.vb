' Fills a form's grid with one row per party that has company orders in a date range: company
' name, city, ordered amount, received amount and their difference, then a highlighted totals row.
' The ordered amount comes from a grouped query on companyorder, and the received amount from
' AS_GetRequiredAmtForCompany_220511 for "purchase", plus "transferin" when includeTin is set. The
' two helper functions each return one summed value from purchase or transfer-in detail rows for a
' product and party, and one of them also filters by batch. Each routine opens and closes its own
' connection from the passed string. The helpers take their date range from the class-level
' ReportFromDate and EndDate, not from any parameter.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class ReportEssReport2Net

    Private Sub AS_SuMMary_PendingPurchaseOrder_220511(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal cCode As String, Optional ByVal includeTin As Boolean = False, Optional ByVal SearchOn As String = "sdate", Optional ByVal LoginOperator As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' With On Error Resume Next, a failing statement is skipped and the next one runs, so a
        ' failed query or field read leaves the grid or a total short instead of stopping the
        ' report.
        On Error Resume Next
        Dim clog As New clsPmsErrorLog

        Dim cn As New Connection
        cn.Open(constring)

        Dim r As Long
        Dim GPrd As Double
        Dim GRec As Double
        Dim GPnd As Double

        Dim Pbarid As Integer
        Dim RecPos As Integer
        Dim FrmCaption As String
        Dim Strsql As String
        Dim counter As Long

        Dim GLBtot1 As Double
        Dim GLBtot2 As Double
        Dim GLBtot3 As Double

        Dim rsTmp As New Recordset

        ' A zero LetterFormat shows the form. Any other value fills the grid on a hidden form.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Label3.Text = "Pending Purchase Order (SuMMary)  From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "Pending Purcahse Order Report [SuMMary]"

        Dim StatusMsg As String
        Dim srow As Long

        With myform
            With .MSHFlexGrid1

                ' Setting Rows to 1 drops the data rows of any earlier run and keeps only the
                ' header row that is filled next.
                .Rows = 1
                .set_Cols(5)

                .set_TextMatrix(0, 0, "COMPANY NAME")
                ' Alignment 1 is used for the two text columns and 7 for the three amount columns.
                .set_ColAlignment(0, 1)
                .set_ColAlignmentFixed(0, 1)
                .set_ColWidth(0, 2500)

                .set_TextMatrix(0, 1, "CITY")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)
                .set_ColWidth(1, 1500)

                .set_TextMatrix(0, 2, "ORD AMT")
                .set_ColAlignment(2, 7)
                .set_ColAlignmentFixed(2, 7)
                .set_ColWidth(2, 1500)

                .set_TextMatrix(0, 3, "REC AMT")
                .set_ColAlignment(3, 7)
                .set_ColAlignmentFixed(3, 7)
                .set_ColWidth(3, 1500)

                .set_TextMatrix(0, 4, "PEND AMT")
                .set_ColAlignment(4, 7)
                .set_ColAlignmentFixed(4, 7)
                .set_ColWidth(4, 1500)

                ' Only numeric pieces of the comma-separated cCode reach the IN list, trimmed. For
                ' example, "12, 7,x" becomes "12,7".
                Dim safeCodes As String = ""
                For Each codePart As String In Split(cCode, ",")
                    If IsNumeric(codePart) Then
                        If safeCodes <> "" Then safeCodes = safeCodes & ","
                        safeCodes = safeCodes & Trim(codePart)
                    End If
                Next

                ' The backslash in MM\/dd\/yyyy makes each slash literal, so the #...# date
                ' literals stay month-first whatever the machine's date separator. The LEFT JOIN
                ' keeps orders whose pcode has no party row, and these arrive with a null pname.
                Strsql = "SELECT party.pname, companyorder.pcode, party.city, SUM(companyorder.total) AS OrdAmt " & _
                    "FROM companyorder LEFT JOIN party ON companyorder.pcode = party.pcode where companyorder.[date] between #" & Format(cdt1, "MM\/dd\/yyyy") & _
                    "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and companyorder.pcode in (" & safeCodes & ") " & _
                    "GROUP BY party.pname, companyorder.pcode, party.city order by party.pname"

                ' The recordset is closed if open and then replaced by a new one before the query
                ' is opened on it.
                If rsTmp.State = ObjectStateEnum.adStateOpen Then rsTmp.Close()
                rsTmp = Nothing
                rsTmp = New Recordset
                rsTmp.Open(Strsql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                Dim CNAME As String = ""

                r = 0
                GPrd = 0
                GRec = 0
                GPnd = 0
                counter = 0

                GLBtot1 = 0
                GLBtot2 = 0
                GLBtot3 = 0

                ' A static cursor gives a usable RecordCount, so an empty result skips the loop
                ' and leaves counter at 0.
                If rsTmp.RecordCount > 0 Then
                    Do While Not rsTmp.EOF

                        RecPos = CInt(rsTmp.AbsolutePosition)
                        srow = RecPos

                        FrmCaption = "Pending Purchase Order (SuMMary) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        ' AbsolutePosition starts at 1. The first row opens the progress window
                        ' and later rows poll it. A True result closes the recordset, the
                        ' connection and the progress window and ends the report, with no
                        ' totals row and no log entry.
                        If Val(srow) = 1 Then
                            Pbarid = pmsSetProcess("Please Wait !!! Preparing Report.....", FrmCaption)
                        Else
                            If pmsProcessStatus(Pbarid, "") = True Then
                                rsTmp.Close()
                                cn.Close()
                                pmsCloseProcess((Pbarid))
                                Exit Sub
                            End If
                        End If

                        StatusMsg = "Gathering Information....."

                        .Rows = .Rows + 1

                        ' A null party name, as from an order with no matching party, is shown as
                        ' "BLANK". A null city is shown as empty.
                        .set_TextMatrix(.Rows - 1, 0, IIf(IsDBNull(rsTmp.Fields("pname").Value) = True, "BLANK", rsTmp.Fields("pname").Value))
                        .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rsTmp.Fields("city").Value) = True, "", rsTmp.Fields("city").Value))
                        .set_TextMatrix(.Rows - 1, 2, Format(rsTmp.Fields("ordamt").Value, "#0.00"))
                        GPrd = GPrd + rsTmp.Fields("ordamt").Value

                        GLBtot1 = GLBtot1 + rsTmp.Fields("ordamt").Value

                        Dim lcltotPurchaseAmount As Double = 0
                        ' The received amount is looked up per party code, so each grid row costs
                        ' one or two further lookups after the main query.
                        lcltotPurchaseAmount = AS_GetRequiredAmtForCompany_220511(rsTmp.Fields("pcode").Value, "purchase", SearchOn, constring)
                        If includeTin = True Then
                            lcltotPurchaseAmount += AS_GetRequiredAmtForCompany_220511(rsTmp.Fields("pcode").Value, "transferin", SearchOn, constring)
                        End If
                        .set_TextMatrix(.Rows - 1, 3, Format(lcltotPurchaseAmount, "#0.00"))
                        GRec = GRec + lcltotPurchaseAmount
                        GLBtot2 = GLBtot2 + lcltotPurchaseAmount

                        Dim lngPendingamt As Double = 0
                        ' Pending is computed from the two formatted cells, so it uses the values
                        ' already rounded to two decimals. For example, 1234.567 ordered shows as
                        ' 1234.57, and with 1000 received the pending amount is 234.57.
                        lngPendingamt = Val(.get_TextMatrix(.Rows - 1, 2)) - Val(.get_TextMatrix(.Rows - 1, 3))
                        .set_TextMatrix(.Rows - 1, 4, Format(lngPendingamt, "#0.00"))
                        GPnd = GPnd + lngPendingamt
                        GLBtot3 = GLBtot3 + lngPendingamt

                        counter = counter + 1
                        rsTmp.MoveNext()
                    Loop
                End If

                ' The totals row is added only when two or more parties were listed. Adding three
                ' rows puts the totals on the middle one, with a blank row above and below. For
                ' example, 4 data rows take Rows from 5 to 8, and the totals go on row 6.
                If counter > 1 Then
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & counter)
                    .set_TextMatrix(.Rows - 2, 2, Format(GLBtot1, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 3, Format(GLBtot2, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 4, Format(GLBtot3, "#0.00"))

                    ' CellBackColor and CellFontBold apply to the current Row and Col, so each of
                    ' the four totals cells is selected in turn before it is styled.
                    .Row = .Rows - 2

                    .Col = 0
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True

                    .Col = 2
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True

                    .Col = 3
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True

                    .Col = 4
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True
                End If

                ' The cursor is returned to the first data row, and the header is kept fixed when
                ' scrolling.
                .Col = 0
                .Row = 1
                .FixedRows = 1
            End With

            ' The log entry uses the form caption and at most the first 200 characters of the
            ' heading label.
            WriteUserlog((myform.Text), Mid((myform.Label3.Text), 1, 200), constring, LoginOperator)

            pmsCloseProcess((Pbarid))
        End With

        cn.Close()
        rsTmp = Nothing
        ' A collection is forced after the ADO objects are released.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns the value of the SQL expression SumFld, aliased RetVal, for one product code and
    ''' party code. It reads purchase or transfer-in detail rows, depending on Tblname, over the
    ''' class-level ReportFromDate to EndDate range, with DateFld naming the header date column.
    ''' Grouping by product yields at most one row. No rows gives 0. Any other Tblname leaves lsql
    ''' unset, the Open fails, and the function returns 0.
    ''' </summary>
    Public Function AS_GetDataFromPurchaseTIN_220511(ByVal PrdCode As Long, ByVal cCode As Long, ByVal Tblname As String, ByVal SumFld As String, ByVal DateFld As String, ByVal constring As String) As Double
        On Error Resume Next

        Dim clog As New clsPmsErrorLog
        Dim cn As New Connection
        cn.Open(constring)
        Dim lsql As String
        Dim ival As Integer
        Dim retval As Double = 0.0
        Dim purchasedetail As String = ""

        Dim rstemp As New Recordset
        If Tblname = "purchasedetail" Then
            ' SumFld and DateFld are placed into the SQL as given, so they must be valid
            ' expressions and column names for these tables.
            lsql = "SELECT  " & SumFld & " AS RetVal, purchasedetail.pno1 " & _
                   "FROM  (purchase LEFT OUTER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) " & _
                   "WHERE (purchasedetail.pno1 = " & PrdCode & ") AND (purchase.pcode = " & cCode & ") AND  " & _
                   "(purchase." & DateFld & " BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & _
                   "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#) " & _
                   "GROUP BY purchasedetail.pno1"
        ElseIf Tblname = "transferindetail" Then
            If PrdCode = 238 Then
                ival = ival
            End If
            lsql = "SELECT  " & SumFld & " AS RetVal, transferindetail.pno1 " & _
                   "FROM  (transferin LEFT OUTER JOIN transferindetail ON transferin.sno = transferindetail.sno) " & _
                   "WHERE (transferindetail.pno1 = " & PrdCode & ") AND (transferin.pcode = " & cCode & ") AND  " & _
                   "(transferin." & DateFld & " BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & _
                   "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#) " & _
                   "GROUP BY transferindetail.pno1"
        End If
        rstemp.Open(lsql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rstemp.RecordCount > 0 Then
            ' Only the first field, the RetVal expression, is read. A null there fails CDbl and is
            ' skipped, leaving the result at 0.
            retval = CDbl(rstemp.Fields(0).Value)
        End If
        rstemp.Close()
        ' The connection is closed only if it opened, so a failed Open does not raise a second
        ' error here.
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cn.Close()
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Works like AS_GetDataFromPurchaseTIN_220511 and also matches the detail rows' batchno. It
    ''' joins stock on product and batch so that SumFld can refer to stock columns. Grouping by
    ''' product and batch yields at most one row, and no match returns 0.
    ''' </summary>
    Public Function AS_GetDataFromPurchaseTIN_withbat(ByVal PrdCode As Long, ByVal btcno As String, ByVal cCode As Long, ByVal Tblname As String, ByVal SumFld As String, ByVal DateFld As String, ByVal constring As String) As Double
        On Error Resume Next
        Dim clog As New clsPmsErrorLog

        Dim cn As New Connection
        cn.Open(constring)
        Dim lsql As String
        Dim ival As Integer
        Dim retval As Double = 0.0
        Dim purchasedetail As String = ""

        Dim rstemp As New Recordset

        If Tblname = "purchasedetail" Then
            ' Single quotes in the batch number are doubled before it goes inside the SQL string
            ' literal. For example, B'12 becomes 'B''12'.
            lsql = "SELECT  " & SumFld & " AS RetVal, purchasedetail.pno1,purchasedetail.batchno " & _
                   "FROM  (purchase LEFT OUTER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) left join stock on  purchasedetail.pno1=stock.pno1 and purchasedetail.batchno=stock.batchno  " & _
                   "WHERE (purchasedetail.pno1 = " & PrdCode & ") AND (purchasedetail.batchno = '" & Replace(btcno, "'", "''") & "') AND (purchase.pcode = " & cCode & ") AND  " & _
                   "(purchase." & DateFld & " BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & _
                   "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#) " & _
                   "GROUP BY purchasedetail.pno1,purchasedetail.batchno"
        ElseIf Tblname = "transferindetail" Then
            If PrdCode = 238 Then
                ival = ival
            End If

            lsql = "SELECT  " & SumFld & " AS RetVal, transferindetail.pno1,transferindetail.batchno " & _
                  "FROM  (transferin LEFT OUTER JOIN transferindetail ON transferin.sno = transferindetail.sno) left join stock on  transferindetail.pno1=stock.pno1 and transferindetail.batchno=stock.batchno  " & _
                  "WHERE (transferindetail.pno1 = " & PrdCode & ") AND (transferindetail.batchno = '" & Replace(btcno, "'", "''") & "') AND (transferin.pcode = " & cCode & ") AND  " & _
                  "(transferin." & DateFld & " BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & _
                  "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#) " & _
                  "GROUP BY transferindetail.pno1,transferindetail.batchno"

        End If
        ' A fresh recordset is created before opening, replacing the one made at declaration.
        rstemp = Nothing
        rstemp = New ADODB.Recordset

        rstemp.Open(lsql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rstemp.RecordCount > 0 Then
            retval = CDbl(rstemp.Fields(0).Value)
        End If
        rstemp.Close()
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cn.Close()
        End If

        ' The result is assigned through the function name, so retval is returned, including its
        ' default of 0 when no row matched.
        If Not IsDBNull(AS_GetDataFromPurchaseTIN_withbat) Then
            AS_GetDataFromPurchaseTIN_withbat = retval
        End If
    End Function

End Class
