' Builds a product-wise shortage and surplus register for a date range in a form's grid. There is
' one row per product found in either shortage or surplus documents, giving summed quantity and
' amount on each side and their difference, plus a highlighted totals row when more than one
' product is listed. A union query supplies the distinct products, and two aggregate queries per
' product fetch the sums. All three queries open through OpenInvdateRangeRecordset, which binds
' the date strings as positional parameters. A progress process starts on the first product and is
' polled for cancellation on later ones, and running totals are gathered from the grid cells as
' rows are written.
Option Strict Off
Option Explicit On
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' myform is late bound, so it must expose Show, Hide, Text, Label3 and MSHFlexGrid1. cdt1 and
    ''' cdt2 only feed the captions, while p_Dt1 and p_Dt2 are the strings bound to the queries.
    ''' letterformat 0 shows the form and any other value keeps it hidden.
    ''' </summary>
    Public Sub Sk_ShortageSurplusProductwisesub(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors do not stop the method: execution continues at the next statement, so a failed
        ' query or grid call does not abort the report and later steps run with whatever values
        ' the variables already hold.
        On Error Resume Next
        Dim ess_Object As New clsPmsErrorLog
        Dim ess_MainCon As New ADODB.Connection
        ess_MainCon.Open((constring))
        Dim shortageQty As Double
        Dim totalDiffQty, totalSurplusAmt, totalSurplusQty, totalDiffAmt, totalShortageAmt As Double
        Dim totalShortageQty, diffAmt, diffQty, surplusQty, shortageAmt, surplusAmt As Double
        Dim rowIndex As Integer, productCount As Integer
        Dim recordPosition, productNo As Long
        Dim absolutePos, processId, recordCount As Integer
        Dim surplusSql, statusText, processTitle, shortageSql As String
        Dim queryParts(7) As String
        Dim ess_rs1 As New ADODB.Recordset
        Dim ess_rs2 As New ADODB.Recordset

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Shortage Surplus Register (Product Wise) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Shortage / Surplus Register (Product Wise) Accounts Special ||"
        With myform
            ' Cutting the grid back to one row keeps only the header, discarding rows from any
            ' earlier run before the columns are rebuilt.
            .MSHFlexGrid1.rows = 1
            .MSHFlexGrid1.Set_cols(7)
            .MSHFlexGrid1.Set_ColWidth(0, 3000)
            .MSHFlexGrid1.Set_ColWidth(1, 1600)
            .MSHFlexGrid1.Set_ColWidth(2, 1500)
            .MSHFlexGrid1.Set_ColWidth(3, 1400)
            .MSHFlexGrid1.Set_ColWidth(4, 1500)
            .MSHFlexGrid1.Set_ColWidth(5, 1000)
            .MSHFlexGrid1.Set_ColWidth(6, 1500)
            .MSHFlexGrid1.Set_TextMatrix(0, 0, "PRODUCT NAME")
            .MSHFlexGrid1.Set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.Set_ColAlignment(0, 1)
            .MSHFlexGrid1.Set_TextMatrix(0, 1, "SHORTAGE(Q)")
            .MSHFlexGrid1.Set_ColAlignment(1, 7)
            .MSHFlexGrid1.Set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 2, "AMT")
            .MSHFlexGrid1.Set_ColAlignment(2, 7)
            .MSHFlexGrid1.Set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 3, "SURPLUS(Q)")
            .MSHFlexGrid1.Set_ColAlignment(3, 7)
            .MSHFlexGrid1.Set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 4, "AMT")
            .MSHFlexGrid1.Set_ColAlignment(4, 7)
            .MSHFlexGrid1.Set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 5, "DIFF(Q)")
            .MSHFlexGrid1.Set_ColAlignment(5, 7)
            .MSHFlexGrid1.Set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 6, "AMT")
            .MSHFlexGrid1.Set_ColAlignment(6, 7)
            .MSHFlexGrid1.Set_ColAlignmentFixed(6, 7)

            ' Each of the two product queries has its own pair of date placeholders, so the union
            ' built from them needs four parameter values.
            shortageSql = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno From Shortage,Shortagedetail,Product Where Shortage.Invno = Shortagedetail.Invno And Shortagedetail.Pno1 = Product.Pno1 And Shortage.Invdate Between ? And ?"

            surplusSql = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno From Surplus,Surplusdetail,Product Where Surplus.Invno = Surplusdetail.Invno And Surplusdetail.Pno1 = Product.Pno1 And Surplus.Invdate Between ? And ?"


            ess_rs2 = Nothing
            ess_rs2 = New ADODB.Recordset
            ' The union drops duplicates, so a product with both shortage and surplus entries gets
            ' a single row, sorted by name. rangeCount 2 appends p_Dt1, p_Dt2, p_Dt1, p_Dt2 to
            ' match the four placeholders in order.
            OpenInvdateRangeRecordset(ess_rs2, ess_MainCon, shortageSql & " Union " & surplusSql & " Order By Product", 2, p_Dt1, p_Dt2)
            ' RecordCount is usable because the helper opens a static cursor; when it is zero no
            ' rows or totals are written and the method goes straight to closing.
            recordCount = ess_rs2.RecordCount
            If recordCount > 0 Then
                Do While ess_rs2.EOF = False
                    absolutePos = ess_rs2.AbsolutePosition
                    recordPosition = absolutePos

                    processTitle = "Shortage Surplus Report (Product Wise) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    'Execute the Process
                    If Val(recordPosition) = 1 Then
                        'pmsSetProcess PASSES THE MESSAGE THAT WHAT PROCSS IS GOING ON CURRENTLY
                        processId = pmsSetProcess("Please Wait !!! Preparing Report.....", processTitle)
                    Else
                        ' From the second product onward the process is polled; a True status
                        ' closes the recordset, the process and the connection and leaves, keeping
                        ' whatever rows were already written.
                        If pmsProcessStatus(processId, "") = True Then
                            If ess_rs2.State = ADODB.ObjectStateEnum.adStateOpen Then ess_rs2.Close()
                            Call pmsCloseProcess(processId)
                            ess_MainCon.Close()
                            Exit Sub
                        End If
                    End If

                    statusText = "Gathering Information....."
                    ' The product number from the union row is inserted as a quoted literal and
                    ' compared with Val of the detail Pno1 in both aggregate queries below.
                    productNo = ess_rs2.Fields("Pno").Value
                    ess_rs1 = Nothing
                    ess_rs1 = New ADODB.Recordset
                    ' Only one date pair is needed here, so rangeCount is 1. A product with no
                    ' shortage rows gets Sum results of DBNull, whose text is empty, and the
                    ' checks below turn those into 0.
                    OpenInvdateRangeRecordset(ess_rs1, ess_MainCon, "Select Sum(Shortagedetail.Quantity) As Qty , Sum(Shortagedetail.Quantity * Shortagedetail.rate) As Amt From Shortage,Shortagedetail Where Shortage.Invno = Shortagedetail.Invno And Val(Shortagedetail.Pno1) = '" & productNo & "' And Shortage.Invdate Between ? And ?", 1, p_Dt1, p_Dt2)
                    If ess_rs1.Fields("Qty").Value.ToString <> "" Then
                        shortageQty = ess_rs1.Fields("Qty").Value
                    Else
                        shortageQty = 0
                    End If
                    If ess_rs1.Fields("Amt").Value.ToString <> "" Then
                        shortageAmt = ess_rs1.Fields("Amt").Value
                    Else
                        shortageAmt = 0
                    End If
                    ' The recordset is closed and released before the surplus query so that it
                    ' opens on a fresh object.
                    If IsNothing(ess_rs1) = False Then
                        If ess_rs1.State = 1 Then ess_rs1.Close()
                        ess_rs1 = Nothing
                    End If
                    ess_rs1 = Nothing
                    ess_rs1 = New ADODB.Recordset

                    OpenInvdateRangeRecordset(ess_rs1, ess_MainCon, "Select Sum(Surplusdetail.Quantity) As Qty , Sum(Surplusdetail.Quantity * Surplusdetail.rate) As Amt From Surplus,Surplusdetail Where Surplus.Invno = Surplusdetail.Invno And Val(Surplusdetail.Pno1) = '" & productNo & "' And Surplus.Invdate Between ? And ?", 1, p_Dt1, p_Dt2)
                    If ess_rs1.Fields("Qty").Value.ToString <> "" Then
                        surplusQty = ess_rs1.Fields("Qty").Value
                    Else
                        surplusQty = 0
                    End If
                    If ess_rs1.Fields("Amt").Value.ToString <> "" Then
                        surplusAmt = ess_rs1.Fields("Amt").Value
                    Else
                        surplusAmt = 0
                    End If
                    If IsNothing(ess_rs1) = False Then
                        If ess_rs1.State = 1 Then ess_rs1.Close()
                        ess_rs1 = Nothing
                    End If
                    ' Example: shortage 10 units worth 250.00 and surplus 4 units worth 80.00 give
                    ' a difference of 6 and 170.00. A negative difference means surplus exceeded
                    ' shortage.
                    diffQty = Val(shortageQty) - Val(surplusQty)
                    diffAmt = Val(shortageAmt) - Val(surplusAmt)


                    'Finally Assign The Entries To Grid
                    rowIndex = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = rowIndex + 1
                    .MSHFlexGrid1.set_TextMatrix(rowIndex, 0, ess_rs2.Fields("Product").Value)
                    .MSHFlexGrid1.set_TextMatrix(rowIndex, 1, shortageQty)
                    ' Totals are summed from the grid text with Val, not from the variables.
                    ' Amounts are therefore added as their two-decimal formatted values: an amount
                    ' of 12.345 shown as 12.35 adds 12.35.
                    totalShortageQty = Val(totalShortageQty) + Val(.MSHFlexGrid1.get_TextMatrix(rowIndex, 1))
                    .MSHFlexGrid1.set_TextMatrix(rowIndex, 2, Format(Val(shortageAmt), "########0.00"))
                    totalShortageAmt = Val(totalShortageAmt) + Val(.MSHFlexGrid1.get_TextMatrix(rowIndex, 2))

                    .MSHFlexGrid1.set_TextMatrix(rowIndex, 3, surplusQty)
                    totalSurplusQty = Val(totalSurplusQty) + Val(.MSHFlexGrid1.get_TextMatrix(rowIndex, 3))
                    .MSHFlexGrid1.set_TextMatrix(rowIndex, 4, Format(Val(surplusAmt), "########0.00"))
                    totalSurplusAmt = Val(totalSurplusAmt) + Val(.MSHFlexGrid1.get_TextMatrix(rowIndex, 4))
                    .MSHFlexGrid1.set_TextMatrix(rowIndex, 5, diffQty)
                    totalDiffQty = Val(totalDiffQty) + Val(.MSHFlexGrid1.get_TextMatrix(rowIndex, 5))
                    .MSHFlexGrid1.set_TextMatrix(rowIndex, 6, Format(Val(diffAmt), "########0.00"))
                    totalDiffAmt = Val(totalDiffAmt) + Val(.MSHFlexGrid1.get_TextMatrix(rowIndex, 6))
                    ' productCount is compared with 1 after the loop to decide whether a totals
                    ' row is worth adding.
                    productCount = productCount + 1
                    ess_rs2.MoveNext()
                Loop

                ' Two rows are added, leaving a blank separator before the TOTAL row. Each cell is
                ' highlighted by first selecting it through Row and Col, because CellBackColor
                ' applies to the current cell.
                If productCount > 1 Then
                    rowIndex = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = rowIndex + 1
                    rowIndex = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = rowIndex + 1
                    .MSHFlexGrid1.Set_TextMatrix(rowIndex, 0, "TOTAL : ")

                    .MSHFlexGrid1.Row = rowIndex
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.Set_TextMatrix(rowIndex, 1, totalShortageQty)
                    .MSHFlexGrid1.Col = 1
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.Set_TextMatrix(rowIndex, 2, Format(Val(totalShortageAmt), "########0.00"))
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.Set_TextMatrix(rowIndex, 3, totalSurplusQty)
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.Set_TextMatrix(rowIndex, 4, Format(Val(totalSurplusAmt), "########0.00"))
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.Set_TextMatrix(rowIndex, 5, totalDiffQty)
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.Set_TextMatrix(rowIndex, 6, Format(Val(totalDiffAmt), "########0.00"))
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                End If
            End If
            If IsNothing(ess_rs2) = False Then
                If ess_rs2.State = 1 Then ess_rs2.Close()
                ess_rs2 = Nothing
            End If

            ' A trailing blank row is always appended, and the header row is then frozen with
            ' FixedRows, which needs at least one row below it.
            rowIndex = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = rowIndex + 1
            If .MSHFlexGrid1.rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If
            ' The audit entry records the form caption and at most the first 200 characters of the
            ' heading text, along with the operator.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' processId is still 0 here if no products were found, since the process is only
            ' created inside the loop.
            Call pmsCloseProcess(processId)
        End With
        ess_MainCon.Close()

        ess_rs1 = Nothing
        ess_rs2 = Nothing
        ' A garbage collection is forced once the connection is closed and the recordset
        ' references are dropped.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Opens rs on a parameterised text command. For each of rangeCount iterations it appends one
    ''' p_Dt1 and one p_Dt2 string parameter, so placeholders are filled strictly by position. Each
    ''' parameter's size is the string length but at least 1. rs is a reference to the caller's
    ''' recordset, so the caller reads the opened results from it.
    ''' </summary>
    Private Sub OpenInvdateRangeRecordset(ByVal rs As ADODB.Recordset, ByVal con As ADODB.Connection, ByVal sql As String, ByVal rangeCount As Integer, ByVal p_Dt1 As String, ByVal p_Dt2 As String)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = con
        cmd.CommandText = sql
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        For i As Integer = 1 To rangeCount
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(p_Dt1)), p_Dt1))
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(p_Dt2)), p_Dt2))
        Next
        ' Cursor type 3 is adOpenStatic, which gives the caller RecordCount and AbsolutePosition.
        ' Lock type -1 is adLockUnspecified.
        rs.Open(cmd, Type.Missing, 3, -1)
    End Sub
End Class
