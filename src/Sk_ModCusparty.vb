' The program's selection module: SK_FrmCusparty, the selection form's default instance, and Sk_LoadCusparty,
' which fills its grids and shows it.
Public Module Sk_ModCusparty

    Private frm As FrmCusparty

    ' Made anew only once the last instance was closed, so callers read it after the dialog returns.
    Public ReadOnly Property SK_FrmCusparty As FrmCusparty
        Get
            If frm Is Nothing OrElse frm.IsDisposed Then frm = New FrmCusparty
            Return frm
        End Get
    End Property

    ' Fills the form's four grids, each from its source (kind 0: SQL over cn; kind 1: a comma list), with
    ' its captions and widths (twips), sets the form's caption and Check1/Check2/Text1 (each shown when it
    ' has a caption), unticks cbCheckReject and shows the form modally. A grid with no source is hidden.
    ' The flags and modes (p5, p6, p8, p33-p39) and the second captions (p32, p42) change nothing here.
    Public Sub Sk_LoadCusparty(ByVal src1 As String, ByVal kind1 As Integer, Optional ByVal head1 As String = "", Optional ByVal width1 As String = "", Optional ByVal flags1 As String = "", Optional ByVal mode1 As Integer = 1, Optional ByVal con1 As Object = Nothing, Optional ByVal distinct1 As Integer = 0, Optional ByVal text1Caption As String = "", Optional ByVal check1Caption As String = "",
                               Optional ByVal src2 As String = "", Optional ByVal kind2 As Integer = 0, Optional ByVal head2 As String = "", Optional ByVal width2 As String = "", Optional ByVal flags2 As String = "", Optional ByVal mode2 As Integer = 0, Optional ByVal con2 As Object = Nothing,
                               Optional ByVal src3 As String = "", Optional ByVal kind3 As Integer = 0, Optional ByVal head3 As String = "", Optional ByVal width3 As String = "", Optional ByVal flags3 As String = "", Optional ByVal mode3 As Integer = 0, Optional ByVal con3 As Object = Nothing,
                               Optional ByVal src4 As String = "", Optional ByVal kind4 As Integer = 0, Optional ByVal head4 As String = "", Optional ByVal width4 As String = "", Optional ByVal flags4 As String = "", Optional ByVal mode4 As Integer = 0, Optional ByVal con4 As Object = Nothing,
                               Optional ByVal caption32 As String = "", Optional ByVal f33 As Integer = 0, Optional ByVal f34 As Integer = 0, Optional ByVal f35 As Integer = 0, Optional ByVal f36 As Integer = 0, Optional ByVal f37 As Integer = 0, Optional ByVal f38 As Integer = 0, Optional ByVal f39 As Integer = 0,
                               Optional ByVal check1Value As Boolean = False, Optional ByVal formCaption As String = "", Optional ByVal caption42 As String = "", Optional ByVal check2Caption As String = "", Optional ByVal check2Value As Boolean = False)
        With SK_FrmCusparty
            .cbCheckReject.Checked = False
            FillGrid(.MSHFlexGrid1, src1, kind1, head1, width1, con1)
            FillGrid(.MSHFlexGrid2, src2, kind2, head2, width2, con2)
            FillGrid(.MSHFlexGrid3, src3, kind3, head3, width3, con3)
            FillGrid(.MSHFlexGrid4, src4, kind4, head4, width4, con4)
            If text1Caption <> "" Then .lblText1.Text = text1Caption : .lblText1.Visible = True : .Text1.Visible = True
            .Check1.Text = check1Caption : .Check1.Visible = check1Caption <> "" : .Check1.Checked = check1Value
            .Check2.Text = check2Caption : .Check2.Visible = check2Caption <> "" : .Check2.Checked = check2Value
            .Text = formCaption
            .ShowDialog()
        End With
    End Sub

    ' Row 0 holds the captions from column 2 on; each record (or list item, without its "|SL|" or "|CURP|"
    ' mark) becomes a row with "0" in column 1 and its fields from column 2 on. Columns 0 to 3 always exist.
    Private Sub FillGrid(ByVal g As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal src As String, ByVal kind As Integer, ByVal heads As String, ByVal widths As String, ByVal cn As Object)
        Dim items As New List(Of String())
        Dim n As Integer = 1
        If src <> "" AndAlso kind = 1 Then
            For Each s In src.Split(","c)
                items.Add({s.Replace("|SL|", "").Replace("|CURP|", "").Trim()})
            Next
        ElseIf src <> "" Then
            Dim rs As New ADODB.Recordset
            ' A trailing "::n=m" (the account list of As_ImportantDateAndMeetingReport_240511_Main) is a mark
            ' for the form, not SQL: it is left out.
            rs.Open(System.Text.RegularExpressions.Regex.Replace(src, "::\d+=\d+\s*$", ""), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            n = rs.Fields.Count
            Do While Not rs.EOF
                Dim r(n - 1) As String
                For c = 0 To n - 1
                    r(c) = If(IsDBNull(rs.Fields(c).Value), "", CStr(rs.Fields(c).Value))
                Next
                items.Add(r)
                rs.MoveNext()
            Loop
            rs.Close()
        End If
        g.Visible = src <> ""
        g.Rows = 0
        g.Cols = Math.Max(4, n + 2)
        g.Rows = items.Count + 1
        Dim h = Split(heads, ","), w = Split(widths, ",")
        g.ColWidth(0) = 200
        g.ColWidth(1) = 500
        For c = 2 To g.Cols - 1
            If c - 2 < h.Length Then g.TextMatrix(0, c) = h(c - 2).Trim()
            g.ColWidth(c) = If(c - 2 < w.Length AndAlso IsNumeric(w(c - 2)), CInt(w(c - 2)), If(c - 2 < n, 1000, 0))
        Next
        For i = 1 To items.Count
            g.TextMatrix(i, 1) = "0"
            For c = 0 To items(i - 1).Length - 1
                g.TextMatrix(i, c + 2) = items(i - 1)(c)
            Next
        Next
    End Sub

End Module
