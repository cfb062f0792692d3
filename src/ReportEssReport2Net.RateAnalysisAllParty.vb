' Builds a party rate list: for the parties passed in, it finds each product's most recent sale
' line with positive quantity, stores one key row per product in temp1, then reads the matching
' sale lines back with display columns and binds them to the form's grid. RateAnalysisAllParty
' drives the run and calls PartyCodeList to turn the caller's party codes into the SQL IN list
' that both queries share. temp1 is emptied before it is filled, so the second query joins only
' against keys written in this run. Both queries must filter on the same party list and quantity
' condition for the join to line up.
Partial Public Class ReportEssReport2Net

    Public Sub RateAnalysisAllParty(ByVal myform As Object, ByVal constring As String, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Every runtime error is skipped and execution continues at the next statement, so a
        ' failed query or insert yields a partial or empty grid instead of an exception reaching
        ' the caller.
        On Error Resume Next
        Dim clsErrorLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim sqlstr As String
        Dim TNAME As Double
        Dim BATCHNAME As String
        Dim prgId As Integer
        Dim CompName = New String(11) {}
        Dim SRNO As Integer
        Dim rsAccountTitles As New ADODB.Recordset
        Dim rsExp As New ADODB.Recordset
        Dim NO As String
        Dim ANO As String
        Dim str As String

        ' LetterFormat 0 is the on-screen mode with a visible form and a progress window; any
        ' other value keeps the form hidden and skips the progress window.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, _
        myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| RATE LIST ANALYSIS [PARTY] ||"
        myform.Label3.Text = "Latest Business Rate List [Party] "
        TNAME = CDbl(P_TCOM)
        BATCHNAME = CStr(BatchName(constring))

        SRNO = 1
        Dim str2 As String = ""
        sqlstr = "delete * from temp1"
        cn.Execute(sqlstr)
        NO = ""
        ANO = ""
        ' prgId is set only here, so in the hidden mode it stays 0 when it is later passed to
        ' pmsCloseProcess.
        If LetterFormat = 0 Then
            str = "Latest Business Rate List [Party] From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
            prgId = pmsSetProcess("Please Wait !!! Preparing Report.....", str)
        End If
        sqlstr = "delete * from temp1"
        cn.Execute(sqlstr)
        NO = ""
        ANO = ""
        ' Built once and reused in the second query, so both queries select the same parties.
        Dim partyList As String = PartyCodeList(P_TCOM)
        ' The ordering puts each product code's latest line first: newest invoice date, then
        ' highest invoice number, then highest recpos within that invoice.
        sqlstr = "select  saledetail.pno1 as [NO],product.pname AS [PRODUCT],compp.pname as COMPANY,saledetail.batchno as BATCHNAME,Format(saledetail.rate,'########0.00') as RATE,saledetail.scheme as SCHEME,Format(saledetail.discountper,'########0.00') as [Disc%],saledetail.taxper as [TAX],saledetail.invno as [INV NO],sale.invdate as [INV DATE],party.pname AS PARTY,saledetail.recpos from (((saledetail inner join sale on saledetail.invno=sale.invno) LEFT JOIN party ON party.pcode=sale.pcode)left join product on saledetail.pno1=product.pno1)left join party as compp on compp.pcode=product.company  Where (quantity >0 ) and SALE.PCODE IN (" & partyList & ")  order by product.pname,saledetail.pno1,sale.invdate desc,sale.invno desc,saledetail.recpos desc "

        rsAccountTitles = Nothing
        rsAccountTitles = New ADODB.Recordset
        rsAccountTitles.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenDynamic)
        If rsAccountTitles.RecordCount > 0 Then
            rsAccountTitles.MoveFirst()
        End If
        ' Keeps only the first row of each product code. For example, if product 5 was sold on
        ' invoice 220 dated 10/03 and invoice 180 dated 02/03, the 220 row arrives first and is
        ' inserted; when the 180 row arrives ANO is already 5, so it is skipped.
        Do While Not rsAccountTitles.EOF
            If Not IsDBNull(rsAccountTitles.Fields("INV NO").Value) Then
                NO = rsAccountTitles.Fields("NO").Value
                If Not NO = ANO Then
                    ' Columns map as dlong=product code, ddouble=rate, dstring=batch,
                    ' dstring1=invoice, dstring2=product name, dstring3=scheme, dstring4=tax,
                    ' ddouble1=discount. Text values have single quotes doubled. RATE and Disc%
                    ' arrive as two-decimal text from Format and are written unquoted, so they are
                    ' stored as numbers.
                    sqlstr = "insert into temp1(dlong,ddouble,dstring,dstring1,dstring2,dstring3,dstring4,ddouble1) " & _
                    "values(" & rsAccountTitles.Fields("NO").Value & "," & rsAccountTitles.Fields("RATE").Value & ",'" & Replace(rsAccountTitles.Fields("BATCHNAME").Value & "", "'", "''") & "','" & _
                    Replace(rsAccountTitles.Fields("INV NO").Value & "", "'", "''") & "','" & Replace(rsAccountTitles.Fields("PRODUCT").Value & "", "'", "''") & "','" & Replace(rsAccountTitles.Fields("SCHEME").Value & "", "'", "''") & "','" & _
                    Replace(rsAccountTitles.Fields("TAX").Value & "", "'", "''") & "'," & rsAccountTitles.Fields("Disc%").Value & ")"

                    cn.Execute(sqlstr)

                End If
                ' Updated only on rows that carry an invoice number, so a row without one leaves
                ' the previous product code in place for the next comparison.
                ANO = rsAccountTitles.Fields("NO").Value
            End If
            rsAccountTitles.MoveNext()
        Loop
        ' This joins temp1 back to fetch the display columns. Rate and discount are matched on
        ' their whole part only. For example, a stored 12.35 matches any line rated 12.00 to 12.99
        ' on the same product, invoice, batch, scheme and tax. A Null batch, scheme or tax was
        ' stored as an empty string, so it is read as empty (a tax as 0) here. DISTINCT folds
        ' identical matches into one row.
        sqlstr = "select distinct saledetail.pno1 as [NO],product.pname AS [PRODUCT],compp.pname as COMPANY,saledetail.batchno as BATCHNAME,Format(saledetail.rate,'########0.00') as RATE,saledetail.scheme as SCHEME,Format(saledetail.discountper,'########0.00') as [Disc%],saledetail.taxper as [TAX],saledetail.invno as [INV NO],Format(sale.invdate,'dd/MM/yy') as [INV DATE],party.pname AS PARTY from ((((saledetail inner join sale on saledetail.invno=sale.invno)  LEFT JOIN party ON party.pcode=sale.pcode)left join product on saledetail.pno1=product.pno1)left join party as compp on compp.pcode=product.company)inner join temp1 on (saledetail.pno1=temp1.dlong and saledetail.invno=temp1.dstring1 and iif(isnull(saledetail.batchno),'',saledetail.batchno)=temp1.dstring and int(saledetail.rate)=int(temp1.ddouble) and iif(isnull(saledetail.scheme),'',saledetail.scheme)=temp1.dstring3 and iif(isnull(saledetail.taxper),0,saledetail.taxper)=Val(temp1.dstring4) and int(saledetail.discountper)=int(temp1.ddouble1)) Where (quantity >0 ) and SALE.PCODE IN (" & partyList & ") order by product.pname "
        rsAccountTitles = Nothing
        rsAccountTitles = New ADODB.Recordset
        rsAccountTitles.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenDynamic)
        If rsAccountTitles.RecordCount > 0 Then
            rsAccountTitles.MoveFirst()
        End If
        ' The grid takes the second query's column count, gets two rows more than its record
        ' count, and is then bound to the recordset.
        If Not rsExp Is Nothing Then
            Call myform.MSHFlexGrid1.set_Cols(rsAccountTitles.Fields.Count)
            myform.MSHFlexGrid1.Rows = rsAccountTitles.RecordCount + 2
            myform.MSHFlexGrid1.FixedCols = 0
            myform.MSHFlexGrid1.Recordset = rsAccountTitles
        End If
        ' Inserts a row at position 0, above the bound data; the loop below writes the column
        ' captions into it.
        Call myform.MSHFlexGrid1.AddItem("New Row", 0)

        ' Captions use indexes 1 to 11 and the loop writes each to grid column index minus 1, so
        ' index 0 is unused. The batch caption comes from BatchName rather than a fixed word.
        CompName(1) = "NO"
        CompName(2) = "PRODUCT"
        CompName(3) = "COMPANY"
        CompName(4) = Me.BatchName(constring)
        CompName(5) = "RATE"
        CompName(6) = "SCHEME"
        CompName(7) = "DISC %"
        CompName(8) = "TAX"
        CompName(9) = "INV NO"
        CompName(10) = "INV DATE"
        CompName(11) = "PARTY NAME"

        For SRNO = 1 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, SRNO - 1, CompName(SRNO))
        Next SRNO
        ' Keeps the caption row in place while the data rows scroll.
        myform.MSHFlexGrid1.fixedRows = 1

        ' MSHFlexGrid widths are in twips; product, company and party name get the widest columns.
        Call myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        Call myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        Call myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        Call myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        Call myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        Call myform.MSHFlexGrid1.set_ColWidth(5, 1200)
        Call myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        Call myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        Call myform.MSHFlexGrid1.set_ColWidth(8, 1200)
        Call myform.MSHFlexGrid1.set_ColWidth(9, 1100)
        Call myform.MSHFlexGrid1.set_ColWidth(10, 2500)

        ' Alignment 1 is left-centre and 7 is right-centre; only RATE, SCHEME and DISC % (columns
        ' 4 to 6) are right-aligned, and each pair sets the data cells and the caption cell alike.
        Call myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        Call myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        Call myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        Call myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        Call myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        Call myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        Call myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        Call myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 1)
        Call myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
        Call myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        Call myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        Call myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)

        ' The grid has already taken the rows, so the recordset is closed before logging and
        ' shutdown.
        If Not IsNothing(rsAccountTitles) Then
            If rsAccountTitles.State = ADODB.ObjectStateEnum.adStateOpen Then rsAccountTitles.Close()
            rsAccountTitles = Nothing
        End If

        ' The log entry records the report title and at most the first 200 characters of the
        ' heading label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        Call pmsCloseProcess(prgId)
        cn.Close()
        rsExp = Nothing
        rsAccountTitles = Nothing
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Turns a comma- or space-separated list of party codes into SQL literals. For example, input
    ''' "12, 'A''B', x y" returns "12,'A''B','x y'". An input with no tokens returns an empty
    ''' string.
    ''' </summary>
    Private Function PartyCodeList(ByVal codes As Object) As String
        Dim text As String = CStr(codes) & ""
        Dim items As New System.Collections.Generic.List(Of String)
        Dim i As Integer = 0
        Do While i < text.Length
            Dim c As Char = text(i)
            ' Commas and whitespace between tokens are separators only and produce no item.
            If c = ","c OrElse Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "'"c OrElse c = """"c Then
                Dim sb As New System.Text.StringBuilder
                i += 1
                Do While i < text.Length
                    If text(i) = c Then
                        ' A doubled quote inside a quoted token stands for one literal quote
                        ' character, as in SQL.
                        If i + 1 < text.Length AndAlso text(i + 1) = c Then
                            sb.Append(c)
                            i += 2
                        Else
                            i += 1
                            Exit Do
                        End If
                    Else
                        sb.Append(text(i))
                        i += 1
                    End If
                Loop
                ' Quoted tokens are always emitted as text literals, even when they contain
                ' digits, with single quotes doubled for SQL.
                items.Add("'" & Replace(sb.ToString(), "'", "''") & "'")
            Else
                ' An unquoted token runs to the next comma, so "x y" stays one token, and it is
                ' trimmed before testing.
                Dim j As Integer = text.IndexOf(","c, i)
                If j < 0 Then j = text.Length
                Dim token As String = text.Substring(i, j - i).Trim()
                Dim num As Decimal
                ' Only an optional leading sign and a decimal point are accepted under the
                ' invariant culture, so "-12.5" goes out bare, while "1e5" and "12 345" go out
                ' quoted as text.
                If Decimal.TryParse(token, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, num) Then
                    items.Add(token)
                Else
                    items.Add("'" & Replace(token, "'", "''") & "'")
                End If
                i = j
            End If
        Loop
        Return String.Join(",", items.ToArray())
    End Function

End Class
