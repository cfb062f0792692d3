' Builds a rate-list analysis that shows each product's latest sale line with a positive quantity.
' It first empties the scratch table temp1. It then walks all sale lines, newest first within each
' product, and saves one key row per product number into temp1. A second query joins sale lines
' back against temp1 to fetch full rows, and these are bound to the form's grid. Headers, widths
' and alignments are set next, and finally a user log entry is written and the progress process
' closed.
Partial Public Class ReportEssReport2Net
    Sub RateAnalysisAll(ByVal myform As Object, ByVal constring As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error moves execution to the next statement, so a failed open, query or
        ' insert does not stop the report; later steps run on whatever state is left.
        On Error Resume Next
        Dim pmsEr As clsPmsErrorLog
        pmsEr = New clsPmsErrorLog
        Dim db As New ADODB.Connection
        db.Open(constring)
        Dim ProcID1 As Integer
        Dim mrs As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        ' Colstr is used from index 1 to 11; element 0 stays unused.
        Dim Colstr(11) As String
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| RATE LIST ANALYSIS ||"
        myform.Label3.Text = "Latest Business Rate List Analysis For All "

        Dim k As Integer
        k = 1
        Dim strCode As String = ""
        Dim z, str As String
        ' temp1 must be emptied first because the second query inner-joins on it; rows left from
        ' an earlier run would add extra report lines.
        str = "delete * from temp1"
        db.Execute(str)
        Dim temp, temp1 As String
        temp = ""
        temp1 = ""
        If LetterFormat = 0 Then
            z = "Rate Analysis All"
            ' The progress process is started only in the visible mode; otherwise ProcID1 stays 0,
            ' and that 0 is what pmsCloseProcess receives at the end.
            ProcID1 = pmsSetProcess("Please Wait !!! Preparing Report.....", z)
        End If


        ' Sorting by product name and pno1, then by invoice date, invoice number and recpos
        ' descending, puts each product's latest sale line first in its group, which the loop
        ' below relies on. RATE and Disc% come back as text with two decimals.
        str = "select  saledetail.pno1 as [NO],product.pname AS [PRODUCT],compp.pname as COMPANY,saledetail.batchno as BATCHNAME,Format(saledetail.rate,'########0.00') as RATE,saledetail.scheme as SCHEME,Format(saledetail.discountper,'########0.00') as [Disc%],saledetail.taxper as [TAX],saledetail.invno as [INV NO],sale.invdate as [INV DATE],party.pname AS PARTY,saledetail.recpos from (((saledetail inner join sale on saledetail.invno=sale.invno) LEFT JOIN party ON party.pcode=sale.pcode)left join product on saledetail.pno1=product.pno1)left join party as compp on compp.pcode=product.company  Where (quantity >0 ) " & " order by product.pname,saledetail.pno1,sale.invdate desc,sale.invno desc,saledetail.recpos desc "
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(str, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        ' A row is inserted only when its product number differs from the previous row's, so only
        ' the first (latest) line per product is saved. For example, rows for product 7 dated the
        ' 10th and 5th, then product 9, insert the 10th row of 7 and the first row of 9.
        Do While Not rs.EOF
            ' Rows with a Null invoice number are neither saved nor used to update temp1.
            If Not IsDBNull(rs.Fields("INV NO").Value) Then
                temp = rs.Fields("NO").Value
                If temp <> temp1 Then
                    ' RATE and Disc% are spliced in unquoted as numbers, while text values have
                    ' single quotes doubled.
                    str = "insert into temp1(dlong,ddouble,dstring,dstring1,dstring2,dstring3,dstring4,ddouble1) values(" & rs.Fields("NO").Value & "," & rs.Fields("RATE").Value & ",'" & Replace("" & rs.Fields("BATCHNAME").Value, "'", "''") & "','" & Replace("" & rs.Fields("INV NO").Value, "'", "''") & "','" & Replace("" & rs.Fields("PRODUCT").Value, "'", "''") & "','" & Replace("" & rs.Fields("SCHEME").Value, "'", "''") & "','" & Replace("" & rs.Fields("TAX").Value, "'", "''") & "'," & rs.Fields("Disc%").Value & ")"
                    db.Execute(str)
                End If
                ' temp and temp1 are Strings, so the product-number comparison above is a text
                ' comparison.
                temp1 = rs.Fields("NO").Value
            End If
            rs.MoveNext()
        Loop
        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If
        ' Rate and discount are matched on their integer parts, so a stored rate of 12.345 still
        ' matches its saved 12.35 (both give 12). A Null batch, scheme or tax was saved as an
        ' empty string, so it is read as empty (a tax as 0) here.
        str = "select distinct saledetail.pno1 as [NO],product.pname AS [PRODUCT],compp.pname as COMPANY,saledetail.batchno as BATCHNAME,Format(saledetail.rate,'########0.00') as RATE,saledetail.scheme as SCHEME,Format(saledetail.discountper,'########0.00') as [Disc%],saledetail.taxper as [TAX],saledetail.invno as [INV NO],Format(sale.invdate,'dd/MM/yy') as [INV DATE],party.pname AS PARTY from ((((saledetail inner join sale on saledetail.invno=sale.invno)  LEFT JOIN party ON party.pcode=sale.pcode)left join product on saledetail.pno1=product.pno1)left join party as compp on compp.pcode=product.company)inner join temp1 on (saledetail.pno1=temp1.dlong and saledetail.invno=temp1.dstring1 and iif(isnull(saledetail.batchno),'',saledetail.batchno)=temp1.dstring and int(saledetail.rate)=int(temp1.ddouble) and iif(isnull(saledetail.scheme),'',saledetail.scheme)=temp1.dstring3 and iif(isnull(saledetail.taxper),0,saledetail.taxper)=Val(temp1.dstring4) and int(saledetail.discountper)=int(temp1.ddouble1)) Where (quantity >0 )" & " order by product.pname "

        ' Distinct removes identical rows only. Another line of the same product on the same
        ' invoice with the same batch, integer rate, scheme, tax and integer discount still shows
        ' as a second row.
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(str, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        ' mrs is created at declaration and never replaced, so this branch runs; the grid gets one
        ' column per field and two rows more than the record count.
        If Not mrs Is Nothing Then
            myform.MSHFlexGrid1.set_Cols(rs.Fields.Count)
            myform.MSHFlexGrid1.Rows = rs.RecordCount + 2
            myform.MSHFlexGrid1.Recordset = rs
        End If

        If Not IsNothing(rs) Then
            If rs.State = 1 Then
                rs.Close()
            End If
            rs = Nothing
        End If
        ' Inserting a row at index 0 pushes the bound data down, leaving row 0 free for the
        ' captions written below.
        myform.MSHFlexGrid1.AddItem("New Row", 0)
        Colstr(1) = "NO"
        Colstr(2) = "PRODUCT"
        Colstr(3) = "COMPANY"
        ' The batch column caption comes from BatchName for this connection rather than a fixed
        ' label.
        Colstr(4) = BatchName(constring)
        Colstr(5) = "RATE"
        Colstr(6) = "SCHEME"
        Colstr(7) = "DISC %"
        Colstr(8) = "TAX"
        Colstr(9) = "INV NO"
        Colstr(10) = "INV DATE"
        Colstr(11) = "PARTY NAME"
        k = 1
        ' Colstr(k) goes to grid column k-1, so the 11 captions fill columns 0 to 10 in the order
        ' of the second query's 11 fields.
        For k = 1 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, k - 1, Colstr(k))
        Next
        myform.MSHFlexGrid1.fixedRows = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 1200)
        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1200)
        myform.MSHFlexGrid1.set_ColWidth(9, 1100)
        myform.MSHFlexGrid1.set_ColWidth(10, 2500)
        ' Code 1 left-aligns a column; code 7, used below for rate, scheme, discount and tax,
        ' right-aligns it.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
        ' The log entry records the form caption and at most the first 200 characters of the label
        ' text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(ProcID1)
        ' The connection is closed only after the grid is filled and the log is written, since
        ' both steps above use it.
        db.Close()
        mrs = Nothing
        rs = Nothing
        GC.Collect()


    End Sub


End Class
