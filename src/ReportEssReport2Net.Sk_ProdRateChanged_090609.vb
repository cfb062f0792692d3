' Lists products whose Edate falls between two date strings in a six-column flex grid on the
' passed form, showing name, packing, company, MRP, sale rate and purchase rate. A parameterized
' ADODB query supplies the rows, and each record is appended to the grid in product-name order. A
' progress indicator and the form are shown only when LetterFormat is 0. When the grid is filled,
' the method writes a user log entry from the form's title and label, then releases the recordset
' and the connection.
Imports ADODB

Partial Public Class ReportEssReport2Net

    Public Sub Sk_ProdRateChanged_090609(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        Dim lngX As Integer
        Dim pv_Str As String
        ' With this in effect, any failing step is skipped and the next line runs, so the grid may
        ' be partly filled while the log and cleanup steps still run.
        On Error Resume Next

        Dim cp_Ss = New clsPmsErrorLog '07/12/2013
        Dim lcon As New ADODB.Connection 'mod
        lcon.Open(constring)
        Dim lcmd As ADODB.Command
        Dim lRs1 As New ADODB.Recordset
        Dim lRs2 As New ADODB.Recordset
        Dim lrs3 As New ADODB.Recordset
        Dim mloopcnt As Integer
        Dim rowindex As Integer
        Dim Rowcal1 As Integer
        Dim myProcess As String
        Dim myHeader As String
        Dim pGridRrow As Integer
        Dim mqty As Single
        If LetterFormat = 0 Then
            myform.Show() 'mod
        Else
            myform.Hide()
        End If
        myform.Text = "|| RATE LIST ANALYSIS ||"
        '----------------------------------------
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), System.Drawing.FontStyle.Bold) 'added 08/01/2009
        myform.Label3.Text = "Sale Rate Mrp Changed " 'added 08/01/2009
        With myform
            .MSHFlexGrid1.Clear()
            ' Row 0 holds the headers and row 1 stays blank, because records are appended at index
            ' Rows: with Rows = 2, the first record goes to row 2 and Rows becomes 3.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(6)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            ' The MSHFlexGrid alignment value 1 is left-center, used for the text columns, and 7
            ' is right-center, used for the three money columns.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "PACKING")
            .MSHFlexGrid1.set_ColWidth(1, 1000)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "COMPANY")
            .MSHFlexGrid1.set_ColWidth(2, 3000)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "MRP")
            .MSHFlexGrid1.set_ColWidth(3, 1200)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "S RATE")
            .MSHFlexGrid1.set_ColWidth(4, 1200)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "P RATE")
            .MSHFlexGrid1.set_ColWidth(5, 1200)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        End With
        If LetterFormat = 0 Then
            myHeader = "Sale Rate MRP Changed "
            lngX = pmsSetProcess("Please Wait !!! Preparing Report.....", myHeader)
        End If

        lRs1 = Nothing
        lRs1 = New ADODB.Recordset
        ' Packing joins the two pack sizes, so Pack1 10 and Pack2 2 give "10 X 2". The LEFT JOINs
        ' keep products with no matching party, whose Company is then null. The unit join adds no
        ' columns.
        pv_Str = "SELECT party.pname As Company," & _
                "ltrim(rtrim(Str(Product.Pack1))) + ' X ' + ltrim(rtrim(Str(Product.Pack2))) As Packing, " & _
                "product.pname As Product," & _
                "product.purchaserate As Prate, product.salerate As Srate, product.mrp As mrp " & _
                "FROM (product " & _
                "LEFT JOIN party ON product.company = party.pcode) LEFT JOIN unit ON product.unit = unit.unitno " & _
                "Where Product.Edate Between ? And ? " & _
                "Order By Product.Pname"
        lcmd = New ADODB.Command
        lcmd.ActiveConnection = lcon
        lcmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        lcmd.CommandText = pv_Str
        ' Math.Max keeps the parameter size at least 1, so an empty date string still gets a valid
        ' size.
        lcmd.Parameters.Append(lcmd.CreateParameter("pDt1", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(p_Dt1)), p_Dt1))
        lcmd.Parameters.Append(lcmd.CreateParameter("pDt2", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(p_Dt2)), p_Dt2))
        ' A static cursor makes RecordCount return the real count, which the loop guard below
        ' depends on.
        lRs1.Open(lcmd, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        mloopcnt = lRs1.RecordCount

        If mloopcnt > 0 Then

            With myform
                Do While Not lRs1.EOF
                    rowindex = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rowindex + 1

                    .MSHFlexGrid1.set_TextMatrix(rowindex, 0, lRs1.Fields("Product").Value)

                    .MSHFlexGrid1.set_TextMatrix(rowindex, 1, lRs1.Fields("Packing").Value)


                    ' A null Company gives an empty string here, so that cell is left blank.
                    If (lRs1.Fields("Company").Value).ToString <> "" Then
                        .MSHFlexGrid1.set_TextMatrix(rowindex, 2, lRs1.Fields("Company").Value)

                    End If

                    ' Val turns the field into a number and the mask always prints two decimals,
                    ' so 12.5 shows as "12.50".
                    .MSHFlexGrid1.set_TextMatrix(rowindex, 3, Format(Val(lRs1.Fields("Mrp").Value), "########0.00"))

                    .MSHFlexGrid1.set_TextMatrix(rowindex, 4, Format(Val(lRs1.Fields("Srate").Value), "########0.00"))

                    .MSHFlexGrid1.set_TextMatrix(rowindex, 5, Format(Val(lRs1.Fields("Prate").Value), "########0.00"))
                    lRs1.MoveNext()
                Loop

            End With
        End If
        With myform
            ' A blank row is added after the data, row 0 is kept fixed as the header, and the
            ' selection starts at row 1, column 1.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
        End With

        If Not IsNothing(lRs1) Then
            ' State 1 is the ADO open state, so only an open recordset is closed.
            If lRs1.State = 1 Then lRs1.Close()
            lRs1 = Nothing
        End If

        'Write user log
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        'you can Copy and paste below line
        pmsCloseProcess(lngX)

        ' Since myform is passed ByVal, this clears only the local reference and leaves the
        ' caller's form untouched.
        myform = Nothing
        lcon.Close()
        lRs1 = Nothing
        '------------------------------------
        GC.Collect()
    End Sub


End Class
