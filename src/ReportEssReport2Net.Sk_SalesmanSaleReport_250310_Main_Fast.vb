Imports ADODB
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports PmsReportDesigner2Net
Imports PmsReportMasters2Net
Imports PmsReportTrans2Net
Imports PmsReportOthers2Net
Imports PmsEssReportDesigner2Net
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Provides helpers for the salesman sale reports: splitting a quantity into cases and loose
    ''' units, summarising a company order's linked invoice numbers, working out an opening quantity
    ''' balance for salespersons and products, and loading the sale and transfer-out invoices of the
    ''' orders a user picks into the Temp table. Each database helper opens its own ADODB connection
    ''' from constring and closes it before returning. Under On Error Resume Next, a failing
    ''' statement is skipped and the method carries on. Sk_SalesmanBillsToTemp reads the selection
    ''' grid that Sk_LoadCusparty fills. It also empties Temp before inserting, so rows from an
    ''' earlier call do not survive.
    ''' </summary>
    Public Function CaseConvFull(ByVal noofcase As Integer, ByVal Qty As Double, Optional ByVal ReturnType As Integer = 0) As Object
        On Error Resume Next
        Dim obj As New clsPmsErrorLog
        Dim Caseconvstr As String = ""
        Dim mCase As Double = 0
        Dim mbottle As Double = 0
        mCase = noofcase
        mbottle = Qty
        ' Splits a bottle count into cases of noofcase bottles. With 25 bottles and 12 per case,
        ' ReturnType 0 gives "2-1", ReturnType 1 gives "2", and ReturnType 2 gives "1". ReturnType
        ' 2 yields an empty string when there is no remainder, and any other ReturnType also
        ' yields an empty string. A zero quantity, or a case size of 0 or less, returns "0".
        If mbottle <> 0 And mCase > 0 Then
            If ReturnType = 0 Then
                ' Str puts a leading space before a non-negative number, and LTrim removes it.
                Caseconvstr = LTrim(Str(Int((mbottle / mCase))))
                Caseconvstr = Caseconvstr & "-" & LTrim(Str(Int(mbottle Mod mCase)))
            Else
                If ReturnType = 1 Then
                    Caseconvstr = LTrim(Str(Int((mbottle / mCase))))
                Else
                    If ReturnType = 2 Then
                        If Int(mbottle Mod mCase) > 0 Then
                            Caseconvstr = LTrim(Str(Int(mbottle Mod mCase)))
                        End If
                    End If
                End If
            End If
        Else
            Caseconvstr = "0"
        End If
        Return Caseconvstr
    End Function
    Public Function Sk_GetCompOrderBilldetails(ByVal constring As String, ByVal P_Sno As Object, Optional ByVal P_Type As Long = 0) As Object
        On Error Resume Next
        Dim obj As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        Dim QStr1 As String
        Dim Sno1 As String
        Dim RetStr As String
        Dim OldBillno As String

        Dim OrderBillnoB As String
        Dim OrderBillnoT As String
        Dim OrderBillnoC As String

        Dim i As Integer
        Dim Irecord As Double

        Dim OrderRs1 As New ADODB.Recordset
        ' P_Sno is a comma list of order serial numbers that goes straight into the IN list, so
        ' quotes are stripped from it first.
        Sno1 = Replace(P_Sno, "'", "")
        QStr1 = ("SELECT * From CompanyOrderbilldetails Where Sno IN (" & Sno1 & ") Order By Len(Invno),Invno")

        OrderRs1 = Nothing
        OrderRs1 = New ADODB.Recordset
        ' Ordering by length first, then by value, puts numeric-looking invoice numbers in numeric
        ' order, so "9" comes before "10".
        OrderRs1.Open("SELECT * From CompanyOrderbilldetails Where Sno IN (" & Sno1 & ") Order By Len(Invno),Invno", Cn, 3, -1)
        i = OrderRs1.RecordCount
        If i > 0 Then
            Do While Not OrderRs1.EOF
                ' OldBillno keeps the first invoice of the sorted set. OrderBillnoC is overwritten
                ' on every row and so ends up holding the last one.
                If OldBillno = "" Then
                    OldBillno = OrderRs1.Fields!Invno.Value
                End If
                ' SALE and TOUT rows go to separate comma lists. Rows of any other type only
                ' affect the first and last invoice used for the range.
                If OrderRs1.Fields!Type.Value = "SALE" Then
                    If OrderBillnoB = "" Then
                        OrderBillnoB = OrderRs1.Fields!Invno.Value
                    Else
                        OrderBillnoB = OrderBillnoB & "," & OrderRs1.Fields!Invno.Value
                    End If
                Else
                    If OrderRs1.Fields!Type.Value = "TOUT" Then
                        If OrderBillnoT = "" Then
                            OrderBillnoT = OrderRs1.Fields!Invno.Value
                        Else
                            OrderBillnoT = OrderBillnoT & "," & OrderRs1.Fields!Invno.Value
                        End If
                    End If
                End If

                OrderBillnoC = OrderRs1.Fields!Invno.Value
                OrderRs1.MoveNext()
            Loop
            ' P_Type 0 always places the separator between the lists, even when one is empty.
            ' P_Type 1 adds "::" only when transfer invoices exist. P_Type 2 gives a range, so
            ' invoices 5, 6 and 9 return "5 To 9", and a single invoice returns just "5". With no
            ' rows, or another P_Type, RetStr is returned unassigned.
            If P_Type = 0 Then
                RetStr = OrderBillnoB & "|:|:|" & OrderBillnoT
            Else
                If P_Type = 1 Then
                    If OrderBillnoT <> "" Then
                        RetStr = OrderBillnoB & "::" & OrderBillnoT
                    Else
                        RetStr = OrderBillnoB
                    End If
                Else
                    If P_Type = 2 Then
                        If OldBillno = OrderBillnoC Then
                            RetStr = OldBillno
                        Else
                            RetStr = OldBillno & " To " & OrderBillnoC
                        End If
                    End If
                End If
            End If
        End If
        If IsNothing(OrderRs1) = False Then
            If OrderRs1.State = 1 Then OrderRs1.Close()
            OrderRs1 = Nothing
        End If
        If Cn.State = 1 Then Cn.Close()
        Return RetStr
    End Function
    ''' <summary>
    ''' Nets quantities for the given salespersons and products from the day before the company's
    ''' yearfrom through the day before cdt_2. Company orders and transfer-outs add to the balance,
    ''' while order-ins and sales subtract from it. For example, orders of 100, order-ins of 10,
    ''' sales of 60 and transfer-outs of 5 give 35.
    ''' </summary>
    Public Function Nk_OpennigBalance(ByVal cdt_2 As Date, ByVal form11var As Object, ByVal ppno As Object, ByVal constring As String) As Object
        On Error Resume Next
        Dim obj As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim openbalance As Double = 0
        Dim orderRs2 As New ADODB.Recordset
        Dim orderRs3 As New ADODB.Recordset
        Dim qstr2 As String
        qstr2 = "SELECT yearfrom, yearto,prefix From company"
        orderRs2 = Nothing
        orderRs2 = New ADODB.Recordset
        orderRs2.Open(qstr2, cn, 3, -1)
        Dim yrfromdate As Date
        ' Only the first company row is read, and the window starts one day before its yearfrom.
        yrfromdate = CDate(orderRs2.Fields("yearfrom").Value).AddDays(-1)
        If orderRs2.State = ADODB.ObjectStateEnum.adStateOpen Then orderRs2.Close()
        ' For example, a yearfrom of 1 April gives a start of 31 March, so a cdt_2 of 20 March
        ' returns 0 without running any query.
        If yrfromdate > cdt_2 Then
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
            Return openbalance
        End If
        Dim cdt1 As String
        Dim cdt2 As String
        cdt1 = Format(yrfromdate, "MM\/dd\/yyyy")
        cdt2 = Format(cdt_2.AddDays(-1), "MM\/dd\/yyyy")
        ' A null free quantity counts as 0. Sum returns Null when no rows match, and that case is
        ' checked below.
        qstr2 = "select sum(companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free))as isqty from companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno where companyorder.salespersonno in (" & form11var & ") and companyorder.date between # " & cdt1 & "# and # " & cdt2 & "#  and companyorderdetail.pno1 in(" & ppno & ")"
        orderRs3 = Nothing
        orderRs3 = New ADODB.Recordset
        orderRs3.Open(qstr2, cn, 3, -1)
        ' A Null total is skipped, so a table with no matching rows leaves the balance unchanged.
        If IsDBNull(orderRs3.Fields("isqty").Value) = False Then
            openbalance = openbalance + Val(orderRs3.Fields("isqty").Value)
        End If
        If IsNothing(orderRs3) = False Then
            If orderRs3.State = 1 Then orderRs3.Close()
            orderRs3 = Nothing
        End If
        qstr2 = "select sum(OrderIndetail.quantity+iif(isnull(OrderIndetail.free),0,OrderIndetail.free))as isqty from OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno where OrderIn.salespersonno in(" & form11var & ") and OrderIn.date between # " & cdt1 & "# and # " & cdt2 & "# and OrderIndetail.pno1 in(" & ppno & " )"
        orderRs3 = Nothing
        orderRs3 = New ADODB.Recordset
        orderRs3.Open(qstr2, cn, 3, -1)
        If IsDBNull(orderRs3.Fields("isqty").Value) = False Then
            openbalance = openbalance - Val(orderRs3.Fields("isqty").Value)
        End If
        If IsNothing(orderRs3) = False Then
            If orderRs3.State = 1 Then orderRs3.Close()
            orderRs3 = Nothing
        End If
        ' Sales and transfer-outs count quantity, free quantity and replacement quantity, each
        ' null treated as 0.
        qstr2 = "select sum(saledetail.quantity+iif(isnull(saledetail.freequantity),0,saledetail.freequantity)+iif(isnull(saledetail.repqty),0,saledetail.repqty)) as isqty from (saledetail left join sale on sale.invno=saledetail.invno) where sale.salespersonno in(" & form11var & ") and sale.invdate between # " & cdt1 & "# and # " & cdt2 & "# and saledetail.pno1 in (" & ppno & " )"
        orderRs3 = Nothing
        orderRs3 = New ADODB.Recordset
        orderRs3.Open(qstr2, cn, 3, -1)
        If IsDBNull(orderRs3.Fields("isqty").Value) = False Then
            openbalance = openbalance - Val(orderRs3.Fields("isqty").Value)
        End If
        If IsNothing(orderRs3) = False Then
            If orderRs3.State = 1 Then orderRs3.Close()
            orderRs3 = Nothing
        End If
        qstr2 = "select sum(transferoutdetail.quantity+iif(isnull(transferoutdetail.freequantity),0,transferoutdetail.freequantity)+iif(isnull(transferoutdetail.repqty),0,transferoutdetail.repqty)) as isqty from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno) where transferout.salespersonno in(" & form11var & ") and transferout.invdate between # " & cdt1 & "# and # " & cdt2 & "# and transferoutdetail.pno1 in (" & ppno & " )"
        orderRs3 = Nothing
        orderRs3 = New ADODB.Recordset
        orderRs3.Open(qstr2, cn, 3, -1)
        If IsDBNull(orderRs3.Fields("isqty").Value) = False Then
            openbalance = openbalance + Val(orderRs3.Fields("isqty").Value)
        End If
        If IsNothing(orderRs3) = False Then
            If orderRs3.State = 1 Then orderRs3.Close()
            orderRs3 = Nothing
        End If


        If IsNothing(orderRs3) = False Then
            If orderRs3.State = 1 Then orderRs3.Close()
            orderRs3 = Nothing
        End If
        If cn.State = 1 Then cn.Close()
        Return openbalance
    End Function
    ''' <summary>
    ''' Lists company orders dated in the range that have bill details, optionally limited to the
    ''' given salespersons. It shows them in a selection grid, then loads the invoices linked to the
    ''' chosen orders into Temp. It returns the chosen order numbers as a comma list.
    ''' </summary>
    Public Function Sk_SalesmanBillsToTemp(ByVal P_Salespersonno As String, ByVal P_Date1 As Date, ByVal P_Date2 As Date, ByVal constring As String, Optional ByVal ChallanSettle As Object = 0, Optional ByVal C_BeforeAfter As Object = 0) As Object
        On Error Resume Next
        Dim obj As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        Dim Qstr1 As String
        Dim dt1 As String
        Dim dt2 As String
        Dim RsCount As Integer
        Dim OrderRs1 As New ADODB.Recordset
        Dim Qstr2 As String = ""
        Dim scrno As String
        Dim selectedstr As String
        Dim k As Object
        dt1 = Format(P_Date1, "MM\/dd\/yyyy")
        dt2 = Format(P_Date2, "MM\/dd\/yyyy")
        ' An empty P_Salespersonno drops the salesperson filter, so all salespersons are included.
        If P_Salespersonno <> "" Then
            Qstr2 = "SELECT DISTINCT companyorder.sno  FROM companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno Where CompanyOrder.salespersonno in (" & P_Salespersonno & ") And companyorder.date Between #" & dt1 & "# And #" & dt2 & "#  Order BY companyorder.sno"
        Else
            Qstr2 = "SELECT DISTINCT companyorder.sno FROM companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno Where companyorder.date Between #" & dt1 & "# And #" & dt2 & "# Order BY companyorder.sno"
        End If
        Qstr1 = Qstr2
        OrderRs1 = Nothing
        OrderRs1 = New ADODB.Recordset
        OrderRs1.Open(Qstr1, Cn, 3, -1)
        RsCount = OrderRs1.RecordCount
        ' With no matching orders, the method returns "" and leaves Temp untouched.
        If Val(RsCount) = 0 Then
            OrderRs1.Close()
            If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then Cn.Close()
            Return ""
        Else
            scrno = "Select Invoice Type"
            Sk_LoadCusparty(Qstr2, 0, "Select Sno", "4000", "1", 1, Cn, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, scrno, "", "", False)
            ' A grid holding only its header row also returns "" before Temp is changed.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                If OrderRs1.State = ADODB.ObjectStateEnum.adStateOpen Then OrderRs1.Close()
                If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then Cn.Close()
                Return ""
            End If
            Dim JJ As Integer = 0
            For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' A 1 in column 1 marks a ticked row, and column 2 holds that row's order number.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 1) = 1 Then
                    If selectedstr = "" Then
                        selectedstr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2)
                    Else
                        selectedstr = selectedstr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2)
                    End If
                    JJ = JJ + 1
                End If
            Next
            ' If no row is ticked, every listed order is taken.
            If JJ = 0 Then
                For k = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If selectedstr = "" Then
                        selectedstr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2)
                    Else
                        selectedstr = selectedstr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(k, 2)
                    End If
                Next
            End If
        End If
        If IsNothing(OrderRs1) = False Then
            If OrderRs1.State = 1 Then OrderRs1.Close()
            OrderRs1 = Nothing
        End If
        OrderRs1 = Nothing
        OrderRs1 = New ADODB.Recordset
        ' Temp is emptied first, then refilled. dlong is 1 for sale invoices and 2 for
        ' transfer-out invoices, and each invoice is stored once per type.
        OrderRs1.Open("Delete * From Temp", Cn, 3, -1)
        OrderRs1 = Nothing
        OrderRs1 = New ADODB.Recordset
        OrderRs1.Open("INSERT INTO temp ( dstring,dlong ) SELECT DISTINCT Sale.invno,1 FROM Sale INNER JOIN CompanyOrderbilldetails ON Sale.invno = CompanyOrderbilldetails.Invno Where CompanyOrderbilldetails.Sno In (" & selectedstr & ") And CompanyOrderbilldetails.Type = 'SALE' Order By Sale.Invno", Cn, 3, -1)
        OrderRs1 = Nothing
        OrderRs1 = New ADODB.Recordset
        OrderRs1.Open("INSERT INTO temp ( dstring,dlong ) SELECT DISTINCT Transferout.invno,2 FROM Transferout INNER JOIN CompanyOrderbilldetails ON Transferout.invno = CompanyOrderbilldetails.Invno Where CompanyOrderbilldetails.Sno In (" & selectedstr & ") And CompanyOrderbilldetails.Type = 'TOUT' Order By Transferout.Invno", Cn, 3, -1)
        If IsNothing(OrderRs1) = False Then
            If OrderRs1.State = 1 Then OrderRs1.Close()
            OrderRs1 = Nothing
        End If
        Dim f = selectedstr
        Cn.Close()
        Return f
    End Function
    ''' <summary>
    ''' Returns "1" when Array.Find locates an element that searcher.Matches accepts, and "0"
    ''' otherwise. When nothing matches, Find returns Nothing, which equals "" in VB. A matching
    ''' element that is itself empty also gives "0". This method has no error handler, so exceptions
    ''' reach the caller.
    ''' </summary>
    Public Function MR_Searchstr(ByVal arr As String(), ByVal ustr As String)
        Dim searcher As New SearchFilter
        searcher.Keyword = ustr
        Dim ctr As Integer = 0
        Dim a As String = ""
        a = Array.Find(arr, New Predicate(Of String)(AddressOf searcher.Matches))
        If a = "" Then
            Return "0"
        Else
            Return "1"
        End If
    End Function
    Public Function Sk_SalesmanSaleReport_250310_Main_Fast(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        ' Redraw is switched off while the main report fills the grid. Because of Resume Next, it
        ' is switched back on even if that call raises an error.
        myform.MSHFlexGrid1.Redraw = False
        Dim RetVal = Sk_SalesmanSaleReport_250310_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat, True)
        myform.MSHFlexGrid1.Redraw = True
        Return RetVal
    End Function
End Class
