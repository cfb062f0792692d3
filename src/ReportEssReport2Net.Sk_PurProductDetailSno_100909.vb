Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System.Drawing.Color
Imports System.Drawing.Font
Imports System.Drawing.FontStyle
Imports Microsoft.VisualBasic.Compatibility
Imports NorneNor.SK_ModGlobal
Imports NorneNor.SK_ModGlobal2
Imports NorneNor.ModRep
Imports MSHierarchicalFlexGridLib

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills the form's grid with product rows from the chosen purchase and transfer-in bills.
    ''' P_TSno must already be a quoted, comma-separated list of Type-Sno keys such as 'A-1','A-2'.
    ''' It is pasted into both IN clauses as given. The date arguments only feed the titles, and the
    ''' other passed values are not read here.
    ''' </summary>
    Public Sub Sk_PurProductDetailSno_100909(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TSno As Object, ByVal P_RPrefix As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs. A failed field read or
        ' comparison can therefore leave a cell empty or a row unwritten instead of stopping the
        ' report.
        On Error Resume Next
        Dim Ors As New clsPmsErrorLog
        Dim Lor As New ADODB.Connection
        Lor.Open(constring)
        Dim i As Integer, Sql As String, Sql1 As String, pDATETEXT As String, Rload As Integer, J As Object, XQty As Double, Rcnt As Long
        Dim Cnt As Integer
        Dim RsRep As New ADODB.Recordset
        ' A non-zero letterformat hides the form. It also skips the progress window and its cancel
        ' check further down.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Purchase Product Wise Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        myform.Text = "Purchase Product Detail (Special Report)"
        With myform
            ' Clearing and resetting to one row leaves only the header row. The loop below then
            ' appends data rows from row 1 on.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(10)
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PCODE")
            .MSHFlexGrid1.set_ColWidth(0, 1000) : .MSHFlexGrid1.set_ColAlignment(0, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(1, 3000) : .MSHFlexGrid1.set_ColAlignment(1, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "M.R.P")
            .MSHFlexGrid1.set_ColWidth(2, 1500) : .MSHFlexGrid1.set_ColAlignment(2, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "SALE RATE")
            .MSHFlexGrid1.set_ColWidth(3, 1500) : .MSHFlexGrid1.set_ColAlignment(3, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "PUR RATE")
            .MSHFlexGrid1.set_ColWidth(4, 1500) : .MSHFlexGrid1.set_ColAlignment(4, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "TRADE RATE")
            .MSHFlexGrid1.set_ColWidth(5, 1500) : .MSHFlexGrid1.set_ColAlignment(5, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 6, "PNO")
            .MSHFlexGrid1.set_ColWidth(6, 1000) : .MSHFlexGrid1.set_ColAlignment(6, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 7, "COMPANY")
            .MSHFlexGrid1.set_ColWidth(7, 3000) : .MSHFlexGrid1.set_ColAlignment(7, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 8, "GROUP")
            .MSHFlexGrid1.set_ColWidth(8, 2000) : .MSHFlexGrid1.set_ColAlignment(8, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 9, "S NO")
            .MSHFlexGrid1.set_ColWidth(9, 1500) : .MSHFlexGrid1.set_ColAlignment(9, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
        End With

        ' The Qty sum adds billed, free and replacement quantities, with a null free or
        ' replacement quantity counted as 0. Grouping by product, all four rates and the bill
        ' gives one row per distinct price line in each bill.
        Sql = "Select Product.Pno As Pno, Product.Pname As Product,Format(Purchasedetail.Mrp,'########0.00##') As Mrp, " & _
        "Format(Purchasedetail.Salerate,'########0.00##') As Srate,  " & _
        "Format(Purchasedetail.Purchaserate,'########0.00##') As Prate,Format(Purchasedetail.Traderate,'########0.00##') As Trate,  " & _
        "Purchasedetail.Pno1 As Pno1  ,Party.Pname As Company,Product.Groupname As Groupname,Purchase.type + '-' + Purchase.Sno As PSno , " & _
        "Sum(Purchasedetail.Qtybilled+iif(isnull(Purchasedetail.QtyFree),0,Purchasedetail.QtyFree)+iif(isnull(Purchasedetail.QtyRepl),0,Purchasedetail.QtyRepl)) As Qty " & _
        "From ((Purchase Inner Join Purchasedetail On Purchase.Sno = Purchasedetail.Sno) " & _
        "INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1)LEFT JOIN Party On Product.Company = Party.Pcode " & _
        "Where Purchase.Type + '-' + Purchase.Sno In (" & P_TSno & ") " & _
        " Group By Product.Pno , Product.Pname, Purchasedetail.Mrp, Purchasedetail.Salerate, Purchasedetail.Purchaserate, Purchasedetail.Traderate, Purchasedetail.Pno1,Party.Pname,Product.Groupname,Purchase.type,Purchase.Sno"

        ' This query matches the purchase query column for column, so the two can be joined by
        ' UNION. The same P_TSno list filters it.
        Sql1 = "Select Product.Pno As Pno, Product.Pname As Product,Format(Transferindetail.Mrp,'########0.00##') As Mrp," & _
        "Format(Transferindetail.Salerate,'########0.00##') As Srate,Format(Transferindetail.Purchaserate,'########0.00##') As Prate,Format(Transferindetail.Traderate,'########0.00##') As Trate," & _
        "Transferindetail.Pno1 As Pno1,Party.Pname As Company,Product.Groupname As Groupname,Transferin.type + '-' + Transferin.Sno As PSno," & _
        "Sum(Transferindetail.Qtybilled+iif(isnull(Transferindetail.QtyFree),0,Transferindetail.QtyFree)+iif(isnull(Transferindetail.QtyRepl),0,Transferindetail.QtyRepl)) As Qty " & _
        "From ((Transferin Inner Join Transferindetail On Transferin.Sno = Transferindetail.Sno) " & _
        "INNER JOIN Product On Transferindetail.Pno1 =Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode " & _
        "Where Transferin.Type + '-' + Transferin.Sno In (" & P_TSno & ") " & _
        " Group By Product.Pno , Product.Pname, Transferindetail.Mrp, Transferindetail.Salerate, Transferindetail.Purchaserate, Transferindetail.Traderate, Transferindetail.Pno1,Party.Pname,Product.Groupname,Transferin.type,Transferin.Sno"

        RsRep = Nothing
        RsRep = New ADODB.Recordset
        ' UNION, unlike UNION ALL, merges rows that are equal in every column. The outer ORDER BY
        ' sorts the combined result by product name. A static cursor makes RecordCount return the
        ' real row count.
        RsRep.Open(Sql & " UNION " & Sql1 & " Order By Product", Lor, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Rload = RsRep.RecordCount
        pDATETEXT = "Purchase Product Wise Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        If letterformat = 0 Then
            ' With letterformat non-zero, Cnt stays 0. That 0 is what reaches pmsCloseProcess at
            ' the end.
            Cnt = pmsSetProcess("Please Wait !!! Preparing Report.....", pDATETEXT)
        End If
        If Rload > 0 Then
            Rcnt = RsRep.RecordCount
            Do While Not RsRep.EOF
                If letterformat = 0 Then
                    ' A True status ends the report at once. The recordset, connection and
                    ' progress window are closed first, and the user log is not written.
                    If pmsProcessStatus(Cnt, "") Then
                        RsRep.Close()
                        Lor.Close()
                        pmsCloseProcess(Cnt)
                        Exit Sub
                    End If
                End If
                ' Qty is cut to a whole number toward zero. For example, 2.7 gives 2 and 0.4 gives
                ' 0. A zero, negative or missing Qty gives 0, so that record adds no rows.
                If RsRep.Fields("Qty").Value > 0 Then
                    XQty = RsRep.Fields("Qty").Value
                    XQty = Fix(Val(XQty))
                Else
                    XQty = 0
                End If
                If Val(XQty) > 0 Then
                    ' The record is repeated once per unit. A Qty of 3 writes three identical grid
                    ' rows, one per item, rather than a single row showing the quantity.
                    For J = 1 To Val(XQty)
                        ' Rows is read before it is raised, so i is the index of the newly added
                        ' last row.
                        i = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = i + 1
                        ' Each cell is written only when its value is present or positive. A zero
                        ' rate or an empty name leaves that cell blank.
                        If Not IsDBNull(RsRep.Fields("Pno").Value) Then myform.MSHFlexGrid1.set_TextMatrix(i, 0, RsRep.Fields("Pno").Value)
                        If RsRep.Fields("Product").Value <> "" Then myform.MSHFlexGrid1.set_TextMatrix(i, 1, RsRep.Fields("Product").Value)
                        If RsRep.Fields("Mrp").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(i, 2, RsRep.Fields("Mrp").Value)
                        If RsRep.Fields("Srate").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(i, 3, RsRep.Fields("Srate").Value)
                        If RsRep.Fields("Prate").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(i, 4, RsRep.Fields("Prate").Value)
                        If RsRep.Fields("Trate").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(i, 5, RsRep.Fields("Trate").Value)
                        If RsRep.Fields("Pno1").Value > 0 Then myform.MSHFlexGrid1.set_TextMatrix(i, 6, RsRep.Fields("Pno1").Value)
                        If RsRep.Fields("Company").Value <> "" Then myform.MSHFlexGrid1.set_TextMatrix(i, 7, RsRep.Fields("Company").Value)
                        If RsRep.Fields("Groupname").Value <> "" Then myform.MSHFlexGrid1.set_TextMatrix(i, 8, RsRep.Fields("Groupname").Value)
                        If RsRep.Fields("PSno").Value > "" Then myform.MSHFlexGrid1.set_TextMatrix(i, 9, RsRep.Fields("PSno").Value)
                    Next
                End If
                RsRep.MoveNext()
            Loop
        End If
        ' State 1 is the open state, so only an open recordset gets closed.
        If Not IsNothing(RsRep) Then
            If RsRep.State = 1 Then RsRep.Close()
            RsRep = Nothing
        End If
        ' One blank row is added after the data. Row and Col then put the current cell on the
        ' first data row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0

        ' Only the first 200 characters of the title are passed to the user log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(Cnt)
        myform = Nothing
        Lor.Close()
        RsRep = Nothing
        System.GC.Collect()
    End Sub
End Class
