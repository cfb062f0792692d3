' Fills a six-column flex grid on a caller-supplied form with every productserve row, sorted by
' item name, as the RCM product listing. ProdReportServeAll_Main records the report on a display
' stack (DispStack/DispRecord) and then calls ProdReportServeAll, which builds the grid and runs a
' progress dialog through pmsSetProcess/pmsProcessStatus/pmsCloseProcess. Main returns the updated
' stack depth and record array in retval11 under keys "1" and "2". Both methods use On Error
' Resume Next, so a failing line is skipped and execution carries on.
Imports System.Collections.Specialized
Imports ADODB

Partial Public Class ReportEssReport2Net

    Public Function ProdReportServeAll_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim obja As New clsPmsErrorLog
        Dim clog As ADODB.Connection = New ADODB.Connection
        clog.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        ' DispStack is passed ByVal, so the new depth reaches the caller only through the returned
        ' retval11 entry "1".
        DispStack = DispStack + 1
        ' Slot 0 holds the pipe-joined report label, module code and a trailing "5". Slots 1–6
        ' hold the form, connection string and the two date pairs.
        DispRecord(DispStack, 0) = "RCM Product List" & "|" & "PMS" & "|" & "5"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cddt1
        DispRecord(DispStack, 4) = cddt2
        DispRecord(DispStack, 5) = ReportFromDate
        DispRecord(DispStack, 6) = EndDate
        ' cddt1/cddt2 arrive in the String parameters p_Dt1/p_Dt2, while ReportFromDate and
        ' EndDate fill the DateTime parameters.
        ProdReportServeAll(myform, constring, cddt1, cddt2, ReportFromDate, EndDate, LoginOperator, RptMenuPath, RptLegend, letterformat)
        '******
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        clog.Close()
        Return retval11
    End Function

    Public Sub ProdReportServeAll(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As Integer)
        On Error Resume Next
        Dim obja As New clsPmsErrorLog
        Dim clog As ADODB.Connection = New ADODB.Connection
        clog.Open(constring)
        Dim sq1 As String
        Dim m As Long, cnt As Long, Dd As Integer
        Dim cno As Int32
        Dim pctr As Integer

        '************************
        Dim head(25) As String
        ' cno ends at 6, so head(1)..head(6) map to grid columns 0..5 through pctr - 1. The other
        ' elements of head(25) stay unused.
        cno = 1
        head(cno) = "NO"
        cno = cno + 1
        head(cno) = "NAME"
        cno = cno + 1
        head(cno) = "RATE"
        cno = cno + 1
        head(cno) = "HSN"
        cno = cno + 1
        head(cno) = "TAXPLAN"
        cno = cno + 1
        head(cno) = "ITC"
        ' Three rows are set up front so that row 1 exists before the first record is written.
        ' Each record afterwards adds one more row.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.cols = cno
        myform.mshflexgrid1.FixedRows = 1
        For pctr = 1 To cno
            myform.MSHFlexGrid1.Col = pctr - 1
            myform.MSHFlexGrid1.Row = 0
            myform.MSHFlexGrid1.Text = head(pctr)
        Next

        myform.MSHFlexGrid1.ColWidth(0) = 1000
        myform.MSHFlexGrid1.ColWidth(1) = 3000
        myform.MSHFlexGrid1.ColWidth(2) = 900

        myform.MSHFlexGrid1.ColWidth(3) = 1500
        myform.MSHFlexGrid1.ColWidth(4) = 1500
        myform.MSHFlexGrid1.ColWidth(5) = 800
        ' MSHFlexGrid alignment 1 is left-center and 7 is right-center. Only RATE (column 2) is
        ' right-aligned.
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1

        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 1
        myform.MSHFlexGrid1.ColAlignment(2) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(2) = 7
        myform.MSHFlexGrid1.ColAlignment(3) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(3) = 1
        myform.MSHFlexGrid1.ColAlignment(4) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(4) = 1
        myform.MSHFlexGrid1.ColAlignment(5) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(5) = 1
        '**********************
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| RCM Product Listing Report ||"
        myform.Label3.Text = " RCM Product Listing Report "
        '*************
        Dim tMsg1 As String
        Dim tTitle1 As String
        Dim tcp As Integer
        Dim prg1ctr As Integer
        Dim tRs52 As New ADODB.Recordset

        sq1 = "select productserve.* from productserve  order by productserve.ITEMNAME"

        tRs52 = Nothing
        tRs52 = New ADODB.Recordset
        ' A static cursor is opened so that RecordCount and AbsolutePosition give real values for
        ' the progress logic below.
        tRs52.Open(sq1, clog, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        prg1ctr = 1
        If tRs52.RecordCount > 0 Then
            tRs52.MoveFirst()
        End If
        cnt = tRs52.RecordCount
        Do While tRs52.EOF = False

            Dd = CType(tRs52.AbsolutePosition, Int32)

            m = Dd
            tTitle1 = "RCM Product Listing Report"
            ' The progress dialog is created only on the first record (position 1). Every later
            ' record polls its status instead.
            If (Val(m) = 1) Then
                tcp = pmsSetProcess("Please Wait !!! Preparing Report.....", tTitle1)
            Else
                ' A True status closes the recordset, connection and dialog and exits before the
                ' form is shown or the user log is written.
                If (pmsProcessStatus(tcp, "")) Then
                    tRs52.Close()
                    clog.Close()
                    pmsCloseProcess(tcp)
                    Exit Sub
                End If
            End If
            tMsg1 = "Gathering Information....."
            myform.MSHFlexGrid1.TextMatrix(prg1ctr, 0) = tRs52.Fields("ITEMNO").Value
            myform.MSHFlexGrid1.TextMatrix(prg1ctr, 1) = tRs52.Fields("ITEMNAME").Value
            myform.MSHFlexGrid1.TextMatrix(prg1ctr, 2) = tRs52.Fields("rate").Value
            ' The HSN column is filled from the PRODPACK field.
            myform.MSHFlexGrid1.TextMatrix(prg1ctr, 3) = tRs52.Fields("PRODPACK").Value
            myform.MSHFlexGrid1.TextMatrix(prg1ctr, 4) = tRs52.Fields("TAXPLAN").Value

            ' ITC 1 shows "True" and 2 shows "False". Any other value, including null (Val gives
            ' 0), leaves the cell blank.
            If Val(tRs52.Fields("ITC").Value) = 1 Then
                myform.MSHFlexGrid1.TextMatrix(prg1ctr, 5) = "True"
            ElseIf Val(tRs52.Fields("ITC").Value) = 2 Then
                myform.MSHFlexGrid1.TextMatrix(prg1ctr, 5) = "False"
            End If

            myform.MSHFlexGrid1.Rows += 1
            prg1ctr += 1

            tRs52.MoveNext()
        Loop
        If Not IsNothing(tRs52) Then
            If (tRs52.State = 1) Then tRs52.Close()
            tRs52 = Nothing
        End If
        '**************

        '**********
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Mid truncates the label text to at most 200 characters for the user log.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' When the table is empty the loop never runs, so tcp is still 0 here.
        pmsCloseProcess(tcp)
        clog.Close()
        tRs52 = Nothing
        GC.Collect()
    End Sub
End Class
