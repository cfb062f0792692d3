' Stand-in for the MSHFlexGrid ActiveX control (Microsoft Hierarchical FlexGrid, MSHFLXGD.OCX) as the program
' reaches it through its aximp wrapper AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, and for the enums of
' MSHierarchicalFlexGridLib that the code names. A plain WinForms control that keeps the text matrix and the
' cell formats the code sets, and paints them. Only the members the report code calls.
' The code uses both spellings of the grid's parameterized properties: VB6's property style (TextMatrix(r, c),
' ColWidth(c), Cols) and the wrapper's accessor style (get_TextMatrix(r, c), set_ColWidth(c, w), set_Cols(n)).
' VB allows no method named get_X beside a property X in one class, so the properties live in
' AxMSHFlexGridBase and the accessor-style methods in AxMSHFlexGrid, which shadows the base's accessors.
' Widths and heights are in twips (15 to a pixel), as the code gives them.

Namespace MSHierarchicalFlexGridLib

    ''' <summary>
    ''' Only some of the control's alignment settings are declared here; the three present carry the
    ''' same values as in the library.
    ''' </summary>
    Public Enum AlignmentSettings
        flexAlignLeftCenter = 1
        flexAlignRightCenter = 7
        flexAlignGeneral = 9
    End Enum

    Public Enum FillStyleSettings
        flexFillSingle = 0
        flexFillRepeat = 1
    End Enum

End Namespace

