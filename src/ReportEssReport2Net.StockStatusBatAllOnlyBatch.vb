Imports System.Drawing

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Lists stock rows for the chosen batches, one grid row per stock row with its quantity, the
    ''' chosen rate and the amount, then a yellow TOTAL row. StockStatusBatAllOnlyBatch_Main calls
    ''' it with p_tprod1 as the quoted batch list, RRR as the ticked rate name and
    ''' PmsChkRetailPharma as 1 when Check2 is ticked. cdt1 and cdt2 only appear in the progress
    ''' message; p_Dt1, p_Dt2, RptMenuPath and RptLegend are not read.
    ''' </summary>
    Public Sub StockStatusBatAllOnlyBatch(ByVal myform As Object, _
                            ByVal constring As String, _
                            ByVal p_Dt1 As String, _
                            ByVal p_Dt2 As String, _
                            ByVal cdt1 As Date, _
                            ByVal cdt2 As Date, _
                            ByVal p_tprod1 As Object, _
                            ByVal RRR As String, _
                            ByVal LoginOperator As String, _
                            Optional ByVal RptMenuPath As String = "", _
                            Optional ByVal RptLegend As String = "", _
                            Optional ByVal letterformat As Integer = 0, _
                            Optional PmsChkRetailPharma As Integer = 0)

        ' Any failing statement is skipped and the next one runs, so a missing field or a failed
        ' query leaves earlier values in place instead of stopping the report.
        On Error Resume Next
        Dim Sql As String
        Dim mItems As String
        Dim MQty, mRate, mTQty, mTProduct As Double
        Dim mBatchNo As String
        Dim mPno As Long
        Dim mPname, mGroupName, mCompany As String
        Dim I As Integer

        Dim ErroLog As New clsPmsErrorLog

        Dim rdcon As New ADODB.Connection
        rdcon.Open(constring)

        Dim rdocmd As Integer
        Dim ProcessStatus, ProcessMessage As String
        Dim CurCnt, TotCnt As Integer
        Dim CurCntl, TotCntl As Long
        Dim mRowCnt As Integer
        Dim mColCnt As Integer
        Dim MsHFlexGrid1Cols(8) As String

        Dim MsHFlexGrid1 As Object
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset

        ' letterformat 0 shows the form and also turns on the progress dialog in the loop below;
        ' any other value builds the grid on a hidden form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "||Stock Report Batch Wise All Only Batch||"
        myform.Label3.Text = "Stock Report " + BatchName(constring) + " Wise Only"

        MsHFlexGrid1 = myform

        ' Only rows with quantity above zero and a product type of G, empty or null are listed.
        ' p_tprod1 is inserted as it is, so it must already be a comma-separated list of quoted
        ' batch names such as 'B1','B7'. The left joins keep stock rows whose product or company
        ' is missing.
        Sql = "select stock.*,product.pname AS PRODUCTNAME,product.groupname,party.pname AS COMPANY from (stock LEFT JOIN product ON product.pno1=stock.pno1)LEFT JOIN party ON party.pcode=product.company where (Product.producttype ='G' or Product.producttype ='' or Product.producttype is NULL )  and quantity > 0 and batchno in(" & p_tprod1 & ") order by product.pname, product.pno1"

        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(Sql, rdcon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        I = 0
        ' Two rows to start, the header and the first data row; each data row then adds one, so a
        ' spare empty row always sits below the last row written.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(8)
        myform.mshflexgrid1.fixedrows = 1

        MsHFlexGrid1Cols(1) = "NO"
        MsHFlexGrid1Cols(2) = "PRODUCT NAME"
        MsHFlexGrid1Cols(3) = "GROUP NAME"
        MsHFlexGrid1Cols(4) = "COMPANY NAME"
        MsHFlexGrid1Cols(5) = BatchName(constring)
        MsHFlexGrid1Cols(6) = "QTY"
        MsHFlexGrid1Cols(7) = RRR
        MsHFlexGrid1Cols(8) = "AMT"

        ' Header texts sit in elements 1 to 8 of the array and go to grid columns 0 to 7; element
        ' 0 is unused.
        For I = 0 To 7
            myform.MSHFlexGrid1.set_TextMatrix(0, I, MsHFlexGrid1Cols(I + 1))
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)

        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)

        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)

        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)

        mRowCnt = 1
        I = 0


        If rs1.RecordCount > 0 Then rs1.MoveFirst()
        mTProduct = 0
        mTQty = 0
        Dim ttInt As Double = 0
        Dim ttSt As Double = 0
        Dim m_ttInt As Double = 0
        Dim m_ttSt As Double = 0

        TotCntl = rs1.RecordCount


        While Not rs1.EOF
            If letterformat = 0 Then
                CurCnt = rs1.AbsolutePosition
                CurCntl = CurCnt


                ProcessMessage = "Batch Wise All, Only Batch Wise From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
                ' The first record opens the progress dialog and every later record polls it. A
                ' cancel closes rs1, the connection and the dialog and leaves the grid as far as
                ' it got.
                If Val(CurCntl) = 1 Then
                    rdocmd = pmsSetProcess("Please Wait !!! Preparing Report.....", ProcessMessage)
                Else
                    If pmsProcessStatus(rdocmd, "") = True Then
                        rs1.Close()
                        rdcon.Close()
                        Call pmsCloseProcess(rdocmd)
                        Exit Sub
                    End If
                End If

                ProcessStatus = "Gathering Information....."
            End If
            mPno = rs1.Fields("pno1").Value
            mBatchNo = rs1.Fields("batchno").Value

            ' A second query per row fetches every stock row of the same product and batch ordered
            ' by pno2; only its first record supplies the rate, while the quantity still comes
            ' from the outer row. Doubling quotes keeps a batch name with an apostrophe a valid
            ' literal.
            Sql = "select stock.* from stock WHERE pno1=" + LTrim(RTrim(Str(mPno))) + " and batchno='" + Replace(LTrim(RTrim(mBatchNo)), "'", "''") + "' order by pno2 asc"
            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(Sql, rdcon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 0, LTrim(Str(rs1.Fields("pno1").Value)))
            myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 1, rs1.Fields("productname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 2, rs1.Fields("groupname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 3, rs1.Fields("company").Value)
            myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 4, rs1.Fields("batchno").Value)
            ' With the retail pharma choice the quantity column shows the text returned by
            ' pmsStockChangeWithStripAndTAb instead of a number, and the two parts around its
            ' hyphen are summed separately for the total; otherwise the plain quantity is summed
            ' into mTProduct.
            If PmsChkRetailPharma = 1 Then
                Dim readdiv As String
                Dim SPL() As String

                Dim MTPQ As Double = 0
                ' Formatting and then converting back rounds the quantity to at most three
                ' decimals, for example 2.34567 becomes 2.346.
                MTPQ = Format(rs1.Fields("quantity").Value, "########0.0##")


                readdiv = pmsStockChangeWithStripAndTAb(CInt(mPno), MTPQ)
                myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 5, readdiv)
                Dim ttInt_ As Double = 0
                Dim ttSt_ As Double = 0
                ' The text before the hyphen goes to m_ttInt and the text after it to m_ttSt, so
                ' the total row can show the two sums joined by a hyphen.
                SPL = Split(readdiv, "-")
                ttInt_ = SPL(0)
                ttSt_ = SPL(1)
                m_ttInt = m_ttInt + ttInt_
                m_ttSt = m_ttSt + ttSt_

            Else
                myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 5, Format(rs1.Fields("quantity").Value, "########0.0##"))
                mTProduct = mTProduct + rs1.Fields("quantity").Value
            End If
            ' Reset on every row so that, with errors skipped, a rate that cannot be read shows as
            ' 0 instead of the previous row's rate.
            mRate = 0
            ' RRR is matched against the rate names offered by StockStatusBatAllOnlyBatch_Main; an
            ' empty or unknown name falls back to the purchase rate.
            If RRR = "PURCHASE RATE" Then
                mRate = rs.Fields("purchaserate").Value
            ElseIf RRR = "SALE RATE" Then
                mRate = rs.Fields("salerate").Value
            ElseIf RRR = "TRADE RATE" Then
                mRate = rs.Fields("traderate").Value
            ElseIf RRR = "INST RATE" Then
                mRate = rs.Fields("instrate").Value
            ElseIf RRR = "NET RATE" Then
                mRate = rs.Fields("netrate").Value
            ElseIf RRR = "MRP RATE" Then
                mRate = rs.Fields("mrp").Value
            Else
                mRate = rs.Fields("purchaserate").Value
            End If

            If IsDBNull(mRate) Then
                myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 6, "0.00")
                myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 7, "0.00")

            Else
                myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 6, Format(mRate, "########0.00"))
                ' Amount is rate times the outer row's quantity, for example 12.50 times 4 gives
                ' 50.00. It is added to mTQty, which holds the total shown under AMT.
                myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 7, Format(mRate * rs1.Fields("quantity").Value, "########0.00"))
                mTQty = mTQty + (mRate * rs1.Fields("quantity").Value)
            End If

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            mRowCnt = mRowCnt + 1
            I = I + 1
            If Not IsNothing(rs) Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If
            rs1.MoveNext()

        End While

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        mRowCnt = mRowCnt + 1
        myform.mshflexgrid1.row = mRowCnt
        myform.mshflexgrid1.col = 1
        myform.mshflexgrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 1, "TOTAL : " + LTrim(Str(I)))

        myform.mshflexgrid1.row = mRowCnt
        myform.mshflexgrid1.col = 5
        myform.mshflexgrid1.cellbackcolor = Color.Yellow

        ' Int truncates each summed part, so any fraction built up from the split text is dropped
        ' in the total.
        If PmsChkRetailPharma = 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 5, Int(m_ttInt) & "-" & Int(m_ttSt))
        Else
            myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 5, mTProduct)
        End If

        myform.mshflexgrid1.row = mRowCnt
        myform.mshflexgrid1.col = 7
        myform.mshflexgrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(mRowCnt, 7, Format(mTQty, "########0.00"))
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        mRowCnt = mRowCnt + 1

        Call pmsCloseProcess(rdocmd)
        ' The log entry records the form title and at most the first 200 characters of the label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If Not IsNothing(rs1) Then
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
            rs1 = Nothing
        End If
        MsHFlexGrid1 = Nothing
        rdcon.Close()
        rs = Nothing
        rs1 = Nothing
        GC.Collect()

    End Sub

End Class
