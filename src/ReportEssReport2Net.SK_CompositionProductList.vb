Imports System.Drawing

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills the form's MSHFlexGrid1 with a list of products grouped by composition. It reads each
    ''' Comp row whose Compno is in P_Sl, then runs a second query per composition to find its
    ''' products, with their company names from Party. For each composition that has products, it
    ''' writes a yellow heading row followed by one row per product, turning coded fields into
    ''' display text. The ADODB connection is opened first and shared by both recordsets, and it is
    ''' closed only after the grid is finished, the user log is written and the progress window is
    ''' closed. When letterformat is "0" the form is shown and a progress window is opened; any
    ''' other value keeps the form hidden and skips the progress window.
    ''' </summary>
    Public Sub SK_CompositionProductList(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Sl As String, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As String)
        ' Under Resume Next, a failing statement (a bad query, a Null written to a cell) is
        ' skipped and execution carries on, so the method returns with whatever rows were written
        ' rather than raising.
        On Error Resume Next
        Dim Pms_Err_Log As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim s As String
        Dim SK_Compno As String
        Dim RecCount As Integer
        Dim myTitle As String, myProgressBarHwnd As Integer
        Dim MST_RecCount As Integer
        Dim iRows As Integer
        Dim TmpRs As New ADODB.Recordset
        Dim MaiRs As New ADODB.Recordset

        ' letterformat is a String compared with a number, so "0" is converted and matches; this
        ' same test also decides below whether a progress window is opened.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Builds a new bold Font from the label's current name and size, because a Font's style
        ' cannot be changed in place.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.text = "|| Product Report By Composition ||"
        ' cdt1 and cdt2 are used only in this caption and in the progress title; neither query
        ' below filters on them.
        myform.Label3.text = "List Of The Product By Composition Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            ' Row 0 holds the headers and row 1 stays blank; every data row is appended at the
            ' current Rows count, so the first composition lands on row 2.
            .MSHFlexGrid1.Rows = 2
            Call .MSHFlexGrid1.set_Cols(11)
            Call .MSHFlexGrid1.set_TextMatrix(0, 0, "COMPOSITION / PRODUCT")
            ' Alignment 1 is left-centre and 7 (used for MRP) is right-centre; widths are in
            ' twips.
            Call .MSHFlexGrid1.set_ColAlignment(0, 1)
            Call .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            Call .MSHFlexGrid1.set_ColWidth(0, 3500)
            Call .MSHFlexGrid1.set_TextMatrix(0, 1, "PACKING")
            Call .MSHFlexGrid1.set_ColAlignment(1, 1)
            Call .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
            Call .MSHFlexGrid1.set_ColWidth(1, 1200)
            Call .MSHFlexGrid1.set_TextMatrix(0, 2, "COMPANY NAME")
            Call .MSHFlexGrid1.set_ColAlignment(2, 1)
            Call .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
            Call .MSHFlexGrid1.set_ColWidth(2, 3000)
            Call .MSHFlexGrid1.set_TextMatrix(0, 3, "MRP")
            Call .MSHFlexGrid1.set_ColAlignment(3, 7)
            Call .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            Call .MSHFlexGrid1.set_ColWidth(3, 1500)
            Call .MSHFlexGrid1.set_TextMatrix(0, 4, "HSN")
            Call .MSHFlexGrid1.set_ColAlignment(4, 1)
            Call .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
            Call .MSHFlexGrid1.set_ColWidth(4, 1100)
            Call .MSHFlexGrid1.set_TextMatrix(0, 5, "PRODUCT TYPE")
            Call .MSHFlexGrid1.set_ColAlignment(5, 1)
            Call .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
            Call .MSHFlexGrid1.set_ColWidth(5, 1600)
            Call .MSHFlexGrid1.set_TextMatrix(0, 6, "PRODUCT CATEGORY")
            Call .MSHFlexGrid1.set_ColAlignment(6, 1)
            Call .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
            Call .MSHFlexGrid1.set_ColWidth(6, 1800)
            Call .MSHFlexGrid1.set_TextMatrix(0, 7, "PURTAXRETAIL")
            Call .MSHFlexGrid1.set_ColAlignment(7, 1)
            Call .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
            Call .MSHFlexGrid1.set_ColWidth(7, 1500)
            Call .MSHFlexGrid1.set_TextMatrix(0, 8, "SALETAXRETAIL")
            Call .MSHFlexGrid1.set_ColAlignment(8, 1)
            Call .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            Call .MSHFlexGrid1.set_ColWidth(8, 1600)
            Call .MSHFlexGrid1.set_TextMatrix(0, 9, "ITC")
            Call .MSHFlexGrid1.set_ColAlignment(9, 1)
            Call .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
            Call .MSHFlexGrid1.set_ColWidth(9, 1700)
            Call .MSHFlexGrid1.set_TextMatrix(0, 10, "DEEMEDEXPORT")
            Call .MSHFlexGrid1.set_ColAlignment(10, 1)
            Call .MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
            Call .MSHFlexGrid1.set_ColWidth(10, 1700)

            If letterformat = 0 Then
                myTitle = "List Of The Product By Composition Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The returned handle is kept for pmsCloseProcess at the end; when this branch is
                ' skipped it stays at its default of 0.
                myProgressBarHwnd = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", myTitle)
            End If

            ' P_Sl is spliced into the SQL as-is, so it must already be a comma-separated list of
            ' Compno literals, such as "1,4,7".
            s = "Select * From [Comp] Where Compno in (" & P_Sl & ")"
            MaiRs = Nothing
            MaiRs = New ADODB.Recordset
            ' A static cursor makes RecordCount return the real row count; a forward-only cursor
            ' would report -1.
            Call MaiRs.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            MST_RecCount = MaiRs.RecordCount
            If (MST_RecCount > 0) Then
                Do While Not MaiRs.EOF
                    SK_Compno = MaiRs.Fields("Compno").Value
                    ' ProdCompdetail links a composition number to Product.Pno1, and Party
                    ' supplies the company name via Product.Company = Party.Pcode; Val takes the
                    ' numeric value of the stored Compno, and doubling any apostrophe keeps
                    ' SK_Compno inside its quoted literal.
                    s = "Select Product.Pname As Product , Product.Mrp As Mrp , Party.Pname As Company,Product.Packing As Packing,Product.producttype,Product.PURTAXRETAIL,Product.SaleTaxRetail,Product.gstProdCategory,Product.DEEMEDEXPORT,Product.ITC,Product.PRODPACK From ProdCompdetail INNER JOIN (Product INNER JOIN Party On Product.Company = Party.Pcode) on Product.Pno1 = ProdCompdetail.Pno " & _
                        "Where Val(Prodcompdetail.Compno) = '" & Replace(SK_Compno, "'", "''") & "'"
                    ' A new recordset is opened for each composition and closed again after its
                    ' products are written.
                    TmpRs = Nothing
                    TmpRs = New ADODB.Recordset
                    Call TmpRs.Open(s, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    RecCount = TmpRs.RecordCount
                    ' A composition with no matching products gets no heading row at all.
                    If (RecCount > 0) Then
                        ' The heading row is appended with the composition name. CellBackColor
                        ' colours only the current cell, so Row and Col are set first to make it
                        ' paint column 0 of that row.
                        iRows = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = iRows + 1
                        Call .MSHFlexGrid1.set_TextMatrix(iRows, 0, MaiRs.Fields("compname").Value)

                        .MSHFlexGrid1.Row = iRows
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow

                        Do While Not TmpRs.EOF
                            ' Each product takes the next row; for example, with a heading on row
                            ' 2, Rows is 3, so this product goes to row 3 and Rows becomes 4.
                            iRows = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = iRows + 1
                            Call .MSHFlexGrid1.set_TextMatrix(iRows, 0, TmpRs.Fields("Product").Value)
                            Call .MSHFlexGrid1.set_TextMatrix(iRows, 1, TmpRs.Fields("Packing").Value)
                            Call .MSHFlexGrid1.set_TextMatrix(iRows, 2, TmpRs.Fields("Company").Value)
                            ' MRP is shown with two decimals, so 45.5 becomes "45.50".
                            Call .MSHFlexGrid1.set_TextMatrix(iRows, 3, Format(TmpRs.Fields("Mrp").Value, "########0.00"))

                            ' The product type is matched case-insensitively, so "g" shows as
                            ' Goods; values other than G or S, or Null, leave column 5 blank.
                            If Not IsDBNull(TmpRs.Fields("producttype").Value) Then
                                If UCase(TmpRs.Fields("producttype").Value) = "G" Then
                                    Call .MSHFlexGrid1.set_TextMatrix(iRows, 5, "Goods")
                                ElseIf UCase(TmpRs.Fields("producttype").Value) = "S" Then
                                    Call .MSHFlexGrid1.set_TextMatrix(iRows, 5, "Service")
                                End If
                            End If

                            ' A Null tax value leaves its cell blank instead of writing text.
                            If Not IsDBNull(TmpRs.Fields("PURTAXRETAIL").Value) Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 7, TmpRs.Fields("PURTAXRETAIL").Value)
                            End If

                            If Not IsDBNull(TmpRs.Fields("SaleTaxRetail").Value) Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 8, TmpRs.Fields("SaleTaxRetail").Value)
                            End If

                            ' GST category codes map as: 0 or 1 to Gst Applicable, 2 to Nil Rated,
                            ' 3 to Exempted, 4 to Non Gst and 5 to Zero Rated; any other number
                            ' leaves column 6 blank.
                            If Val(TmpRs.Fields("gstProdCategory").Value) = 0 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 6, "Gst Applicable")
                            ElseIf Val(TmpRs.Fields("gstProdCategory").Value) = 1 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 6, "Gst Applicable")
                            ElseIf Val(TmpRs.Fields("gstProdCategory").Value) = 2 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 6, "Nil Rated")
                            ElseIf Val(TmpRs.Fields("gstProdCategory").Value) = 3 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 6, "Exempted")
                            ElseIf Val(TmpRs.Fields("gstProdCategory").Value) = 4 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 6, "Non Gst")
                            ElseIf Val(TmpRs.Fields("gstProdCategory").Value) = 5 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 6, "Zero Rated")
                            End If

                            ' DEEMEDEXPORT uses 0 for False and 1 for True, but ITC below uses 1
                            ' for True and 2 for False, so an ITC of 0 leaves column 9 blank.
                            If Val(TmpRs.Fields("DEEMEDEXPORT").Value) = 0 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 10, "False")
                            ElseIf Val(TmpRs.Fields("DEEMEDEXPORT").Value) = 1 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 10, "True")
                            End If

                            If Val(TmpRs.Fields("ITC").Value) = 1 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 9, "True")
                            ElseIf Val(TmpRs.Fields("ITC").Value) = 2 Then
                                Call .MSHFlexGrid1.set_TextMatrix(iRows, 9, "False")
                            End If

                            ' The HSN column (4) is filled from PRODPACK.
                            Call .MSHFlexGrid1.set_TextMatrix(iRows, 4, TmpRs.Fields("PRODPACK").Value)

                            ' Without this MoveNext the inner loop would never reach EOF.
                            TmpRs.MoveNext()
                        Loop
                    End If
                    ' State 1 is adStateOpen; the product recordset is closed before the next
                    ' composition opens a new one.
                    If Not IsNothing(TmpRs) Then
                        If TmpRs.State = 1 Then
                            Call TmpRs.Close()
                        End If
                        TmpRs = Nothing
                    End If
                    MaiRs.MoveNext()
                Loop
            End If
            ' The composition recordset is closed once every composition has been processed.
            If Not IsNothing(MaiRs) Then
                If MaiRs.State = 1 Then
                    Call MaiRs.Close()
                End If
                MaiRs = Nothing
            End If

            ' One blank row is appended after the last product row.
            iRows = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = iRows + 1
            ' Row 0 becomes the single fixed header row, which stays in place when the grid
            ' scrolls.
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If
            ' With Cols set to 11, Cols - 7 through Cols - 1 are columns 4 to 10, which are set
            ' again to left-centre for both data and header cells.
            Call myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 7, 1)
            Call myform.MSHFlexGrid1.set_ColAlignmentFixed(myform.MSHFlexGrid1.get_Cols - 7, 1)
            Call myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 6, 1)
            Call myform.MSHFlexGrid1.set_ColAlignmentFixed(myform.MSHFlexGrid1.get_Cols - 6, 1)
            Call myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 5, 1)
            Call myform.MSHFlexGrid1.set_ColAlignmentFixed(myform.MSHFlexGrid1.get_Cols - 5, 1)
            Call myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 4, 1)
            Call myform.MSHFlexGrid1.set_ColAlignmentFixed(myform.MSHFlexGrid1.get_Cols - 4, 1)
            Call myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 3, 1)
            Call myform.MSHFlexGrid1.set_ColAlignmentFixed(myform.MSHFlexGrid1.get_Cols - 3, 1)
            Call myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 2, 1)
            Call myform.MSHFlexGrid1.set_ColAlignmentFixed(myform.MSHFlexGrid1.get_Cols - 2, 1)
            Call myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 1, 1)
            Call myform.MSHFlexGrid1.set_ColAlignmentFixed(myform.MSHFlexGrid1.get_Cols - 1, 1)
        End With

        ' Logs the form caption and at most the first 200 characters of the label, which carries
        ' the date range.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Closes the progress window through the handle saved when it was opened.
        Call SK_ModGlobal.pmsCloseProcess(myProgressBarHwnd)

        Call cn.Close()

        TmpRs = Nothing
        MaiRs = Nothing
        ' Asks the garbage collector to run now, so the ADODB wrappers released above can be
        ' reclaimed.
        GC.Collect()
    End Sub

End Class
