' Builds a two-section shortage and surplus register for a date range on the flex grid of the form
' passed in. It opens an ADO connection and lays out a five-column header. It then queries the
' Shortage table and the Surplus table in turn with the same date filter, writing one row per
' record and a highlighted total row for each section. A single row counter, itm_grid, carries
' across both sections, so the surplus block is appended below the shortage block. Finally it
' records the run through WriteUserlog and closes the connection.
Imports ADODB
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports NorneNor.clsPmsErrorLog
Imports NorneNor.modUtility

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' myform is late-bound and must expose Label3, Text and MSHFlexGrid1. cdt1 and cdt2 only feed
    ''' the caption, while p_Dt1 and p_Dt2 drive both queries.
    ''' </summary>
    Public Sub Sk_ShortageSurplusBillwise(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String)
        ' Any failing statement, such as a missing field or a database error, is skipped and
        ' execution continues with the next line, so the grid can end up partly filled instead of
        ' an exception being raised.
        On Error Resume Next
        Dim ow As New clsPmsErrorLog : Dim i As Integer, sno As Integer, rate As Double, cb As Integer, qty As Double, vat As Double, vat1 As String, vat2 As String, vat3 As String, pt As Double
        Dim pty As Double, lso As Integer, ltp As Double, lds As Double : Dim cn As New ADODB.Connection()
        Dim itmcd As String : Dim firstitem As Boolean, Nadd As Integer, sa As Double, tm As Double, Mdt As Date, Mfrom As Date, Mto As Date, etm As Double, suty As Double, PRAD As Double, bt As Double : Dim rcd As Integer
        Dim er As Object : Dim H As Integer, m As Integer, bDone As Boolean, irow As Integer, grow As Integer, ir As Integer, bQty As Double, Cr As Integer, Cc As Integer
        Dim RS11 As Recordset : Dim RcntPty As Object, Rcnt2 As Double : Dim tstk As Double, tval As Double, Rcntbt As Double, Rcntlt As Double, Rcntst As Double
        cn.Open(constring, "", "", ADODB.ConnectOptionEnum.adConnectUnspecified)
        If (er = 0) Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
        ' Both dates are shown as two-digit day, month and year, and this caption text is later
        ' written to the user log.
        myform.Label3.Text = "Shortage Surplus Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Shortage Surplus Register (Special Report) ||"


        With myform
            ' Row 0 becomes the header, and row 1 stays empty as a spacer before the first section
            ' heading.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(5)
            .MSHFlexGrid1.set_ColWidth(0, 1800)
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColWidth(2, 2500)
            .MSHFlexGrid1.set_ColWidth(3, 1800)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "S NO")
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "REMARKS")
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "NO OF PRODUCTS")
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "GROSS")
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        End With

        Dim itm_grid As Integer : Dim bshort As Integer, rs1 As New ADODB.Recordset
        Dim br As Integer : Dim Writenationalremarks, Writestaterremarks As Boolean : Dim vatprc As String
        rs1 = Nothing : rs1 = New ADODB.Recordset
        ' Any # in the date strings is stripped and the value is re-wrapped in # delimiters to
        ' form a date literal, and the range is inclusive at both ends. A static cursor is used so
        ' that RecordCount returns the actual number of records.
        rs1.Open("Select * From Shortage Where Invdate between #" & Replace(p_Dt1, "#", "") & "# And #" & Replace(p_Dt2, "#", "") & "# Order By Invdate,Invno", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        br = rs1.RecordCount
        If br > 0 Then
            bshort = 0 : bt = 0 : etm = 0
            ' itm_grid starts at 0, so the grid grows from 2 to 4 rows and the SHORTAGE heading
            ' lands on row 2, leaving row 1 blank.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2 : itm_grid = itm_grid + 2
            myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 0, "SHORTAGE")
            myform.MSHFlexGrid1.Row = itm_grid : myform.MSHFlexGrid1.Col = 0 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            Do While rs1.EOF = False
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : itm_grid = itm_grid + 1
                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 0, rs1.Fields("Invno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 1, Format(rs1.Fields("Invdate").Value, "dd/MM/yy"))
                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 2, rs1.Fields("Remarks").Value)
                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 3, rs1.Fields("noitem").Value)
                ' The item count is summed from the cell text just written rather than from the
                ' field, so a non-numeric noitem adds 0 through Val.
                bt = CDbl(Val(bt)) + Val(myform.MSHFlexGrid1.get_TextMatrix(itm_grid, 3))
                ' Gross is shown with two decimals, and etm then sums that formatted text: a gross
                ' of 1234.5 is written as 1234.50 and adds 1234.5 to the total.
                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 4, Format(rs1.Fields("Gross").Value, "########0.00"))
                etm = CDbl(Val(etm)) + Val(myform.MSHFlexGrid1.get_TextMatrix(itm_grid, 4)) : bshort = bshort + 1
                rs1.MoveNext()
            Loop
            'same rs1
            If bshort > 0 Then
                ' Two rows are added so that one blank row separates the last record from the
                ' highlighted total row.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2 : itm_grid = itm_grid + 2
                myform.MSHFlexGrid1.Row = itm_grid : myform.MSHFlexGrid1.Col = 0 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 0, "TOTAL : ")
                myform.MSHFlexGrid1.Row = itm_grid : myform.MSHFlexGrid1.Col = 3 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 3, bt)
                myform.MSHFlexGrid1.Row = itm_grid : myform.MSHFlexGrid1.Col = 4 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 4, Format(Val(etm), "########0.00"))

            End If

        End If
        ' The recordset is closed and released before the variable is reused for the Surplus query
        ' on the same connection.
        If IsNothing(rs1) = False Then
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
            rs1 = Nothing
        End If
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open("Select * From Surplus Where Invdate between #" & Replace(p_Dt1, "#", "") & "# And #" & Replace(p_Dt2, "#", "") & "# Order By Invdate,Invno", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        br = rs1.RecordCount
        If br > 0 Then
            ' Both totals and the record counter are reset so the surplus totals cover only
            ' surplus records. itm_grid is not reset, so this block continues below the shortage
            ' block, or starts at row 2 when no shortage records were found.
            bshort = 0 : bt = 0 : etm = 0
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2 : itm_grid = itm_grid + 2
            myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 0, "SURPLUS")
            myform.MSHFlexGrid1.Row = itm_grid : myform.MSHFlexGrid1.Col = 0 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            Do While rs1.EOF = False
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : itm_grid = itm_grid + 1
                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 0, rs1.Fields("Invno").Value)

                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 1, Format(rs1.Fields("Invdate").Value, "dd/MM/yy"))
                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 2, rs1.Fields("Remarks").Value)
                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 3, rs1.Fields("noitem").Value)
                bt = CDbl(Val(bt)) + Val(myform.MSHFlexGrid1.get_TextMatrix(itm_grid, 3))
                myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 4, Format(rs1.Fields("Gross").Value, "########0.00"))
                ' bshort counts the records written, and the total row below is added only when at
                ' least one record was written.
                etm = CDbl(Val(etm)) + Val(myform.MSHFlexGrid1.get_TextMatrix(itm_grid, 4)) : bshort = bshort + 1
                rs1.MoveNext()
            Loop
            'same rs1
            If bshort > 0 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2 : itm_grid = itm_grid + 2
                myform.MSHFlexGrid1.Row = itm_grid : myform.MSHFlexGrid1.Col = 0 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 0, "TOTAL : ")
                myform.MSHFlexGrid1.Row = itm_grid : myform.MSHFlexGrid1.Col = 3 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 3, bt)
                myform.MSHFlexGrid1.Row = itm_grid : myform.MSHFlexGrid1.Col = 4 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(itm_grid, 4, Format(Val(etm), "########0.00"))

            End If
        End If
        If IsNothing(rs1) = False Then
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
            rs1 = Nothing
        End If
        ' Both branches leave exactly one fixed row, keeping row 0 frozen as the header.
        If myform.MSHFlexGrid1.Rows > 1 Then myform.MSHFlexGrid1.FixedRows = 1 Else myform.MSHFlexGrid1.FixedRows = 1
        ' The log entry records the window title, at most the first 200 characters of the caption,
        ' the connection string and the operator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        rs1 = Nothing
        GC.Collect()
    End Sub
End Class
