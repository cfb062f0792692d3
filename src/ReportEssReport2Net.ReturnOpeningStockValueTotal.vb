' Works out a stock value in money for a date range from an Access database through ADODB. It is
' one part of ReportEssReport2Net. ReturnOpeningStockValueTotal opens its own connection and runs
' one aggregate query per stock movement table. Each sum goes into one of three running totals:
' the opening stock value, the inward movements or the outward movements. The Opy argument picks
' which total, or which combination, is returned, and every return path closes the connection
' first. Every query counts only product numbers present in the product table.
Imports ADODB
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' constring is an ADO connection string, and cdtt1 and cdtt2 bound the movement dates. Opy 2
    ''' returns only the inward total, and Opy 3 returns only the outward total as a negative
    ''' number. Any other Opy returns opening plus inward less outward, where the opening part is
    ''' zero unless Opy is 1. The function has no As clause, so it returns an Object holding a
    ''' Double.
    ''' </summary>
    Function ReturnOpeningStockValueTotal(ByVal constring As String, ByVal cdtt1 As Date, ByVal cdtt2 As Date, Optional ByVal Opy As Integer = 0)
        ' Any statement that raises an error is skipped and the next one runs. A connection or
        ' query that fails therefore leaves that source's total unchanged instead of stopping the
        ' report, and the caller gets no sign of the failure.
        On Error Resume Next
        Dim cl As New clsPmsErrorLog
        Dim Conninv1 As ADODB.Connection
        Dim Rsinv As ADODB.Recordset
        ' temp holds the opening stock value and temp1 the inward sum. tempt holds the outward
        ' sum, which stays negative because each outward source is subtracted from zero.
        Dim temp, temp1, tempt As Double
        Conninv1 = New ADODB.Connection
        ' The connection lives only for this call and is closed before each Return below.
        Conninv1.Open(constring)
        Rsinv = New ADODB.Recordset
        Dim cdt1, cdt2 As Date
        cdt2 = cdtt2
        cdt1 = cdtt1
        temp = 0
        temp1 = 0
        tempt = 0
        ' Opening stock is valued only when Opy is 1. It ignores the date range and values every
        ' prodstockopening row at quantity times purchaserate.
        If Opy = 1 Then
            Rsinv = Nothing
            Rsinv = New ADODB.Recordset
            Rsinv.Open("select sum(quantity*purchaserate) as temp from " & _
                       " prodstockopening where pno1 in (select product.pno1 from " & _
                       " product )", Conninv1, CursorTypeEnum.adOpenStatic)
            ' Access returns a null sum when no rows match, so a null adds nothing. The same test
            ' guards every query below.
            If IsDBNull(Rsinv("Temp").Value) Then
            Else
                ' Format rounds the sum to two decimals as text and CDbl turns it back into a
                ' number, so 1234.567 becomes 1234.57. Every source below is rounded the same way
                ' before it is added.
                temp = temp + CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
            End If
            ' The recordset is closed and released before the variable is reused for the next
            ' query, so one recordset at a time is open on the connection.
            If Not IsNothing(Rsinv) Then
                If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                    Rsinv.Close()
                End If
                Rsinv = Nothing
            End If
        End If
        ' A reversed range returns before any movement query runs. It gives the opening value when
        ' Opy is 1 and zero otherwise, even when Opy asks for the inward or outward total.
        If cdt2 < cdt1 Then
            If Conninv1.State = ADODB.ObjectStateEnum.adStateOpen Then
                Conninv1.Close()
            End If
            Return temp
        End If

        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' The dates become Access #...# literals written month first, so 5 March 2024 becomes
        ' #03/05/2024#, which Access reads as month-day-year under any date setting.
        ' Between includes both end dates. Sources from here through the transfer-out returns add
        ' to temp1.
        Rsinv.Open("select sum(qtybilled*purchaserate) as temp from " & _
                   " purchasedetail where sno in (select purchase.sno from " & _
                   " purchase where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and pno1 in (select product.pno1 from " & _
                   " product )", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            temp1 = temp1 + CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Credit lines count as inward only when their credit note has postinginaccount set and
        ' the line status is 'F'. Their value uses rate1 instead of purchaserate.
        Rsinv.Open("select sum(quantity*rate1) as temp from " & _
                   " creditdetail where (creditno in (select credit.creditno from " & _
                   " credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true) and (status='F' and " & _
                   "pno1 in (select product.pno1 from " & _
                   " product )))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            temp1 = temp1 + CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If

        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Transfer-in receipts count only when their header has postinginreport set.
        Rsinv.Open("select sum(qtybilled*purchaserate) as temp from " & _
                   " transferindetail where sno in (select transferin.sno from " & _
                   " transferin where ((sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and postinginreport=true) and pno1 in (select product.pno1 from " & _
                   " product ))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            temp1 = temp1 + CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Surplus entries, like release entries further down, are valued with their own rate
        ' column rather than a purchase rate.
        Rsinv.Open("select sum(quantity*rate) as temp from " & _
                   " surplusdetail where invno in (select surplus.invno from " & _
                   " surplus where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and pno1 in (select product.pno1 from " & _
                   " product )", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            temp1 = temp1 + CDbl(Format(Rsinv("Temp").Value, "##########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Replace-in lines need status 'F' as credit lines do, but they have no posting flag.
        Rsinv.Open("select sum(quantity*rate1) as temp from " & _
                   " replaceindetail where (creditno in (select replacein.creditno from " & _
                   " replacein where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (status='F' and " & _
                   "pno1 in (select product.pno1 from " & _
                   " product)))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            temp1 = temp1 + CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        Rsinv.Open("select sum(quantity*rate) as temp from " & _
                   " releasedetail where invno in (select release.invno from " & _
                   " release where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and pno1 in (select product.pno1 from " & _
                   " product)", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            temp1 = temp1 + CDbl(Format(Rsinv("Temp").Value, "##########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Only the part of each challan line not yet converted counts. With qtybilled 10, convqty
        ' 4 and purchaserate 25, the line adds (10-4)*25 = 150.
        Rsinv.Open("select sum((qtybilled-convqty)*purchaserate) as temp from " & _
                   " challandetail where sno in (select challan.sno from " & _
                   " challan where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and pno1 in (select product.pno1 from " & _
                   " product)", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            temp1 = temp1 + CDbl(Format(Rsinv("Temp").Value, "##########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Sales returns are matched by creditno against sale invoice numbers. The date range is
        ' tested against the sale's invdate, so a return falls in the range of its original sale.
        Rsinv.Open("select sum(quantity*rate1) as temp from " & _
                   " salesreturndetail where (creditno in (select sale.invno from " & _
                   " sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (status='F' and pno1 in (select product.pno1 from " & _
                   " product )))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            temp1 = temp1 + CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Transfer-out returns follow the same pattern against transferout invoices, again dated
        ' by the transfer-out's invdate, and need status 'F'.
        Rsinv.Open("select sum(quantity*rate1) as temp from " & _
                   " toutreturndetail where (creditno in (select transferout.invno from " & _
                   " transferout where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (status='F' and pno1 in (select product.pno1 from " & _
                   " product )))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            temp1 = temp1 + CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' From here each outward sum is subtracted from tempt, starting with held stock.
        Rsinv.Open("select sum(quantity*rate) as temp from " & _
                   " holddetail where invno in (select hold.invno from " & _
                   " hold where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and pno1 in (select product.pno1 from " & _
                   " product )", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            tempt = tempt - CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Sales are outward and valued with saledetail's rate column.
        Rsinv.Open("select sum(quantity*rate) as temp from " & _
                   " saledetail where invno in (select sale.invno from " & _
                   " sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and pno1 in (select product.pno1 from " & _
                   " product )", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            tempt = tempt - CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Samples count only when their header has postinginreport set, and the transfer-out query
        ' below has the same rule. Holds, sales and the other outward sources have no such flag.
        Rsinv.Open("select sum(quantity*rate) as temp from " & _
                   " sampledetail where invno in (select sample.invno from " & _
                   " sample where ((invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and postinginreport=true) and pno1 in (select product.pno1 from " & _
                   " product ))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            tempt = tempt - CDbl(Format(Rsinv("Temp").Value, "##########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        Rsinv.Open("select sum(quantity*rate) as temp from " & _
                   " transferoutdetail where invno in (select transferout.invno from " & _
                   " transferout where ((invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and postinginreport=true) and pno1 in (select product.pno1 from " & _
                   " product ))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            tempt = tempt - CDbl(Format(Rsinv("Temp").Value, "##########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If

        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Debit lines are outward, valued at rate1 and need status 'F' as credit lines do. Unlike
        ' credits, they are not limited to notes posted in accounts.
        Rsinv.Open("select sum(quantity*rate1) as temp from " & _
                   " debitdetail where (creditno in (select debit.creditno from " & _
                   " debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (status='F' and pno1 in (select product.pno1 from " & _
                   " product )))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            tempt = tempt - CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Breakage and the shortage query below filter only on the date range and product
        ' membership.
        Rsinv.Open("select sum(quantity*rate) as temp from " & _
                   " breakagedetail where invno in (select breakage.invno from " & _
                   " breakage where ((invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#)) and pno1 in (select product.pno1 from " & _
                   " product))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            tempt = tempt - CDbl(Format(Rsinv("Temp").Value, "##########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        Rsinv.Open("select sum(quantity*rate) as temp from " & _
                   " shortagedetail where invno in (select shortage.invno from " & _
                   " shortage where ((invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#)) and pno1 in (select product.pno1 from " & _
                   " product ))", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            tempt = tempt - CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Replace-out lines have no status test, unlike replace-in lines on the inward side.
        Rsinv.Open("select sum(quantity*rate) as temp from " & _
                   " replaceoutdetail where invno in (select replaceout.invno from " & _
                   " replaceout where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and pno1 in (select product.pno1 from " & _
                   " product)", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            tempt = tempt - CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        If Not IsNothing(Rsinv) Then
            If Rsinv.State = ADODB.ObjectStateEnum.adStateOpen Then
                Rsinv.Close()
            End If
            Rsinv = Nothing
        End If
        Rsinv = Nothing
        Rsinv = New ADODB.Recordset
        ' Packing counts only the unconverted quantity, (quantity-convqty)*rate, as challans do on
        ' the inward side. With quantity 8, convqty 3 and rate 20, the line takes away 100.
        Rsinv.Open("select sum((quantity-convqty)*rate) as temp from " & _
                   " packdetail where invno in (select pack.invno from " & _
                   " pack where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and pno1 in (select product.pno1 from " & _
                   " product )", Conninv1, CursorTypeEnum.adOpenStatic)
        If IsDBNull(Rsinv("Temp").Value) Then
        Else
            tempt = tempt - CDbl(Format(Rsinv("Temp").Value, "#########0.00"))
        End If
        ' Opy 2 and Opy 3 return the raw inward or outward total without the opening value. The
        ' Opy 3 result arrives as a negative number, so a caller wanting the size of the outflow
        ' must negate it.
        If Opy = 2 Then
            If Conninv1.State = ADODB.ObjectStateEnum.adStateOpen Then
                Conninv1.Close()
            End If
            Return temp1
        ElseIf Opy = 3 Then
            If Conninv1.State = ADODB.ObjectStateEnum.adStateOpen Then
                Conninv1.Close()
            End If
            Return tempt

        Else
            ' tempt * -1 is worked out first, so this is temp + temp1 - (-tempt), which equals
            ' temp + temp1 + tempt. With opening 1000, inward 500 and tempt -300, the result is
            ' 1000 + 500 - 300 = 1200.
            temp = temp + temp1 - tempt * -1
            If Conninv1.State = ADODB.ObjectStateEnum.adStateOpen Then
                Conninv1.Close()
            End If
            Return temp
        End If
    End Function

End Class