Namespace AxMSHierarchicalFlexGridLib

    ' The grid itself, with VB6's property spelling.
    Public Class AxMSHFlexGridBase
        Inherits ScrollableControl

        Private Class GridCell
            Public Text As String = ""
            Public Bold, Italic, Underline As Boolean
            Public Back As Color = Color.Empty
            Public Align As Integer = -1 ' -1: the column's alignment
        End Class

        Private Class GridRow
            Public Height As Integer = 240
            Public Cells As New List(Of GridCell)
        End Class

        Private Class GridCol
            Public Width As Integer = 960
            Public Align As Integer = MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignGeneral
            Public AlignFixed As Integer = MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignGeneral
            Public AlignHeader As Integer = MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignGeneral
            Public Data As Object
        End Class

        Private ReadOnly rowList As New List(Of GridRow)
        Private ReadOnly colList As New List(Of GridCol)
        Private curRow, curCol, firstRow As Integer
        Private draw As Boolean = True
        Private source As Object

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            AutoScroll = True
            BackColor = SystemColors.Window
            Cols = 2
            Rows = 2
            FixedRows = 1
            FixedCols = 1
            Row = 1
            Col = 1
        End Sub

        Private Sub Touch()
            If draw Then Invalidate()
        End Sub

        Public Property Rows As Integer
            Get
                Return rowList.Count
            End Get
            Set(value As Integer)
                If value < rowList.Count Then rowList.RemoveRange(value, rowList.Count - value)
                While rowList.Count < value
                    rowList.Add(NewRow())
                End While
                Touch()
            End Set
        End Property

        Private Function NewRow() As GridRow
            Dim r As New GridRow
            For c = 1 To colList.Count
                r.Cells.Add(New GridCell)
            Next
            Return r
        End Function

        Public Property Cols As Integer
            Get
                Return colList.Count
            End Get
            Set(value As Integer)
                If value < colList.Count Then
                    colList.RemoveRange(value, colList.Count - value)
                    For Each r In rowList
                        r.Cells.RemoveRange(value, r.Cells.Count - value)
                    Next
                End If
                While colList.Count < value
                    colList.Add(New GridCol)
                    For Each r In rowList
                        r.Cells.Add(New GridCell)
                    Next
                End While
                Touch()
            End Set
        End Property

        Public Property TextMatrix(ByVal row As Integer, ByVal col As Integer) As String
            Get
                Return rowList(row).Cells(col).Text
            End Get
            Set(value As String)
                rowList(row).Cells(col).Text = value
                Touch()
            End Set
        End Property

        ' The current cell's text.
        Public Overrides Property Text As String
            Get
                If curRow >= rowList.Count OrElse curCol >= colList.Count Then Return ""
                Return TextMatrix(curRow, curCol)
            End Get
            Set(value As String)
                TextMatrix(curRow, curCol) = value
            End Set
        End Property

        ' Setting Row or Col makes the current cell the selection again.
        Public Property Row As Integer
            Get
                Return curRow
            End Get
            Set(value As Integer)
                curRow = value
                RowSel = value
            End Set
        End Property

        Public Property Col As Integer
            Get
                Return curCol
            End Get
            Set(value As Integer)
                curCol = value
                ColSel = value
            End Set
        End Property

        Public Property RowSel As Integer

        Public Property ColSel As Integer

        Public Property FixedRows As Integer

        Public Property FixedCols As Integer

        Public Property ColWidth(ByVal col As Integer) As Integer
            Get
                Return colList(col).Width
            End Get
            Set(value As Integer)
                colList(col).Width = value
                Touch()
            End Set
        End Property

        Public Property ColAlignment(ByVal col As Integer) As Integer
            Get
                Return colList(col).Align
            End Get
            Set(value As Integer)
                colList(col).Align = value
                Touch()
            End Set
        End Property

        Public Property ColAlignmentFixed(ByVal col As Integer) As Integer
            Get
                Return colList(col).AlignFixed
            End Get
            Set(value As Integer)
                colList(col).AlignFixed = value
                Touch()
            End Set
        End Property

        ' Band headers are never shown here; the value is only kept.
        Public Property ColAlignmentHeader(ByVal col As Integer) As Integer
            Get
                Return colList(col).AlignHeader
            End Get
            Set(value As Integer)
                colList(col).AlignHeader = value
            End Set
        End Property

        ' Members the code calls only in the wrapper's accessor spelling.
        Public Function get_RowHeight(ByVal row As Integer) As Integer
            Return rowList(row).Height
        End Function

        Public Sub set_RowHeight(ByVal row As Integer, ByVal height As Integer)
            rowList(row).Height = height
            Touch()
        End Sub

        Public Sub set_RowPosition(ByVal row As Integer, ByVal position As Integer)
            Dim r = rowList(row)
            rowList.RemoveAt(row)
            rowList.Insert(position, r)
            Touch()
        End Sub

        Public Sub set_ColPosition(ByVal col As Integer, ByVal position As Integer)
            Dim c = colList(col)
            colList.RemoveAt(col)
            colList.Insert(position, c)
            For Each r In rowList
                Dim x = r.Cells(col)
                r.Cells.RemoveAt(col)
                r.Cells.Insert(position, x)
            Next
            Touch()
        End Sub

        Public Function get_ColData(ByVal col As Integer) As Object
            Return colList(col).Data
        End Function

        Public Sub set_ColData(ByVal col As Integer, ByVal value As Object)
            colList(col).Data = value
        End Sub

        ' Without bands, band 0 is the grid's own columns.
        Public Sub set_ColAlignmentBand(ByVal band As Integer, ByVal col As Integer, ByVal value As Integer)
            If band <> 0 Then Throw New ArgumentOutOfRangeException("band")
            ColAlignment(col) = value
        End Sub

        Public Property FillStyle As MSHierarchicalFlexGridLib.FillStyleSettings

        ' The Cell... properties read the current cell and format it, or the whole selection under flexFillRepeat.
        Private Sub FormatCells(ByVal apply As Action(Of GridCell))
            Dim r1 = curRow, r2 = curRow, c1 = curCol, c2 = curCol
            If FillStyle = MSHierarchicalFlexGridLib.FillStyleSettings.flexFillRepeat Then
                r1 = Math.Min(curRow, RowSel) : r2 = Math.Max(curRow, RowSel)
                c1 = Math.Min(curCol, ColSel) : c2 = Math.Max(curCol, ColSel)
            End If
            For r = r1 To r2
                For c = c1 To c2
                    apply(rowList(r).Cells(c))
                Next
            Next
            Touch()
        End Sub

        Public Property CellFontBold As Boolean
            Get
                Return rowList(curRow).Cells(curCol).Bold
            End Get
            Set(value As Boolean)
                FormatCells(Sub(x) x.Bold = value)
            End Set
        End Property

        Public Property CellFontItalic As Boolean
            Get
                Return rowList(curRow).Cells(curCol).Italic
            End Get
            Set(value As Boolean)
                FormatCells(Sub(x) x.Italic = value)
            End Set
        End Property

        Public Property CellFontUnderline As Boolean
            Get
                Return rowList(curRow).Cells(curCol).Underline
            End Get
            Set(value As Boolean)
                FormatCells(Sub(x) x.Underline = value)
            End Set
        End Property

        Public Property CellAlignment As Integer
            Get
                Return rowList(curRow).Cells(curCol).Align
            End Get
            Set(value As Integer)
                FormatCells(Sub(x) x.Align = value)
            End Set
        End Property

        Public Property CellBackColor As Color
            Get
                Return rowList(curRow).Cells(curCol).Back
            End Get
            Set(value As Color)
                FormatCells(Sub(x) x.Back = value)
            End Set
        End Property

        ' Clip fills the selection: tabs part the columns, carriage returns the rows.
        Public WriteOnly Property Clip As String
            Set(value As String)
                ' Clip can only be set in this stub, whereas the real control also reads the
                ' selected range back as text, with tabs between columns and carriage returns
                ' between rows.
                Dim lines = value.Split(ControlChars.Cr)
                For r = 0 To Math.Min(lines.Length, Math.Abs(RowSel - curRow) + 1) - 1
                    Dim parts = lines(r).Split(ControlChars.Tab)
                    For c = 0 To Math.Min(parts.Length, Math.Abs(ColSel - curCol) + 1) - 1
                        TextMatrix(Math.Min(curRow, RowSel) + r, Math.Min(curCol, ColSel) + c) = parts(c)
                    Next
                Next
            End Set
        End Property

        Public Property Redraw As Boolean
            Get
                Return draw
            End Get
            Set(value As Boolean)
                draw = value
                Touch()
            End Set
        End Property

        ' Empties every cell's text and format; rows, columns and their settings stay.
        Public Sub Clear()
            For Each r In rowList
                For c = 0 To r.Cells.Count - 1
                    r.Cells(c) = New GridCell
                Next
            Next
            Touch()
        End Sub

        ' Inserts a row at index (or adds one at the end), its cells taken from the tab-parted item.
        Public Sub AddItem(ByVal item As String, Optional ByVal index As Object = Nothing)
            Dim r = NewRow()
            Dim parts = item.Split(ControlChars.Tab)
            For c = 0 To Math.Min(parts.Length, r.Cells.Count) - 1
                r.Cells(c).Text = parts(c)
            Next
            If index Is Nothing Then rowList.Add(r) Else rowList.Insert(CInt(index), r)
            Touch()
        End Sub

        ' The first scrolling row shown.
        Public Property TopRow As Integer
            Get
                Return firstRow
            End Get
            Set(value As Integer)
                firstRow = value
                Dim y = 0
                For r = FixedRows To Math.Min(value, rowList.Count) - 1
                    y += rowList(r).Height \ 15
                Next
                AutoScrollPosition = New Point(-AutoScrollPosition.X, y)
                Touch()
            End Set
        End Property

        ' Binding fills the grid from an ADODB recordset: row 0 the field names, then one row a record.
        Public Property Recordset As Object
            Get
                Return source
            End Get
            Set(value As Object)
                source = value
                Dim n As Integer = value.Fields.Count
                Rows = 0
                Cols = n
                Rows = 1
                For c = 0 To n - 1
                    TextMatrix(0, c) = value.Fields(c).Name
                Next
                If value.RecordCount <> 0 Then value.MoveFirst()
                Do While Not value.EOF
                    Rows = Rows + 1
                    For c = 0 To n - 1
                        Dim v As Object = value.Fields(c).Value
                        TextMatrix(Rows - 1, c) = If(IsDBNull(v) OrElse v Is Nothing, "", CStr(v))
                    Next
                    value.MoveNext()
                Loop
            End Set
        End Property

        ' A click makes the cell under the mouse the current cell.
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Dim x = e.X - AutoScrollPosition.X, y = e.Y - AutoScrollPosition.Y
            Dim r = 0, c = 0
            While r < rowList.Count - 1 AndAlso y >= rowList(r).Height \ 15
                y -= rowList(r).Height \ 15 : r += 1
            End While
            While c < colList.Count - 1 AndAlso x >= colList(c).Width \ 15
                x -= colList(c).Width \ 15 : c += 1
            End While
            Row = r : Col = c
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim w = colList.Sum(Function(c) c.Width \ 15), h = rowList.Sum(Function(r) r.Height \ 15)
            If AutoScrollMinSize <> New Size(w, h) Then AutoScrollMinSize = New Size(w, h)
            If Not draw Then Return
            Dim g = e.Graphics
            Dim y = AutoScrollPosition.Y
            For r = 0 To rowList.Count - 1
                Dim rh = rowList(r).Height \ 15
                If rh > 0 AndAlso y + rh > 0 AndAlso y < ClientSize.Height Then
                    Dim x = AutoScrollPosition.X
                    For c = 0 To colList.Count - 1
                        Dim cw = colList(c).Width \ 15, cell = rowList(r).Cells(c)
                        If cw > 0 AndAlso x + cw > 0 AndAlso x < ClientSize.Width Then PaintCell(g, cell, r, c, New Rectangle(x, y, cw, rh))
                        x += cw
                    Next
                End If
                y += rh
            Next
        End Sub

        Private Sub PaintCell(ByVal g As Graphics, ByVal cell As GridCell, ByVal r As Integer, ByVal c As Integer, ByVal box As Rectangle)
            Dim fixedCell = r < FixedRows OrElse c < FixedCols
            Dim back = If(Not cell.Back.IsEmpty, cell.Back, If(fixedCell, SystemColors.Control, BackColor))
            Using b As New SolidBrush(back)
                g.FillRectangle(b, box)
            End Using
            g.DrawRectangle(SystemPens.ControlDark, box.X, box.Y, box.Width - 1, box.Height - 1)
            ' 0-2 left, 3-5 centre, 6-8 right (top, centre, bottom); 9 general: numbers right, text left.
            Dim a = If(cell.Align >= 0, cell.Align, If(r < FixedRows, colList(c).AlignFixed, colList(c).Align))
            If a = MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignGeneral Then a = If(IsNumeric(cell.Text), MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            Dim flags = TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis
            flags = flags Or If(a \ 3 = 0, TextFormatFlags.Left, If(a \ 3 = 1, TextFormatFlags.HorizontalCenter, TextFormatFlags.Right))
            flags = flags Or If(a Mod 3 = 0, TextFormatFlags.Top, If(a Mod 3 = 1, TextFormatFlags.VerticalCenter, TextFormatFlags.Bottom))
            Dim style = If(cell.Bold, FontStyle.Bold, FontStyle.Regular) Or If(cell.Italic, FontStyle.Italic, FontStyle.Regular) Or If(cell.Underline, FontStyle.Underline, FontStyle.Regular)
            Using f As New Font(Font, style)
                TextRenderer.DrawText(g, cell.Text, f, box, ForeColor, flags)
            End Using
        End Sub

    End Class

    ' The control the forms hold. It adds the wrapper's accessor spelling: Shadows hides the base properties'
    ' accessors of the same names, so these methods are what early- and late-bound calls reach.
    Public Class AxMSHFlexGrid
        Inherits AxMSHFlexGridBase

        Public Shadows Function get_TextMatrix(ByVal row As Integer, ByVal col As Integer) As String
            Return TextMatrix(row, col)
        End Function

        Public Shadows Sub set_TextMatrix(ByVal row As Integer, ByVal col As Integer, ByVal value As String)
            TextMatrix(row, col) = value
        End Sub

        Public Shadows Function get_Cols() As Integer
            Return Cols
        End Function

        Public Shadows Sub set_Cols(ByVal value As Integer)
            Cols = value
        End Sub

        Public Shadows Sub set_ColWidth(ByVal col As Integer, ByVal value As Integer)
            ColWidth(col) = value
        End Sub

        Public Shadows Sub set_ColAlignment(ByVal col As Integer, ByVal value As Integer)
            ColAlignment(col) = value
        End Sub

        Public Shadows Sub set_ColAlignmentFixed(ByVal col As Integer, ByVal value As Integer)
            ColAlignmentFixed(col) = value
        End Sub

        Public Shadows Sub set_ColAlignmentHeader(ByVal col As Integer, ByVal value As Integer)
            ColAlignmentHeader(col) = value
        End Sub

    End Class

End Namespace
