Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Windows.Forms
Imports AxMSHierarchicalFlexGridLib

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Builds a route report in grid P_Tgt for the company orders listed in P_TCSno, a comma list
    ''' pasted unquoted into IN clauses. P_RTYPE picks the source: 1 sale invoices, 2 transfer-outs,
    ''' 3 both through UNION. Sections are appended in order: bill list with totals, amount summary,
    ''' collections, sales returns, given-versus-sold, replacements and, optionally, sales detail.
    ''' Every section is written only when the bill query returns rows. The function sets no return
    ''' value.
    ''' </summary>
    Public Function Sk_SalesmanSaleReportCombined_250310(ByVal constring As String, ByVal P_Tgt As AxMSHFlexGrid, ByVal P_TCSno As Object, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Integer, ByVal con2 As ADODB.Connection, ByVal P_PSaledetail As Object, Optional pmsUseFastMode As Boolean = False)
        ' With On Error Resume Next a failing query, missing field or bad conversion skips only
        ' that statement. The report then continues with whatever values the variables already
        ' hold.
        On Error Resume Next
        Dim X As Object
        Dim R As New clsPmsErrorLog
        ' A new connection is opened from constring and stored in the ByVal parameter, so the
        ' caller's connection object is neither used nor closed here. This new connection is
        ' closed at the end.
        con2 = New ADODB.Connection
        con2.Open(constring)
        ' In VB.NET a Dim list ending in one As clause gives every name that type. All names on
        ' this line are Double, the next line's are String, and so on.
        Dim PrevCash, TCHQP2, OTcounter, CHQ11, GOADVAL2, GOADVAL1, CASH1, PrevChq, ChqAmt, PrevTotal, TotDis, TodayTotal, TotChq, TotCash, TCASHP2 As Double
        Dim TTotBillUsed, TotalBillsUsed, TTotBillUsed2, FINV, CRDDATE, varsaleword, vartoutword, ORINV, TotTRBills, FINV1, LoadTINV As String
        Dim TNETAMT, TRoundOff, RoundOff, NOBILLS, DISAMT2, Totcounter, Gtotcounter, DISAMT1, TORAMT, TDISAMT, TRND, TLNGROSS, TTCRE, TCRE, TTDBFREE, TTDBQTY As Double
        Dim ff1, ORPROD, ORPROD1, ff2, ff3 As String
        Dim PCASHP, TotBills, ITotcounter, PCHQP As Integer
        Dim BF1, LastNo, jj, ORPAY, NextNo, reversestring As String
        Dim Intvalue, OldIntValue, diffintvalue As Long
        Dim DBFREE, DBQTY As Object
        Dim M1, TMOP, ADJDET, OITEMS1 As String
        Dim counter1 As Integer
        Dim CRSNO, CRSNO1 As String
        Dim AGRIP, NOOFCASES, R1, R2, RTNTOTAL, ORSV, ORGIV1, BaseAmtWSD As Double
        Dim SFIPQTY1, SFIPQTY2, SFIPQTY3, SFIPQTY4, SFIPQTY5, SFIPQTY6, SFIPQTY7, SFIPQTY8, SFIPQTY9 As Double
        Dim PRODNAME, PRODNAME1 As String
        Dim OrOpenQty As Integer
        Dim ArrSc2(), ArrSc3(), ArrSc4(), ArrSc5() As Object
        Dim ORGIV, OFSCHV, OGPER, ORTOTAL, OGSCHV, OFPER, OTval1, OTval2, OTvaldiff As Double
        Dim GROSS1, PAID1, CASHP1, CHQP1, NETAMT, ORAMT, RWISETAX, FRT, RND, DISAMT, OADVAL As Double
        Dim TCASHP, TCHQP, TTLNGROSS, TOADVAL As Double
        Dim Rst As New ADODB.Recordset
        Rst = Nothing
        Rst = New ADODB.Recordset
        ' Only the first row of Parameter is read. Cursor type 3 is a static cursor, which is what
        ' lets RecordCount return a real count for the i1 checks used throughout.
        Rst.Open("Select * From Parameter", con2, 3, -1)
        If Not IsDBNull(Rst.Fields("SaleReportWord").Value) Then
            ' The report word becomes a quoted SQL literal with a trailing dash, so a word SB
            ' gives 'SB-' and the bill queries show "SB-105". A null word gives '' and leaves the
            ' number bare.
            varsaleword = "'" & Rst.Fields("SaleReportWord").Value & "-'"
        Else
            varsaleword = "''"
        End If
        If Not IsDBNull(Rst.Fields("ToutReportWord").Value) Then
            vartoutword = "'" & Rst.Fields("ToutReportWord").Value & "-'"
        Else
            vartoutword = "''"
        End If
        If Not IsNothing(Rst) Then
            If Rst.State = 1 Then Rst.Close()
            Rst = Nothing
        End If
        TTotBillUsed = ""
        FINV1 = ""
        LoadTINV = ""
        TotalBillsUsed = ""
        TTotBillUsed2 = ""
        TotTRBills = ""
        ORINV = ""
        CRDDATE = ""
        FINV = ""
        NOBILLS = 0
        Totcounter = 0
        Gtotcounter = 0
        DISAMT1 = 0
        DISAMT2 = 0
        TORAMT = 0
        TDISAMT = 0
        TTCRE = 0
        TCRE = 0
        TRND = 0
        TLNGROSS = 0
        RoundOff = 0
        TRoundOff = 0
        TNETAMT = 0
        TTDBQTY = 0
        TTDBFREE = 0
        Dim varloadingcompanyorderquery As String
        Dim varloadingtoutcompanyorderquery As String

        ' Correlated subqueries for the bill list sum adjustvalue amounts of type 15 that point at
        ' the row's invoice. Rows whose linked money row has mop 'C' feed CashP; any other mop
        ' feeds ChqP. The Distribution or TransferOut totype picks sale or transfer rows.
        varloadingcompanyorderquery = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = sale.invno And adjustvalue.type =(15) And adjustvalue.totype ='Distribution' AND [money].mop='C'"
        varloadingtoutcompanyorderquery = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = Transferout.invno And adjustvalue.type =(15) And adjustvalue.totype ='TransferOut' AND [money].mop='C'"
        Dim varloadingtcompanyorderquery As String
        Dim varloadingttoutcompanyorderquery As String

        varloadingtcompanyorderquery = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = sale.invno And adjustvalue.type =(15) And adjustvalue.totype ='Distribution' AND [money].mop <> 'C'"
        varloadingttoutcompanyorderquery = "SELECT Sum(adjustvalue.amount) FROM  adjustvalue INNER JOIN [money] ON adjustvalue.fromno = [money].mno Where adjustvalue.tono = Transferout.invno And adjustvalue.type =(15) And adjustvalue.totype ='TransferOut' AND [money].mop <> 'C'"


        ' Counts links between the row's sale invoice and the selected orders. AND binds tighter
        ' than OR in SQL, so a link counts when the invoice date lies between the order's fromdate
        ' and todate, or when it equals the order's date. The bill, return, load and detail
        ' queries below use this count as their row filter.
        Dim VarQuery As String = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                                 "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                                 "Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' " & _
                                 "And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                                 " And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"


        ' Same count for transfer-out invoices, using link type TOUT instead of SALE.
        Dim VarToutQuery As String = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                         "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                         "Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' " & _
                         "And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                         " And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"

        If P_RTYPE = 1 Then
            Rst = Nothing
            Rst = New ADODB.Recordset
            ' Each detail line of an invoice is one row, so an invoice appears as several
            ' consecutive rows. Free adds free and replacement quantities, with nulls read as 0.
            ' Ordering by Len(Invno) before Invno sorts numbers held as text by size, so "9" comes
            ' before "10".
            Rst.Open("SELECT party.pname As Salesman, district.districtname As HQR, " & varsaleword & " + sale.invno As Invno, sale.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, " & _
                     "party_1.city As City, sale.invoicetype As Invtype, Product.pname As Product, saledetail.batchtoprint As Scheme, saledetail.discount As Dis,Saledetail.Quantity As Qty,iif(isnull(Saledetail.freeQuantity),0,Saledetail.freeQuantity)+iif(isnull(saledetail.repqty),0,saledetail.repqty) As Free, " & _
                     "sale.cashdiscount As Cashdis, sale.prodwisetax As Prodtax, sale.frieght As Freight,sale.Otheradj As Otheradj, sale.roundedoff As Rnd, sale.gross As Gross,Sale.total As total,Saledetail.Amount As Amount,Product.weight " & _
                     "As Weight,Sale.Paid As Paid,(" & varloadingcompanyorderquery & ") As CashP,(" & varloadingtcompanyorderquery & ") As ChqP,sale.invno As Invno1 " & _
                     " FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) LEFT JOIN party ON sale.salespersonno = party.pcode) " & _
                     "LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno" & _
                     " Where iif((" & VarQuery & ")<>null,(" & VarQuery & "),0) > (0) Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno", con2, 3, -1)
        ElseIf P_RTYPE = 2 Then
            Rst = Nothing
            Rst = New ADODB.Recordset
            ' Mirror of the sale query over Transferout and Transferoutdetail, using the transfer
            ' report word and the TransferOut adjustment subqueries.
            Rst.Open("SELECT party.pname As Salesman, district.districtname As HQR, " & vartoutword & " + Transferout.invno As Invno, Transferout.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, " & _
                     "party_1.city As City, Transferout.invoicetype As Invtype, Product.pname As Product, Transferoutdetail.batchtoprint As Scheme, Transferoutdetail.discount As Dis,Transferoutdetail.Quantity As Qty,iif(isnull(Transferoutdetail.FreeQuantity),0,Transferoutdetail.FreeQuantity)+iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty) As Free, " & _
                     "Transferout.cashdiscount As Cashdis, Transferout.prodwisetax As Prodtax, Transferout.frieght As Freight,Transferout.Otheradj As Otheradj, Transferout.roundedoff As Rnd, Transferout.gross As Gross,Transferout.total As total,Transferoutdetail.Amount As Amount,Product.weight " & _
                     "As Weight,Transferout.Paid As Paid,(" & varloadingtoutcompanyorderquery & ") As CashP,(" & varloadingttoutcompanyorderquery & ") As ChqP,Transferout.invno As Invno1 " & _
                     " FROM ((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.salespersonno = party.pcode) " & _
                     "LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno" & _
                     " Where iif((" & VarToutQuery & ")<>null,(" & VarToutQuery & "),0) > (0) Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno", con2, 3, -1)
        ElseIf P_RTYPE = 3 Then
            ' The UNION form carries the invoice length as column Linv because its final Order By
            ' refers to output columns. Type4 ('1' sale, '2' transfer) keeps rows from the two
            ' sources apart under UNION's duplicate removal.
            ff1 = "SELECT '1' As Type4,party.pname As Salesman, district.districtname As HQR, " & varsaleword & " + sale.invno As Invno, sale.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, " & _
                  "party_1.city As City, sale.invoicetype As Invtype, Product.pname As Product, saledetail.batchtoprint As Scheme, saledetail.discount As Dis,Saledetail.Quantity As Qty,iif(isnull(Saledetail.freeQuantity),0,Saledetail.freeQuantity)+iif(isnull(saledetail.repqty),0,saledetail.repqty) As Free, " & _
                  "sale.cashdiscount As Cashdis, sale.prodwisetax As Prodtax, sale.frieght As Freight,sale.Otheradj As Otheradj, sale.roundedoff As Rnd, sale.gross As Gross,Sale.total As total,Saledetail.Amount As Amount,Product.weight " & _
                  "As Weight,Sale.Paid As Paid,Len(Sale.Invno) As Linv,(" & varloadingcompanyorderquery & ") As CashP,(" & varloadingtcompanyorderquery & ") As ChqP,sale.invno As Invno1 " & _
                  " FROM ((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) LEFT JOIN party ON sale.salespersonno = party.pcode) " & _
                  "LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno" & _
                  " Where iif((" & VarQuery & ")<>null,(" & VarQuery & "),0) > (0)"
            ff2 = "SELECT '2' As Type4,party.pname As Salesman, district.districtname As HQR, " & vartoutword & " + Transferout.invno As Invno, Transferout.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, " & _
                  "party_1.city As City, Transferout.invoicetype As Invtype, Product.pname As Product, Transferoutdetail.batchtoprint As Scheme, Transferoutdetail.discount As Dis,Transferoutdetail.Quantity As Qty,iif(isnull(Transferoutdetail.freeQuantity),0,Transferoutdetail.freeQuantity)+iif(isnull(transferoutdetail.repqty),0,transferoutdetail.repqty) As Free, " & _
                  "Transferout.cashdiscount As Cashdis, Transferout.prodwisetax As Prodtax, Transferout.frieght As Freight,Transferout.Otheradj As Otheradj, Transferout.roundedoff As Rnd, Transferout.gross As Gross,Transferout.total As total,Transferoutdetail.Amount As Amount,Product.weight " & _
                  "As Weight,Transferout.Paid As Paid,Len(Transferout.Invno) As Linv,(" & varloadingtoutcompanyorderquery & ") As CashP,(" & varloadingttoutcompanyorderquery & ") As ChqP,Transferout.invno As Invno1 " & _
                  " FROM ((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.salespersonno = party.pcode) " & _
                  "LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno" & _
                  " Where iif((" & VarToutQuery & ")<>null,(" & VarToutQuery & "),0) > (0)"
            Rst = Nothing
            Rst = New ADODB.Recordset
            Rst.Open(ff1 & " UNION " & ff2 & " Order By Invdate,Linv,Invno", con2, 3, -1)
        End If
        Dim i1 As Integer = 0
        i1 = 0
        ' Everything down to the final blank row is inside this test, so an empty bill set adds
        ' nothing to the grid.
        i1 = Rst.RecordCount
        If i1 > 0 Then
            P_Tgt.Rows = P_Tgt.Rows + 1
            ' The route name is the HQR (district) of the first bill row only. The delivery man
            ' and vehicle rows get labels but no values.
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "ROUTE NAME : "
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Rst.Fields("HQR").Value
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "DELIVERY MAN : "
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "VEHICLE NO : "
            P_Tgt.Rows = P_Tgt.Rows + 1
            Do While Not Rst.EOF
                ' CRDDATE holds the prefixed invoice number of the current row and FINV that of
                ' the previous row. A new grid row is started only when they differ, so an
                ' invoice's first detail line writes the bill columns and its later lines add only
                ' to columns 9 and 10.
                CRDDATE = Rst.Fields("Invno").Value
                ' FINV1 keeps the first invoice's unprefixed number for the BILLS USED line.
                If Not IsDBNull(FINV1) And FINV1 = "" Then
                    FINV1 = Rst.Fields("invno1").Value
                End If
                If Not IsDBNull(CRDDATE) And Not IsDBNull(FINV) Then
                    If Not CRDDATE = FINV Then
                        ' Bill row columns: 0 invoice, 1 date, 2 party, 3 first address line, 4
                        ' city, 5 gross, 6 cash received, 7 cheque received, 8 gross less paid, 9
                        ' product count, 10 weight.
                        P_Tgt.Rows = P_Tgt.Rows + 1
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = Rst.Fields("Invno").Value
                        ' The date is written only when the field holds a valid date; otherwise
                        ' column 1 stays empty.
                        If Not IsDBNull(Rst.Fields("Invdate").Value) And IsDate(Rst.Fields("Invdate").Value) Then
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Format(Rst.Fields("Invdate").Value, "dd/MM/yy")
                        End If
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Rst.Fields("Party").Value
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3) = Rst.Fields("Add1").Value
                        If Not IsDBNull(Rst.Fields("City").Value) Then
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = Rst.Fields("City").Value
                        End If
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Format(Rst.Fields("Gross").Value, "########0.00")
                        ' A bill with no matching adjustments gets a null subquery sum, which is
                        ' shown as 0.00.
                        If Not IsDBNull(Rst.Fields("CashP").Value) Then
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = Format(Rst.Fields("CashP").Value, "########0.00")
                        Else
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = "0.00"
                        End If
                        If Not IsDBNull(Rst.Fields("ChqP").Value) Then
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = Format(Rst.Fields("ChqP").Value, "########0.00")
                        Else
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = "0.00"
                        End If
                        ' Null money fields are read as 0 so the running totals below are not
                        ' broken by missing values.
                        If Not IsDBNull(Rst.Fields("total").Value) Then
                            ORAMT = Rst.Fields("total").Value
                        Else
                            ORAMT = 0
                        End If
                        If Not IsDBNull(Rst.Fields("Prodtax").Value) Then
                            RWISETAX = Rst.Fields("Prodtax").Value
                        Else
                            RWISETAX = 0
                        End If
                        If Not IsDBNull(Rst.Fields("Freight").Value) Then
                            FRT = Rst.Fields("Freight").Value
                        Else
                            FRT = 0
                        End If
                        If Not IsDBNull(Rst.Fields("OtherAdj").Value) Then
                            OADVAL = Rst.Fields("OtherAdj").Value
                        Else
                            OADVAL = 0
                        End If
                        If Not IsDBNull(Rst.Fields("CashDis").Value) Then
                            DISAMT = Rst.Fields("CashDis").Value
                        Else
                            DISAMT = 0
                        End If
                        If Not IsDBNull(Rst.Fields("Rnd").Value) Then
                            RND = Rst.Fields("Rnd").Value
                        Else
                            RND = 0
                        End If
                        If Not IsDBNull(Rst.Fields("Gross").Value) Then
                            GROSS1 = Rst.Fields("Gross").Value
                        Else
                            GROSS1 = 0
                        End If
                        If Not IsDBNull(Rst.Fields("Paid").Value) Then
                            PAID1 = Rst.Fields("Paid").Value
                        Else
                            PAID1 = 0
                        End If
                        If Not IsDBNull(Rst.Fields("CashP").Value) Then
                            CASHP1 = Rst.Fields("CashP").Value
                        Else
                            CASHP1 = 0
                        End If
                        If Not IsDBNull(Rst.Fields("ChqP").Value) Then
                            CHQP1 = Rst.Fields("ChqP").Value
                        Else
                            CHQP1 = 0
                        End If
                        ' Net per bill is gross minus Paid. For example, gross 1200.50 and paid
                        ' 200 write 1000.50 in column 8 and add 1000.50 to both TTLNGROSS and
                        ' TNETAMT.
                        NETAMT = Val(GROSS1) - Val(PAID1)
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 8) = Format(Val(NETAMT), "########0.00")
                        ' Running totals for the summary block: TORAMT from total, TDISAMT from
                        ' cash discount, TTCRE from product tax, TCRE from freight, TOADVAL from
                        ' other adjustments, TRND from rounding. TLNGROSS sums gross, and TCASHP
                        ' and TCHQP sum the received columns.
                        TORAMT = Val(TORAMT) + Val(ORAMT)
                        TDISAMT = Val(TDISAMT) + Val(DISAMT)
                        TTCRE = Val(TTCRE) + Val(RWISETAX)
                        TCRE = Val(TCRE) + Val(FRT)
                        TOADVAL = Val(TOADVAL) + Val(OADVAL)
                        TRND = Val(TRND) + Val(RND)
                        TLNGROSS = Val(TLNGROSS) + Val(GROSS1)
                        TCASHP = Val(TCASHP) + Val(CASHP1)
                        TCHQP = Val(TCHQP) + Val(CHQP1)
                        TTLNGROSS = Val(TTLNGROSS) + Val(NETAMT)
                        TNETAMT = Val(TNETAMT) + (Val(GROSS1) - Val(PAID1))

                        ' Clearing the previous product here makes the first detail line of each
                        ' new invoice count as a new product in column 9.
                        ORPROD = ""
                        ORPROD1 = ""
                        ' Bill counts for the NO OF BILLS row: PCASHP counts bills with cash
                        ' received, PCHQP bills with cheque received, ITotcounter bills with a
                        ' positive net.
                        If Val(CASHP1) > 0 Then
                            PCASHP = Val(PCASHP) + 1
                        End If
                        If Val(CHQP1) > 0 Then
                            PCHQP = Val(PCHQP) + 1
                        End If
                        If Val(NETAMT) > 0 Then
                            ITotcounter = Val(ITotcounter) + 1
                        End If
                        ' Appending "1" and reversing lets Val read the trailing digits plus that
                        ' 1, so trailing zeros survive. For invno "105": jj is "1051", reversed
                        ' "1501", length 4. Reversing back and dropping the last character gives
                        ' "105" as the numeric tail.
                        jj = Rst.Fields("Invno1").Value & "1"
                        reversestring = StrReverse(jj)
                        reversestring = Val(reversestring)
                        diffintvalue = Len(reversestring)
                        Intvalue = Left(jj, diffintvalue)

                        reversestring = StrReverse(reversestring)
                        reversestring = Left(reversestring, diffintvalue - 1)
                        ' Intvalue holds the first diffintvalue characters of jj (as many as the
                        ' tail has digits plus one) converted to Long. A change from the previous
                        ' bill's value closes the open run into ORINV and starts a new one.
                        If Not Intvalue = OldIntValue Then

                            If TotBills > 0 Then
                                If ORINV = "" Then
                                    ORINV = BF1
                                Else
                                    ORINV = ORINV & "," & BF1
                                End If
                            End If
                            BF1 = Rst.Fields("Invno1").Value
                            ' The string tail plus 1 is evaluated numerically, so tail "105" gives
                            ' NextNo 106.
                            NextNo = reversestring + 1
                            LastNo = Rst.Fields("Invno1").Value
                            TotBills = TotBills + 1

                        Else

                            ' Within a run, a tail equal to NextNo extends the run to "first To
                            ' current", so bills 105, 106, 107 become "105 To 107". A gap closes
                            ' the run into ORINV and starts another.
                            If Val(reversestring) = Val(NextNo) Then
                                BF1 = LastNo & " To " & Rst.Fields("Invno1").Value
                                NextNo = reversestring + 1
                            Else
                                If ORINV = "" Then
                                    ORINV = BF1
                                Else
                                    ORINV = ORINV & "," & BF1
                                End If
                                BF1 = Rst.Fields("Invno1").Value
                                NextNo = reversestring + 1
                                LastNo = Rst.Fields("Invno1").Value
                            End If
                        End If
                        OldIntValue = Intvalue


                        Totcounter = Totcounter + 1
                    End If
                End If

                ' Set after the new-bill check so that the next row compares against this invoice.
                FINV = Rst.Fields("Invno").Value


                If Not IsDBNull(Rst.Fields("Product").Value) Then
                    ORPROD = Rst.Fields("Product").Value
                Else
                    ORPROD = ""
                End If
                If Not IsDBNull(Rst.Fields("Qty").Value) Then
                    ORGIV = Rst.Fields("Qty").Value
                Else
                    ORGIV = 0
                End If
                If Not IsDBNull(Rst.Fields("free").Value) Then
                    OFSCHV = Rst.Fields("free").Value
                Else
                    OFSCHV = 0
                End If
                If Not IsDBNull(Rst.Fields("Weight").Value) Then
                    OGPER = Rst.Fields("Weight").Value
                Else
                    OGPER = 0
                End If
                ' Column 9 counts changes of product name between consecutive detail lines of the
                ' bill. A null product is stored as "" and is counted only when the previous line
                ' had a name.
                If Not ORPROD = ORPROD1 Then
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 9) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 9)) + 1
                End If
                ' Weight is (quantity + free) × unit weight, added to column 10 and reformatted to
                ' two decimals. For example, qty 10, free 2 and weight 0.5 add 6.00.
                ORTOTAL = (Val(ORGIV) + Val(OFSCHV)) * Val(OGPER)
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 10) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 10)) + Val(ORTOTAL)
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 10) = Format(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 10)), "########0.00")
                If Not IsDBNull(Rst.Fields("Product").Value) Then
                    ORPROD1 = Rst.Fields("Product").Value
                Else
                    ORPROD1 = ""
                End If
                If Not IsDBNull(Rst.Fields("Scheme").Value) Then
                    ORPAY = Rst.Fields("Scheme").Value
                Else
                    ORPAY = ""
                End If
                If Not IsDBNull(Rst.Fields("Dis").Value) Then
                    OGSCHV = Rst.Fields("Dis").Value
                Else
                    OGSCHV = 0
                End If
                If Not IsDBNull(Rst.Fields("Amount").Value) Then
                    OFPER = Rst.Fields("Amount").Value
                Else
                    OFPER = 0
                End If
                OTval1 = 0
                OTval2 = 0
                ' Scheme text "a+b" gives two stacked percentage discounts on the line amount.
                ' With amount 1000 and scheme "10+5", the first is 100.00 and the second is (1000
                ' - 100) × 5 / 100 = 45.00. A single figure such as "10" gives only the first. A
                ' blank scheme takes the line's discount field as the first discount.
                If Not IsDBNull(ORPAY) Then
                    If Not LTrim(RTrim(ORPAY)) = "" Then
                        ArrSc3 = VB.Split(ORPAY, "+")
                        If Val(ArrSc3(0)) > 0 Then
                            OTval1 = Val(OFPER) * Val(ArrSc3(0)) / 100
                            ' Passing the value through Format rounds each discount to two
                            ' decimals before it is summed.
                            OTval1 = Format(Val(OTval1), "########0.00")
                        End If
                        If Not UBound(ArrSc3) < 1 Then
                            If Val(ArrSc3(1)) > 0 Then
                                OTvaldiff = Val(OFPER) - Val(OTval1)
                                OTval2 = Val(OTvaldiff) * Val(ArrSc3(1)) / 100
                                OTval2 = Format(Val(OTval2), "########0.00")
                            End If
                        End If
                    Else
                        OTval1 = OGSCHV
                    End If
                End If
                ' These sums fill the DISC1 and DISC2 rows of the summary block.
                DISAMT1 = Val(DISAMT1) + Val(OTval1)
                DISAMT2 = Val(DISAMT2) + Val(OTval2)
                ' LoadTINV ends as the last bill's unprefixed number and is paired with FINV1 on
                ' the BILLS USED line.
                If Not IsDBNull(Rst.Fields("invno1").Value) Then
                    LoadTINV = Rst.Fields("invno1").Value
                End If

                Rst.MoveNext()
            Loop
            If Not IsNothing(Rst) Then
                If Rst.State = 1 Then Rst.Close()
                Rst = Nothing
            End If
            ' The run still open after the loop is appended here.
            If TotBills > 0 Then
                If ORINV = "" Then
                    ORINV = BF1
                Else
                    ORINV = ORINV & "," & BF1
                End If
            End If
            P_Tgt.Rows = P_Tgt.Rows + 1

            ' The bold TOTAL row puts the bill-list sums under columns 5 to 8. Row and Col are set
            ' before each CellFontBold because bold applies to the current cell.
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.Row = P_Tgt.Rows - 1
            P_Tgt.Col = 0
            P_Tgt.CellFontBold = True
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "TOTAL : "
            P_Tgt.Row = P_Tgt.Rows - 1
            P_Tgt.Col = 5
            P_Tgt.CellFontBold = True
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Format(Val(TLNGROSS), "########0.00")
            P_Tgt.Row = P_Tgt.Rows - 1
            P_Tgt.Col = 6
            P_Tgt.CellFontBold = True
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = Format(Val(TCASHP), "########0.00")
            P_Tgt.Row = P_Tgt.Rows - 1
            P_Tgt.Col = 7
            P_Tgt.CellFontBold = True
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = Format(Val(TCHQP), "########0.00")
            P_Tgt.Row = P_Tgt.Rows - 1
            P_Tgt.Col = 8
            P_Tgt.CellFontBold = True
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 8) = Format(Val(TTLNGROSS), "########0.00")

            ' Totcounter counts invoices (one per new grid row), not detail lines.
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "NO OF BILLS"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Val(Totcounter)
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = Val(PCASHP)
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = Val(PCHQP)
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 8) = Val(ITotcounter)
            P_Tgt.Rows = P_Tgt.Rows + 1

            P_Tgt.Rows = P_Tgt.Rows + 1
            ' The summary lists each label in column 0 and its amount in column 2. The SALES
            ' RETURN row shows TCRE, which was summed from the Freight field.
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "TOTAL AMT"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(TORAMT), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "DISC1"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(DISAMT1), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "DISC2"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(DISAMT2), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "CASH DISC"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(TDISAMT), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "TAX"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(TTCRE), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "SALES RETURN"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(TCRE), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "OTHER ADJUSTMENT"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(TOADVAL), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "ROUNDEDOFF"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(TRND), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "GROSS"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(TLNGROSS), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            ' Header for the collection rows written later: column 2 today, column 4 previous,
            ' column 5 total.
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = "TODAYS"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = "PREVIOUS"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = "TOTAL"
            P_Tgt.FillStyle = DBQTY
            P_Tgt.Row = P_Tgt.Rows - 1
            P_Tgt.Col = 0
            P_Tgt.RowSel = P_Tgt.Rows - 1
            P_Tgt.ColSel = P_Tgt.Cols - 1
            P_Tgt.FillStyle = DBFREE

            TotCash = 0
            TCASHP2 = 0
            PrevCash = 0
            TotChq = 0
            TCHQP2 = 0
            PrevChq = 0

            ' When OITEMS1 lists collector names, only adjustments collected by those names are
            ' read; otherwise every BillAdjustment in the date range is read. p_Dt1 and p_Dt2 go
            ' straight into # # literals, so the caller passes them in a form Jet reads as dates.
            If Not OITEMS1 = "" Then
                Rst = Nothing
                Rst = New ADODB.Recordset
                Rst.Open("SELECT BillAdjustment.Type As Type,BillAdjustment.Total As Total,BillAdjustment.Discount As Dis, BillAdjustment.Gross As Gross, " & _
                        "BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby " & _
                        "FROM (BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode " & _
                        "Where Party_1.Pname In (" & OITEMS1 & ") And BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", con2, 3, -1)

            Else
                Rst = Nothing
                Rst = New ADODB.Recordset
                Rst.Open("SELECT BillAdjustment.Type As Type,BillAdjustment.Total As Total,BillAdjustment.Discount As Dis, BillAdjustment.Gross As Gross, " & _
                        "BillAdjustment.Mop As Mop, BillAdjustment.BillAdjustments As Adjdetail, BillAdjustment.TMOP As TMOP, BillAdjustment.Pcode As Pcode, BillAdjustment.ChqAmt As ChqAmt,Party_1.Pname As Collectedby " & _
                        "FROM (BillAdjustment LEFT JOIN party ON BillAdjustment.Salespersonno = party.pcode) Left Join Party As Party_1 On BillAdjustment.Collectedby = Party_1.Pcode " & _
                        "Where BillAdjustment.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By BillAdjustment.Sdate,BillAdjustment.Sno", con2, 3, -1)

            End If
            ' Totals reused from the bill section are reset here before the collection pass.
            i1 = 0
            i1 = Rst.RecordCount
            OGSCHV = 0
            TodayTotal = 0
            TCASHP2 = 0
            TCHQP2 = 0
            PrevTotal = 0
            PrevCash = 0
            PrevChq = 0
            TORAMT = 0
            TotCash = 0
            TotChq = 0
            TotDis = 0
            If i1 > 0 Then
                Do While Not Rst.EOF
                    If Not IsDBNull(Rst.Fields("Total").Value) Then
                        ORAMT = Rst.Fields("Total").Value
                    Else
                        ORAMT = 0
                    End If
                    If Not IsDBNull(Rst.Fields("Gross").Value) Then
                        GROSS1 = Rst.Fields("Gross").Value
                    Else
                        GROSS1 = 0
                    End If
                    If Not IsDBNull(Rst.Fields("ChqAmt").Value) Then
                        ChqAmt = Rst.Fields("ChqAmt").Value
                    Else
                        ChqAmt = 0
                    End If
                    If Not IsDBNull(Rst.Fields("Dis").Value) Then
                        OGSCHV = Rst.Fields("Dis").Value
                    Else
                        OGSCHV = 0
                    End If

                    If Not IsDBNull(Rst.Fields("Mop").Value) Then
                        M1 = Rst.Fields("Mop").Value
                    Else
                        M1 = ""
                    End If
                    If Not IsDBNull(Rst.Fields("Adjdetail").Value) Then
                        ADJDET = Rst.Fields("Adjdetail").Value
                    Else
                        ADJDET = ""
                    End If
                    If Not IsDBNull(Rst.Fields("TMop").Value) Then
                        TMOP = Rst.Fields("TMop").Value
                    Else
                        TMOP = ""
                    End If

                    ' Without a TMOP list, a positive ChqAmt is the cheque part and the rest of
                    ' Total less discount is cash: Total 1000, ChqAmt 600 and Dis 50 give cash 350
                    ' and cheque 600. Otherwise Total less discount goes to cash when Mop is C,
                    ' and to cheque for any other mop.
                    If LTrim(RTrim(TMOP)) = "" Then
                        If Val(ChqAmt) > 0 Then
                            CASH1 = Val(ORAMT) - Val(ChqAmt) - Val(OGSCHV)
                            CHQ11 = Val(ChqAmt)
                            OTcounter = Val(OTcounter) + 1
                        Else
                            If M1 = "C" Then
                                CASH1 = Val(ORAMT) - Val(OGSCHV)
                                CHQ11 = 0
                            Else
                                CASH1 = 0
                                CHQ11 = Val(ORAMT) - Val(OGSCHV)
                                OTcounter = Val(OTcounter) + 1
                            End If
                        End If
                        counter1 = counter1 + 1

                    Else
                        ' With a TMOP list, TMOP and BillAdjustments are parallel comma lists, and
                        ' the text before "/" in each adjustment is its amount. TMOP "CASH,CHQ"
                        ' with adjustments beginning "300/" and "700/" gives cash 300 and cheque
                        ' 700. BillAdjustments needs at least as many entries as TMOP.
                        CASH1 = 0
                        CHQ11 = 0
                        ArrSc2 = VB.Split(ADJDET, ",")
                        ArrSc5 = VB.Split(TMOP, ",")
                        For X = LBound(ArrSc5) To UBound(ArrSc5)
                            ArrSc4 = VB.Split(ArrSc2(X), "/")
                            OFPER = ArrSc4(0)
                            ' Any mode other than CASH, compared without regard to case, counts as
                            ' cheque.
                            If UCase(ArrSc5(X)) = "CASH" Then
                                CASH1 = Val(CASH1) + Val(OFPER)
                            Else
                                CHQ11 = Val(CHQ11) + Val(OFPER)
                                OTcounter = Val(OTcounter) + 1
                            End If
                            counter1 = counter1 + 1
                        Next X
                    End If
                    ' Type 1 rows count as today's collection; every other type counts as
                    ' previous.
                    If Rst.Fields("Type").Value = 1 Then
                        TodayTotal = Val(TodayTotal) + Val(ORAMT)
                        TCASHP2 = Val(TCASHP2) + Val(CASH1)
                        TCHQP2 = Val(TCHQP2) + Val(CHQ11)
                    Else
                        PrevTotal = Val(PrevTotal) + Val(ORAMT)
                        PrevCash = Val(PrevCash) + Val(CASH1)
                        PrevChq = Val(PrevChq) + Val(CHQ11)
                    End If
                    TORAMT = Val(TORAMT) + Val(ORAMT)
                    TotCash = Val(TotCash) + Val(CASH1)
                    TotChq = Val(TotChq) + Val(CHQ11)
                    TotDis = Val(TotDis) + Val(OGSCHV)
                    Rst.MoveNext()
                Loop
            End If
            If Not IsNothing(Rst) Then
                If Rst.State = 1 Then Rst.Close()
                Rst = Nothing
            End If

            GOADVAL1 = 0
            GOADVAL2 = 0

            Rst = Nothing
            Rst = New ADODB.Recordset
            ' Cash sales (invoice type 1) in the date range are read as one aggregate row. Their
            ' gross is added to the cash, today and total collections, and their count to
            ' counter1.
            Rst.Open("SELECT Sum(Sale.Gross) As Gross,Count(Sale.Invno) As Nobills FROM Sale LEFT JOIN party ON Sale.Salespersonno = party.pcode" & _
                            " Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Sale.Invoicetype = (1)", con2, 3, -1)
            If Not IsDBNull(Rst.Fields("Gross").Value) Then
                If Rst.Fields("Gross").Value > 0 Then
                    GOADVAL1 = Rst.Fields("Gross").Value
                Else
                    GOADVAL1 = 0
                End If
            End If
            If Not IsDBNull(Rst.Fields("Nobills").Value) Then
                If Rst.Fields("Nobills").Value > 0 Then
                    GOADVAL2 = Rst.Fields("Nobills").Value
                Else
                    GOADVAL2 = 0
                End If
            End If
            If Not IsNothing(Rst) Then
                If Rst.State = 1 Then Rst.Close()
                Rst = Nothing
            End If
            counter1 = Val(counter1) + Val(GOADVAL2)

            TORAMT = Val(TORAMT) + Val(GOADVAL1)
            TotCash = Val(TotCash) + Val(GOADVAL1)
            TodayTotal = Val(TodayTotal) + Val(GOADVAL1)
            TCASHP2 = Val(TCASHP2) + Val(GOADVAL1)

            ' These two rows fill the today, previous and total columns under the header written
            ' earlier.
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "COLLECTION CASH"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(TCASHP2), "########0.00")
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = Format(Val(PrevCash), "########0.00")
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Format(Val(TotCash), "########0.00")
            P_Tgt.Rows = P_Tgt.Rows + 1
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "COLLECTION CH/DD"
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(TCHQP2), "########0.00")
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = Format(Val(PrevChq), "########0.00")
            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Format(Val(TotChq), "########0.00")

            ' The filters are rebuilt with the same text as at the start. P_TCSno has not changed,
            ' so the later queries use the same invoice selection.
            VarQuery = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                                     "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                                     "Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' " & _
                                     "And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                                     " And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
            VarToutQuery = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                                      "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                                      "Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' " & _
                                      "And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                                      " And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"

            If P_RTYPE = 1 Then
                Rst = Nothing
                Rst = New ADODB.Recordset
                ' Sales returns are return lines whose creditno matches a selected sale invoice.
                ' They are summed per customer, product, MRP, weight, case size and the invoice's
                ' CMRPRpl flag, with net amount = amount + tax − discount.
                Rst.Open("SELECT party_1.pname As Party, product.pname As Product, salesreturndetail.mrp As Mrp, Sum(salesreturndetail.quantity) As Qty , Sum(salesreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS NetAmt,Sale.CMRPRpl As CMRPRPL FROM (((sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN product ON salesreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode Where iif((" & VarQuery & ")<>null,(" & VarQuery & "),0) > (0) GROUP BY party_1.pname, product.pname, salesreturndetail.mrp, product.Weight, product.noofcase,Sale.CMRPRpl Order By party_1.pname, product.pname", con2, 3, -1)
            ElseIf P_RTYPE = 2 Then
                Rst = Nothing
                Rst = New ADODB.Recordset
                Rst.Open("SELECT party_1.pname As Party, product.pname As Product, toutreturndetail.mrp As Mrp, Sum(toutreturndetail.quantity) As Qty , Sum(toutreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS NetAmt,Transferout.CMRPRpl As CMRPRPL FROM (((Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno) LEFT JOIN product ON toutreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode Where iif((" & VarToutQuery & ")<>null,(" & VarToutQuery & "),0) > (0) GROUP BY party_1.pname, product.pname, toutreturndetail.mrp, product.Weight, product.noofcase,Transferout.CMRPRpl Order By party_1.pname, product.pname", con2, 3, -1)
            ElseIf P_RTYPE = 3 Then
                ' Both sources combined. Type4 keeps sale and transfer groups with equal values
                ' from merging, and the Order By names output columns.
                ff1 = "SELECT '1' As Type4,party_1.pname As Party, product.pname As Product, salesreturndetail.mrp As Mrp, Sum(salesreturndetail.quantity) As Qty , Sum(salesreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) AS NetAmt,Sale.CMRPRpl As CMRPRPL FROM (((sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT JOIN product ON salesreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode Where iif((" & VarQuery & ")<>null,(" & VarQuery & "),0) > (0) GROUP BY party_1.pname, product.pname, salesreturndetail.mrp, product.Weight, product.noofcase,Sale.CMRPRpl"
                ff2 = "SELECT '2' As Type4,party_1.pname As Party, product.pname As Product, toutreturndetail.mrp As Mrp, Sum(toutreturndetail.quantity) As Qty , Sum(toutreturndetail.quantityfree) As Free, product.Weight As Weight, product.noofcase As ncases, Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) AS NetAmt,Transferout.CMRPRpl As CMRPRPL FROM (((Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.creditno) LEFT JOIN product ON toutreturndetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON Transferout.pcode = party_1.pcode Where iif((" & VarToutQuery & ")<>null,(" & VarToutQuery & "),0) > (0) GROUP BY party_1.pname, product.pname, toutreturndetail.mrp, product.Weight, product.noofcase,Transferout.CMRPRpl"
                Rst = Nothing
                Rst = New ADODB.Recordset
                Rst.Open(ff1 & " UNION " & ff2 & " Order By Party,Product", con2, 3, -1)
            End If

            i1 = 0
            i1 = Rst.RecordCount
            ' NOBILLS = 5 records that a product column header has been written, so the sales
            ' detail section later skips its own header.
            If i1 > 0 Then
                NOBILLS = 5
                Totcounter = 0
                Gtotcounter = 0
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "PRODUCT NAME"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = "MRP"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = "QTY"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3) = "FREE"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = "RPL"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = "TOTAL QTY"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = "CASES"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = "WEIGHT"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 8) = "NET AMT"

                P_Tgt.FillStyle = DBQTY
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 0
                P_Tgt.RowSel = P_Tgt.Rows - 1
                P_Tgt.ColSel = P_Tgt.Cols - 1
                P_Tgt.FillStyle = DBFREE

                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "SALES RETURN"

                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 0
                P_Tgt.CellFontBold = True
                Do While Not Rst.EOF
                    CRSNO = Rst.Fields("Party").Value
                    ' Rows are ordered by customer, so a change of customer starts a bold heading.
                    ' Totcounter counts the lines printed for the previous customer; after more
                    ' than one line, a NO OF BILLS row with that count and a blank row come first.
                    If Not CRSNO = CRSNO1 Then
                        If Totcounter > 1 Then
                            P_Tgt.Rows = P_Tgt.Rows + 1
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "NO OF BILLS"
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Val(Totcounter)

                        End If
                        If Totcounter > 1 Then
                            P_Tgt.Rows = P_Tgt.Rows + 1
                        End If
                        P_Tgt.Rows = P_Tgt.Rows + 1
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = Rst.Fields("Party").Value
                        P_Tgt.Row = P_Tgt.Rows - 1
                        P_Tgt.Col = 0
                        P_Tgt.CellFontBold = True
                        Totcounter = 0
                    End If
                    CRSNO1 = Rst.Fields("Party").Value
                    P_Tgt.Rows = P_Tgt.Rows + 1
                    If Not IsDBNull(Rst.Fields("Ncases").Value) Then
                        NOOFCASES = Rst.Fields("NCases").Value
                    Else
                        NOOFCASES = 0
                    End If
                    If Not IsDBNull(Rst.Fields("Weight").Value) Then
                        OGPER = Rst.Fields("Weight").Value
                    Else
                        OGPER = 0
                    End If
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = Rst.Fields("Product").Value
                    ' Formatting with "0.0###" and then applying Val trims the text: 5 becomes
                    ' "5.0" and then "5", while 2.125 stays "2.125".
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Format(Rst.Fields("Mrp").Value, "########0.00")
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Rst.Fields("Qty").Value, "########0.0###")
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2))
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3) = Format(Rst.Fields("Free").Value, "########0.0###")
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3))
                    ' Return rows carry no replacement quantity, so RPL is 0 and TOTAL QTY is
                    ' quantity plus free.
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = 0

                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2)) + Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3)) + Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4))
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Format(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)), "########0.0###")
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5))
                    ' Cases are shown as whole cases and leftover units. A total of 27 with 12 per
                    ' case gives Fix(2.25) = 2 and 27 Mod 12 = 3, shown as "2-3"; a total of 24
                    ' shows "2". A zero case size or zero total shows 0.
                    If Val(NOOFCASES) > 0 And Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)) > 0 Then
                        R1 = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)) / Val(NOOFCASES)
                        R1 = Fix(Val(R1))
                        R2 = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)) Mod Val(NOOFCASES)
                        R2 = Fix(Val(R2))
                        If Val(R2) > 0 Then
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = Val(R1) & "-" & Val(R2)
                        Else
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = Val(R1)
                        End If
                    Else
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = 0
                    End If
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)) * Val(OGPER)
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = Format(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7)), "########0.00")
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7))
                    ' With CMRPRpl "1" a return is valued at MRP × quantity, excluding free units;
                    ' otherwise the grouped net amount is used. AGRIP sums the value for the TOTAL
                    ' row.
                    If Rst.Fields("CMRPRPL").Value = "1" Then
                        RTNTOTAL = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1)) * Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2))
                    Else
                        RTNTOTAL = Rst.Fields("NetAmt").Value
                    End If
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 8) = Format(Val(RTNTOTAL), "########0.00")
                    AGRIP = Val(AGRIP) + Val(RTNTOTAL)
                    Totcounter = Totcounter + 1
                    Gtotcounter = Gtotcounter + 1

                    Rst.MoveNext()
                Loop
                If Not IsNothing(Rst) Then
                    If Rst.State = 1 Then Rst.Close()
                    Rst = Nothing
                End If
                If Gtotcounter > 1 Then
                    P_Tgt.Rows = P_Tgt.Rows + 1

                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "NO OF ITEMS : "
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Val(Gtotcounter)
                    P_Tgt.Row = P_Tgt.Rows - 1
                    P_Tgt.Col = 0
                    P_Tgt.CellFontBold = True
                End If
                SFIPQTY1 = 0
                SFIPQTY4 = 0
                SFIPQTY7 = 0
                SFIPQTY2 = 0
                SFIPQTY5 = 0
                SFIPQTY8 = 0
                SFIPQTY3 = 0
                SFIPQTY6 = 0
                SFIPQTY9 = 0
                ' Return values are summed by line status. F, B and E totals are shown on the
                ' TOTAL row as S:, B: and E:, and other statuses are left out. Here the filter is
                ' the plain count compared with zero.
                If P_RTYPE = 1 Then
                    Rst = Nothing
                    Rst = New ADODB.Recordset
                    Rst.Open("SELECT salesreturndetail.status As Status,Sale.CMRPRpl As CMRP,Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) " & _
                             "AS Amt1,Sum(salesreturndetail.Mrp*salesreturndetail.Quantity) As Amt2 FROM (sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail " & _
                             "ON sale.invno = salesreturndetail.creditno Where (" & VarQuery & ") > (0) Group By salesreturndetail.status,Sale.CMRPRpl", con2, 3, -1)
                    i1 = 0
                    i1 = Rst.RecordCount
                    If i1 > 0 Then
                        Do While Not Rst.EOF
                            If Not IsDBNull(Rst.Fields("Amt1").Value) Then
                                OTvaldiff = Rst.Fields("Amt1").Value
                            Else
                                OTvaldiff = 0
                            End If
                            If Not IsDBNull(Rst.Fields("Amt2").Value) Then
                                BaseAmtWSD = Rst.Fields("Amt2").Value
                            Else
                                BaseAmtWSD = 0
                            End If
                            ' Each group takes the same choice as the listed lines: MRP × quantity
                            ' when the invoice's CMRPRpl is 1, the net sum otherwise.
                            If Rst.Fields("CMRP").Value = 1 Then
                                OFPER = Val(BaseAmtWSD)
                            Else
                                OFPER = Val(OTvaldiff)
                            End If
                            If Rst.Fields("Status").Value = "F" Then
                                SFIPQTY1 = Val(SFIPQTY1) + Val(OFPER)
                            Else
                                If Rst.Fields("Status").Value = "B" Then
                                    SFIPQTY2 = Val(SFIPQTY2) + Val(OFPER)
                                Else
                                    If Rst.Fields("Status").Value = "E" Then
                                        SFIPQTY3 = Val(SFIPQTY3) + Val(OFPER)
                                    End If
                                End If
                            End If
                            Rst.MoveNext()
                        Loop
                    End If
                ElseIf P_RTYPE = 2 Then
                    Rst = Nothing
                    Rst = New ADODB.Recordset
                    Rst.Open("SELECT toutreturndetail.status As Status,Transferout.CMRPRpl As CMRP,Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) " & _
                             "AS Amt1,Sum(toutreturndetail.Mrp*toutreturndetail.Quantity) As Amt2 FROM (Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail " & _
                             "ON Transferout.invno = toutreturndetail.creditno Where (" & VarToutQuery & ") > (0) Group By toutreturndetail.status,Transferout.CMRPRpl", con2, 3, -1)
                    i1 = 0
                    i1 = Rst.RecordCount
                    If i1 > 0 Then
                        Do While Not Rst.EOF
                            If Not IsDBNull(Rst.Fields("Amt1").Value) Then
                                OTvaldiff = Rst.Fields("Amt1").Value
                            Else
                                OTvaldiff = 0
                            End If
                            If Not IsDBNull(Rst.Fields("Amt2").Value) Then
                                BaseAmtWSD = Rst.Fields("Amt2").Value
                            Else
                                BaseAmtWSD = 0
                            End If
                            If Rst.Fields("CMRP").Value = 1 Then
                                OFPER = Val(BaseAmtWSD)
                            Else
                                OFPER = Val(OTvaldiff)
                            End If
                            If Rst.Fields("Status").Value = "F" Then
                                SFIPQTY1 = Val(SFIPQTY1) + Val(OFPER)
                            Else
                                If Rst.Fields("Status").Value = "B" Then
                                    SFIPQTY2 = Val(SFIPQTY2) + Val(OFPER)
                                Else
                                    If Rst.Fields("Status").Value = "E" Then
                                        SFIPQTY3 = Val(SFIPQTY3) + Val(OFPER)
                                    End If
                                End If
                            End If
                            Rst.MoveNext()
                        Loop
                    End If
                ElseIf P_RTYPE = 3 Then
                    ' With both sources, sale sums go to SFIPQTY4 to 6 and transfer sums to 7 to
                    ' 9. The pairs are then added into 1 to 3 for display.
                    Rst = Nothing
                    Rst = New ADODB.Recordset
                    Rst.Open("SELECT salesreturndetail.status As Status,Sale.CMRPRpl As CMRP,Sum(salesreturndetail.amount+salesreturndetail.taxamount-salesreturndetail.discount) " & _
                             "AS Amt1,Sum(salesreturndetail.Mrp*salesreturndetail.Quantity) As Amt2 FROM (sale INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN salesreturndetail " & _
                             "ON sale.invno = salesreturndetail.creditno Where (" & VarQuery & ") > (0) Group By salesreturndetail.status,Sale.CMRPRpl", con2, 3, -1)
                    i1 = 0
                    i1 = Rst.RecordCount
                    If i1 > 0 Then
                        Do While Not Rst.EOF
                            If Not IsDBNull(Rst.Fields("Amt1").Value) Then
                                OTvaldiff = Rst.Fields("Amt1").Value
                            Else
                                OTvaldiff = 0
                            End If
                            If Not IsDBNull(Rst.Fields("Amt2").Value) Then
                                BaseAmtWSD = Rst.Fields("Amt2").Value
                            Else
                                BaseAmtWSD = 0
                            End If
                            If Rst.Fields("CMRP").Value = 1 Then
                                OFPER = Val(BaseAmtWSD)
                            Else
                                OFPER = Val(OTvaldiff)
                            End If
                            If Rst.Fields("Status").Value = "F" Then
                                SFIPQTY4 = Val(SFIPQTY4) + Val(OFPER)
                            Else
                                If Rst.Fields("Status").Value = "B" Then
                                    SFIPQTY5 = Val(SFIPQTY5) + Val(OFPER)
                                Else
                                    If Rst.Fields("Status").Value = "E" Then
                                        SFIPQTY6 = Val(SFIPQTY6) + Val(OFPER)
                                    End If
                                End If
                            End If
                            Rst.MoveNext()
                        Loop
                    End If
                    If Not IsNothing(Rst) Then
                        If Rst.State = 1 Then Rst.Close()
                        Rst = Nothing
                    End If
                    Rst = Nothing
                    Rst = New ADODB.Recordset
                    Rst.Open("SELECT toutreturndetail.status As Status,Transferout.CMRPRpl As CMRP,Sum(toutreturndetail.amount+toutreturndetail.taxamount-toutreturndetail.discount) " & _
                             "AS Amt1,Sum(toutreturndetail.Mrp*toutreturndetail.Quantity) As Amt2 FROM (Transferout INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN toutreturndetail " & _
                             "ON Transferout.invno = toutreturndetail.creditno Where (" & VarToutQuery & ") > (0) Group By toutreturndetail.status,Transferout.CMRPRpl", con2, 3, -1)
                    i1 = 0
                    i1 = Rst.RecordCount
                    If i1 > 0 Then
                        Do While Not Rst.EOF
                            If Not IsDBNull(Rst.Fields("Amt1").Value) Then
                                OTvaldiff = Rst.Fields("Amt1").Value
                            Else
                                OTvaldiff = 0
                            End If
                            If Not IsDBNull(Rst.Fields("Amt2").Value) Then
                                BaseAmtWSD = Rst.Fields("Amt2").Value
                            Else
                                BaseAmtWSD = 0
                            End If
                            If Rst.Fields("CMRP").Value = 1 Then
                                OFPER = Val(BaseAmtWSD)
                            Else
                                OFPER = Val(OTvaldiff)
                            End If
                            If Rst.Fields("Status").Value = "F" Then
                                SFIPQTY7 = Val(SFIPQTY7) + Val(OFPER)
                            Else
                                If Rst.Fields("Status").Value = "B" Then
                                    SFIPQTY8 = Val(SFIPQTY8) + Val(OFPER)
                                Else
                                    If Rst.Fields("Status").Value = "E" Then
                                        SFIPQTY9 = Val(SFIPQTY9) + Val(OFPER)
                                    End If
                                End If
                            End If
                            Rst.MoveNext()
                        Loop
                    End If

                    SFIPQTY1 = Val(SFIPQTY4) + Val(SFIPQTY7)
                    SFIPQTY2 = Val(SFIPQTY5) + Val(SFIPQTY8)
                    SFIPQTY3 = Val(SFIPQTY6) + Val(SFIPQTY9)
                End If
                ' The return TOTAL row is written whenever returns were listed, even if no status
                ' matched F, B or E.
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 0
                P_Tgt.CellFontBold = True
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "TOTAL : "
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 4
                P_Tgt.CellFontBold = True
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = "S:" & Format(Val(SFIPQTY1), "########0.00")
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 5
                P_Tgt.CellFontBold = True
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = "B:" & Format(Val(SFIPQTY2), "########0.00")
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 6
                P_Tgt.CellFontBold = True
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = "E:" & Format(Val(SFIPQTY3), "########0.00")
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 8
                P_Tgt.CellFontBold = True
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 8) = Format(Val(AGRIP), "########0.00")
            End If
            If Not IsNothing(Rst) Then
                If Rst.State = 1 Then Rst.Close()
                Rst = Nothing
            End If
            Rst = Nothing
            Rst = New ADODB.Recordset
            ' Cursor type 2 here, and no count is read. The loop takes the first sno as
            ' TTotBillUsed2 and the last as TotTRBills; with no Order By, first and last follow
            ' the order in which the provider returns the rows.
            Rst.Open("SELECT Distinct companyorder.Sno As Sno  FROM companyorder INNER JOIN party ON Companyorder.salespersonno = party.pcode" & _
            " Where CompanyOrder.Sno In (" & P_TCSno & ")", con2, 2, -1)
            Do While Not Rst.EOF
                If TTotBillUsed2 = "" Then
                    TTotBillUsed2 = Rst.Fields("Sno").Value
                End If
                TotTRBills = Rst.Fields("Sno").Value
                Rst.MoveNext()
            Loop
            If Not IsNothing(Rst) Then
                If Rst.State = 1 Then Rst.Close()
                Rst = Nothing
            End If
            VarQuery = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                        "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                        "Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' " & _
                        "And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                        " And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
            VarToutQuery = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                         "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                         "Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' " & _
                         "And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                         " And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"

            ' For given versus sold, order lines give quantity plus free as Given, and sale and
            ' transfer lines give quantity plus free plus replacement as Sale. Each part fills the
            ' other measure with '0'. After UNION and ordering by product, rows of one product are
            ' adjacent and are added up on one grid row.
            ff1 = "SELECT '1' As Type4,product.pname As Product , Sum(companyorderdetail.quantity+iif(isnull(companyorderdetail.Free),0,companyorderdetail.Free)) AS Given,'0' As Sale " & _
                 "FROM ((companyorder INNER JOIN companyorderdetail ON companyorder.sno = companyorderdetail.sno) INNER JOIN product ON companyorderdetail.pno1 = product.pno1) Where CompanyOrder.Sno In (" & P_TCSno & ") GROUP BY product.pname"


            ff2 = "SELECT '2' As Type4,product.pname As Product, '0' As Given, Sum(saledetail.quantity+iif(isnull(saledetail.freequantity),0,saledetail.freequantity)+iif(isnull(saledetail.repqty),0,saledetail.repqty)) AS Sale " & _
                  "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN party ON sale.salespersonno = party.pcode) " & _
                  "INNER JOIN product ON saledetail.pno1 = product.pno1 Where iif((" & VarQuery & ")<>null,(" & VarQuery & "),0) > (0) GROUP BY product.pname"

            ff3 = "SELECT '3' As Type4,product.pname As Product, '0' As Given, Sum(Transferoutdetail.quantity+iif(isnull(Transferoutdetail.freequantity),0,Transferoutdetail.freequantity)+iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty)) AS Sale " & _
                 "FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) " & _
                 "INNER JOIN product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & VarToutQuery & ")<>null,(" & VarToutQuery & "),0) > (0) GROUP BY product.pname"
            i1 = 0
            If P_RTYPE = 1 Then
                Rst = Nothing
                Rst = New ADODB.Recordset
                ' Type 1 combines order lines with sales, type 2 with transfers, and type 3 with
                ' both.
                Rst.Open(ff1 & " UNION " & ff2 & " Order By Product", con2, 3, -1)
            ElseIf P_RTYPE = 2 Then
                Rst = Nothing
                Rst = New ADODB.Recordset
                Rst.Open(ff1 & " UNION " & ff3 & " Order By Product", con2, 3, -1)
            ElseIf P_RTYPE = 3 Then
                Rst = Nothing
                Rst = New ADODB.Recordset
                Rst.Open(ff1 & " UNION " & ff2 & " UNION " & ff3 & " Order By Product", con2, 3, -1)
            End If

            i1 = 0
            i1 = Rst.RecordCount
            If i1 > 0 Then
                PRODNAME = "" : PRODNAME1 = ""
                ' BILLS USED shows the first and last invoice of the bill list, or a single number
                ' when they match. The SNO part does the same with the order numbers.
                If FINV1 = LoadTINV Then
                    TTotBillUsed = FINV1
                Else
                    TTotBillUsed = FINV1 & " To " & LoadTINV
                End If
                If TTotBillUsed2 = TotTRBills Then
                    TotalBillsUsed = TTotBillUsed2
                Else
                    TotalBillsUsed = TTotBillUsed2 & " To " & TotTRBills
                End If
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "BILLS USED:" & TTotBillUsed
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = "SNO: " & TotalBillsUsed

                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "PRODUCT NAME"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = "GIVEN"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = "SALE"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = "UNDELIVERED"
                P_Tgt.FillStyle = DBQTY
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 0
                P_Tgt.RowSel = P_Tgt.Rows - 1
                P_Tgt.ColSel = P_Tgt.Cols - 1
                P_Tgt.FillStyle = DBFREE

                Totcounter = 0
                Gtotcounter = 0
                P_Tgt.Rows = P_Tgt.Rows + 1
                ' Totcounter and Gtotcounter are reset so that NO OF ITEMS counts only this
                ' section's rows.
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "PRODUCT NOT DELIVERED"
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 0
                P_Tgt.CellFontBold = True
                Do While Not Rst.EOF

                    PRODNAME = Rst.Fields("Product").Value
                    ' OrOpenQty records whether the previous product was fully delivered (5) or
                    ' not (0). A new product gets a new grid row only after an undelivered one;
                    ' after a fully delivered one, that row is reused and cleared. If A is given
                    ' 10 and sold 10, and B is given 10 and sold 7, B overwrites A's row and shows
                    ' 3 undelivered.
                    If Not PRODNAME = PRODNAME1 Then
                        If Val(OrOpenQty) = 0 Then
                            P_Tgt.Rows = P_Tgt.Rows + 1
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = Rst.Fields("Product").Value
                            Gtotcounter = Gtotcounter + 1
                        Else
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = Rst.Fields("Product").Value
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = 0
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = 0
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = 0
                        End If

                    End If
                    PRODNAME1 = Rst.Fields("Product").Value

                    ORGIV1 = Rst.Fields("Given").Value
                    ORSV = Rst.Fields("Sale").Value
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1)) + Val(ORGIV1)
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Format(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1)), "########0.0###")
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1))
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2)) + Val(ORSV)
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2)), "########0.0###")
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2))

                    ' Undelivered is given minus sold, recomputed after each part of the product
                    ' is added, so the value from the last part decides OrOpenQty.
                    If Val(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1))) = Val(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2))) Then
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = 0
                        OrOpenQty = 5
                    Else
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1)) - Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2))
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Format(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)), "########0.0###")
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5))
                        OrOpenQty = 0
                    End If
                    Rst.MoveNext()
                Loop
                If Gtotcounter > 1 Then
                    P_Tgt.Rows = P_Tgt.Rows + 1
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "NO OF ITEMS"
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Val(Gtotcounter)
                    P_Tgt.Row = P_Tgt.Rows - 1
                    P_Tgt.Col = 0
                    P_Tgt.CellFontBold = True
                End If

            Else
                ' With no given or sold rows, the headers are still written, followed by a NO LOAD
                ' CREATED line.
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "PRODUCT NAME"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = "GIVEN"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = "SALE"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = "UNDELIVERED"
                P_Tgt.FillStyle = DBQTY
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 0
                P_Tgt.RowSel = P_Tgt.Rows - 1
                P_Tgt.ColSel = P_Tgt.Cols - 1
                P_Tgt.FillStyle = MSHierarchicalFlexGridLib.FillStyleSettings.flexFillSingle
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "PRODUCT NOT DELIVERED"
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 0
                P_Tgt.CellFontBold = True
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "NO LOAD CREATED"
            End If
            If Not IsNothing(Rst) Then
                If Rst.State = 1 Then Rst.Close()
                Rst = Nothing
            End If
            VarQuery = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                               "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                               "Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' " & _
                               "And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                               " And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
            VarToutQuery = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                               "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                               "Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' " & _
                               "And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                               " And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"

            If P_RTYPE = 1 Then
                Rst = Nothing
                Rst = New ADODB.Recordset
                ' Replacement lines keep only detail rows with repqty above zero, grouped per
                ' product, MRP, case size and weight.
                Rst.Open("SELECT product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, " & _
                             "Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, " & _
                             "product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON " & _
                             "sale.invno = saledetail.invno)INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN " & _
                             "product ON saledetail.pno1 = product.pno1 Where iif((" & VarQuery & ")<>null,(" & VarQuery & "),0) > (0) And saledetail.repqty > (0) " & _
                             "GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, 3, -1)
            ElseIf P_RTYPE = 2 Then
                Rst = Nothing
                Rst = New ADODB.Recordset
                Rst.Open("SELECT product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, " & _
                         "Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, " & _
                         "product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON " & _
                         "Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN " & _
                         "product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & VarToutQuery & ")<>null,(" & VarToutQuery & "),0) > (0) And Transferoutdetail.repqty > (0) " & _
                         "GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, 3, -1)
            ElseIf P_RTYPE = 3 Then
                ff1 = "SELECT '1' As Type4,product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, " & _
                           "Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, " & _
                           "product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON " & _
                           "sale.invno = saledetail.invno) INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN " & _
                           "product ON saledetail.pno1 = product.pno1 Where iif((" & VarQuery & ")<>null,(" & VarQuery & "),0) > (0) And saledetail.repqty > (0) " & _
                           "GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight"
                ff2 = "SELECT '2' As Type4,product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, " & _
                        "Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, " & _
                        "product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON " & _
                        "Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN " & _
                        "product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & VarToutQuery & ")<>null,(" & VarToutQuery & "),0) > (0) And Transferoutdetail.repqty > (0) " & _
                        "GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight"
                Rst = Nothing
                Rst = New ADODB.Recordset
                Rst.Open(ff1 & " UNION " & ff2 & " Order By Product", con2, 3, -1)
            End If
            i1 = 0
            i1 = Rst.RecordCount
            If i1 > 0 Then
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "PRODUCT NAME"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = "MRP"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = "QTY"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3) = "FREE"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = "RPL"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = "TOTAL QTY"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = "CASES"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = "WEIGHT"
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 8) = "NET AMT"


                P_Tgt.FillStyle = DBQTY
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 0
                P_Tgt.RowSel = P_Tgt.Rows - 1
                P_Tgt.ColSel = P_Tgt.Cols - 1
                P_Tgt.FillStyle = DBFREE

                ' This also marks the header as written for the sales detail section.
                NOBILLS = 5
                Totcounter = 0
                Gtotcounter = 0

                P_Tgt.Rows = P_Tgt.Rows + 1
                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "REPLACEMENT DETAIL"
                P_Tgt.Row = P_Tgt.Rows - 1
                P_Tgt.Col = 0
                P_Tgt.CellFontBold = True
                Do While Not Rst.EOF
                    P_Tgt.Rows = P_Tgt.Rows + 1
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = Rst.Fields("Product").Value
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Format(Rst.Fields("Mrp").Value, "########0.00")
                    ' The replacement quantity goes under QTY. Columns 3 and 4 of the new row are
                    ' still empty and Val reads them as 0, so TOTAL QTY equals the replacement
                    ' quantity.
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Rst.Fields("Rpl").Value, "########0.0###")
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2))
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2)) + Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3)) + Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4))
                    Totcounter = Totcounter + 1
                    Gtotcounter = Gtotcounter + 1
                    Rst.MoveNext()
                Loop
                If Gtotcounter > 1 Then
                    P_Tgt.Rows = P_Tgt.Rows + 1
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "NO OF ITEMS"
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Val(Gtotcounter)
                    P_Tgt.Row = P_Tgt.Rows - 1
                    P_Tgt.Col = 0
                    P_Tgt.CellFontBold = True
                End If
            End If
            If Not IsNothing(Rst) Then
                If Rst.State = 1 Then Rst.Close()
                Rst = Nothing
            End If
            ' Sales detail runs only when P_PSaledetail reads above zero, and it lists every
            ' linked detail line, not only replacements.
            If Val(P_PSaledetail) > 0 Then
                VarQuery = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                                   "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                                   "Where CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'SALE' " & _
                                   "And Companyorder.fromdate <= Sale.Invdate And Companyorder.todate >= Sale.Invdate Or CompanyOrderbilldetails.Invno = Sale.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                                   " And CompanyOrderbilldetails.Type = 'SALE' And Companyorder.date = Sale.Invdate"
                VarToutQuery = "Select Count(CompanyOrderbilldetails.Sno) From CompanyOrderbilldetails " & _
                                   "INNER JOIN Companyorder On Companyorder.sno = CompanyOrderbilldetails.Sno " & _
                                   "Where CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ") And CompanyOrderbilldetails.Type = 'TOUT' " & _
                                   "And Companyorder.fromdate <= Transferout.Invdate And Companyorder.todate >= Transferout.Invdate Or CompanyOrderbilldetails.Invno = Transferout.Invno And CompanyOrderbilldetails.Sno In (" & P_TCSno & ")" & _
                                   " And CompanyOrderbilldetails.Type = 'TOUT' And Companyorder.date = Transferout.Invdate"

                If P_RTYPE = 1 Then
                    Rst = Nothing
                    Rst = New ADODB.Recordset
                    Rst.Open("SELECT product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, " & _
                                 "Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, " & _
                                 "product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON " & _
                                 "sale.invno = saledetail.invno)INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN " & _
                                 "product ON saledetail.pno1 = product.pno1 Where iif((" & VarQuery & ")<>null,(" & VarQuery & "),0) > (0) " & _
                                 "GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, 3, -1)
                ElseIf P_RTYPE = 2 Then
                    Rst = Nothing
                    Rst = New ADODB.Recordset
                    Rst.Open("SELECT product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, " & _
                             "Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, " & _
                             "product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON " & _
                             "Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN " & _
                             "product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & VarToutQuery & ")<>null,(" & VarToutQuery & "),0) > (0) " & _
                             "GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight Order By Product.Pname", con2, 3, -1)
                ElseIf P_RTYPE = 3 Then
                    ff1 = "SELECT '1' As Type4,product.pname As Product, saledetail.mrp As Mrp, Sum(saledetail.quantity) AS Qty, " & _
                               "Sum(saledetail.freequantity) AS Free, Sum(saledetail.repqty) AS Rpl, product.noofcase As Ncases, " & _
                               "product.Weight As Weight, Sum(saledetail.NetAmount) AS NetAmt FROM ((sale INNER JOIN saledetail ON " & _
                               "sale.invno = saledetail.invno) INNER JOIN party ON sale.salespersonno = party.pcode) INNER JOIN " & _
                               "product ON saledetail.pno1 = product.pno1 Where iif((" & VarQuery & ")<>null,(" & VarQuery & "),0) > (0) " & _
                               "GROUP BY product.pname, saledetail.mrp, product.noofcase, product.Weight"
                    ff2 = "SELECT '2' As Type4,product.pname As Product, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.quantity) AS Qty, " & _
                            "Sum(Transferoutdetail.freequantity) AS Free, Sum(Transferoutdetail.repqty) AS Rpl, product.noofcase As Ncases, " & _
                            "product.Weight As Weight, Sum(Transferoutdetail.NetAmount) AS NetAmt FROM ((Transferout INNER JOIN Transferoutdetail ON " & _
                            "Transferout.invno = Transferoutdetail.invno) INNER JOIN party ON Transferout.salespersonno = party.pcode) INNER JOIN " & _
                            "product ON Transferoutdetail.pno1 = product.pno1 Where iif((" & VarToutQuery & ")<>null,(" & VarToutQuery & "),0) > (0) " & _
                            "GROUP BY product.pname, Transferoutdetail.mrp, product.noofcase, product.Weight"
                    Rst = Nothing
                    Rst = New ADODB.Recordset
                    Rst.Open(ff1 & " UNION " & ff2 & " Order By Product", con2, 3, -1)
                End If
                i1 = 0
                i1 = Rst.RecordCount

                If i1 > 0 Then
                    ' The column header is repeated only when neither the return nor the
                    ' replacement section wrote one.
                    P_Tgt.Rows = P_Tgt.Rows + 1
                    If Val(NOBILLS) = 0 Then
                        P_Tgt.Rows = P_Tgt.Rows + 1
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "PRODUCT NAME"
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = "MRP"
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = "QTY"
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3) = "FREE"
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = "RPL"
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = "TOTAL QTY"
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = "CASES"
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = "WEIGHT"
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 8) = "NET AMT"
                        P_Tgt.FillStyle = DBQTY
                        P_Tgt.Row = P_Tgt.Rows - 1
                        P_Tgt.Col = 0
                        P_Tgt.RowSel = P_Tgt.Rows - 1
                        P_Tgt.ColSel = P_Tgt.Cols - 1
                        P_Tgt.FillStyle = DBFREE
                    End If

                    Totcounter = 0
                    Gtotcounter = 0
                    P_Tgt.Rows = P_Tgt.Rows + 1
                    P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "SALES DETAIL"
                    P_Tgt.Row = P_Tgt.Rows - 1
                    P_Tgt.Col = 0
                    P_Tgt.CellFontBold = True
                    Do While Not Rst.EOF
                        ' Uses the same quantity, case and weight layout as the returns. Here RPL
                        ' is the grouped replacement quantity and NET AMT the summed NetAmount.
                        P_Tgt.Rows = P_Tgt.Rows + 1
                        If Not IsDBNull(Rst.Fields("Ncases").Value) Then
                            NOOFCASES = Rst.Fields("NCases").Value
                        Else
                            NOOFCASES = 0
                        End If
                        If Not IsDBNull(Rst.Fields("Weight").Value) Then
                            OGPER = Rst.Fields("Weight").Value
                        Else
                            OGPER = 0
                        End If
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = Rst.Fields("Product").Value
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Format(Rst.Fields("Mrp").Value, "########0.00")
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Format(Rst.Fields("Qty").Value, "########0.0###")
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2))
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3) = Format(Rst.Fields("Free").Value, "########0.0###")
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3))
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = Format(Rst.Fields("Rpl").Value, "########0.0###")
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4))
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 2)) + Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 3)) + Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 4))
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Format(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)), "########0.0###")
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5))
                        ' For example, 30 units with 12 per case show "2-6" in column 6.
                        If Val(NOOFCASES) > 0 And Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)) > 0 Then
                            R1 = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)) / Val(NOOFCASES)
                            R1 = Fix(Val(R1))
                            R2 = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)) Mod Val(NOOFCASES)
                            R2 = Fix(Val(R2))
                            If Val(R2) > 0 Then
                                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = Val(R1) & "-" & Val(R2)
                            Else
                                P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = Val(R1)
                            End If
                        Else
                            P_Tgt.TextMatrix(P_Tgt.Rows - 1, 6) = 0
                        End If
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 5)) * Val(OGPER)
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = Format(Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7)), "########0.00")
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7) = Val(P_Tgt.TextMatrix(P_Tgt.Rows - 1, 7))
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 8) = Format(Rst.Fields("NetAmt").Value, "########0.00")
                        Totcounter = Totcounter + 1
                        Gtotcounter = Gtotcounter + 1
                        Rst.MoveNext()
                    Loop
                    If Gtotcounter > 1 Then
                        P_Tgt.Rows = P_Tgt.Rows + 1
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 0) = "NO OF ITEMS : "
                        P_Tgt.TextMatrix(P_Tgt.Rows - 1, 1) = Val(Gtotcounter)
                        P_Tgt.Row = P_Tgt.Rows - 1
                        P_Tgt.Col = 0
                        P_Tgt.CellFontBold = True
                    End If

                End If
            End If
            ' Trailing blank row after the last section.
            P_Tgt.Rows = P_Tgt.Rows + 1
        End If


        ' Reached whether or not bills were found. It closes the last recordset, and the next
        ' statement closes the connection opened at the start.
        If Not IsNothing(Rst) Then
            If Rst.State = 1 Then Rst.Close()
            Rst = Nothing
        End If

        con2.Close()

        Rst = Nothing
        GC.Collect()
    End Function
End Class
