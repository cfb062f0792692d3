' Builds a grid report listing every product whose PrdBlock flag is True, with packing, group,
' company name, sale rate and MRP, sorted by product name. The method opens its own ADODB
' connection, binds a static recordset to the form's flex grid, then overwrites row 0 with
' headings and sets column widths and alignments. It closes the recordset and the connection,
' closes the progress process and writes a user log entry. With LetterFormat 0 the form is shown
' and a progress process is started; any other value hides the form.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' myform is late bound, so it must expose Show, Hide, Text, Label3 and MSHFlexGrid1.
    ''' </summary>
    Public Sub SK_BlockedProductList_090609(ByVal myform As Object, ByVal constring As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Every later error is ignored, so a failed step is skipped and the steps after it still
        ' run.
        On Error Resume Next
        Dim cErr As New clsPmsErrorLog
        Dim ReportConnection As ADODB.Connection
        ReportConnection = New ADODB.Connection
        ReportConnection.Open(constring)
        '---------------------------------------------------------------------
        'Parameter declaration
        '  constring is the Database connection string for report
        '  LoginOperator is userid of loged in user
        Dim sql, filtertables, reportname As String
        Dim i, j, proccount As Integer
        ' Indices run 0 to 7, but only 1 to 6 are filled, one per query column.
        Dim HeadingArr(7) As String
        Dim records As New ADODB.Recordset
        '---------------------------------------------------------------------
        If LetterFormat = 0 Then
            'To Display the selection screen
            myform.Show()

            '************************************************************
            '  Below codes are must. Do not remove or modify
            '************************************************************

        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        reportname = "||RATE LIST ANALYSIS||"
        myform.Text = reportname
        myform.Label3.Text = "List of Blocked Products"
        ' Packing joins the two pack sizes, so pack1 10 and pack2 15 give "10 * 15". The LEFT JOIN
        ' keeps products that have no matching party row.
        sql = "SELECT product.pname as Product, LTrim(RTrim(Str(product.pack1))) + ' * ' + LTrim(RTrim(Str(Product.pack2))) as Packing, product.groupname, party.pname as Company, Format(product.salerate,'########0.00') as SaleRate, Format(product.mrp,'########0.00') as MRP FROM product LEFT JOIN party ON product.company = party.pcode Where Product.PrdBlock = True Order By Product.Pname "
        records = Nothing
        records = New ADODB.Recordset
        records.Open(sql, ReportConnection, ADODB.CursorTypeEnum.adOpenStatic)
        ' After these steps i is 6. It is used both as the grid's column count and as the heading
        ' loop bound, so a new column needs another step here and a matching SQL field.
        i = 1
        HeadingArr(i) = "PRODUCT NAME"
        i = i + 1
        HeadingArr(i) = "PACKING"
        i = i + 1
        HeadingArr(i) = "GROUP"
        i = i + 1
        HeadingArr(i) = "COMPANY"
        i = i + 1
        HeadingArr(i) = "SALE RATE"
        i = i + 1
        HeadingArr(i) = "MRP"
        '---------------------------------------------------
        'Display Heading name on the report
        'Modify as required

        '==============================================================
        'Display heading in the grid
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.fixedrows = 1
        myform.MSHFlexGrid1.SET_Cols(i)
        '----------------------------------------
        'Display heading in the grid
        '----------------------------------------
        If LetterFormat = 0 Then
            filtertables = "List of Blocked Products"
            ' proccount is only assigned here, so with any other LetterFormat it stays 0 when
            ' pmsCloseProcess is called.
            proccount = pmsSetProcess("Please Wait !!! Preparing Report.....", filtertables)
        End If
        ' An empty result is not bound, so the grid keeps its 3 preset rows. After binding, 2
        ' extra rows are added below the data.
        If records.EOF = False Then
            myform.MSHFlexGrid1.Recordset = records
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        End If
        'Display record in grid
        For j = 1 To i
            ' Heading j goes to column j - 1 because the array starts at 1 and grid columns start
            ' at 0.
            myform.MSHFlexGrid1.SET_TextMatrix(0, j - 1, HeadingArr(j))
        Next j
        myform.MSHFlexGrid1.fixedrows = 1
        'Set the grid column width
        myform.MSHFlexGrid1.SET_ColWidth(0, 3800)
        myform.MSHFlexGrid1.SET_ColWidth(1, 2500)
        myform.MSHFlexGrid1.SET_ColWidth(2, 2500)
        myform.MSHFlexGrid1.SET_ColWidth(3, 3800)
        myform.MSHFlexGrid1.SET_ColWidth(4, 2500)
        myform.MSHFlexGrid1.SET_ColWidth(5, 1550)

        'Set the alignment
        myform.MSHFlexGrid1.SET_ColAlignment(0, 1)
        ' The four text columns use code 1, and the two price columns use code 7, for both data
        ' and fixed rows.
        myform.MSHFlexGrid1.SET_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(1, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(2, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(3, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(4, 7)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.SET_ColAlignment(5, 7)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(5, 7)
        '----------------------------------------------------
        'Release all memory
        If IsNothing(records) = False Then
            ' The recordset is closed only if it is open, since Open may have failed silently.
            If records.State = ADODB.ObjectStateEnum.adStateOpen Then
                records.Close()
            End If
            records = Nothing
        End If
        pmsCloseProcess(proccount)
        ' The log takes the form caption and at most the first 200 characters of the label text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ReportConnection.Close()
        records = Nothing
        System.GC.Collect()
    End Sub

End Class
