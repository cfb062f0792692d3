' Runs a batch-wise stock status report from a selection dialog. It reads billseriessize from the
' parameter table and opens the dialog through SK_LoadCusparty. It then turns the ticked rows of
' the dialog's two grids into a rate choice and a quoted batch list. If any batches result, it
' pushes the report's arguments onto the caller's DispRecord stack, runs
' StockStatusBatAllOnlyBatch, and returns retval11. pmsCheckPharmaRetail decides which mode the
' dialog opens in.
Imports ADODB
Imports System.Collections.Specialized

Partial Public Class ReportEssReport2Net

#Region " STOCK STATUS BATCH WISE"
    ''' <summary>
    ''' Only the path that runs the report returns a value: retval11 holding the new DispStack under
    ''' "1" and DispRecord under "2". The other paths reach Exit Function or End Function without
    ''' setting one.
    ''' </summary>
    Function StockStatusBatAllOnlyBatch_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog
        Dim dcnn As New ADODB.Connection
        dcnn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = ""
        myform.Text = ""

        Dim billseriessize As String

        Dim sqlst As String
        Dim myrs As New ADODB.Recordset

        sqlst = "select * from parameter"
        myrs = Nothing
        myrs = New ADODB.Recordset
        ' Reads billseriessize from the first row of parameter, then closes and releases the
        ' recordset before the dialog opens.
        myrs.Open(sqlst, dcnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        billseriessize = myrs("billseriessize").Value
        If Not IsNothing(myrs) Then
            If myrs.State = ObjectStateEnum.adStateOpen Then
                myrs.Close()
            End If
            myrs = Nothing
        End If

        Dim querystring1, querystring2, querystring3 As String
        Dim massqueryst As String
        Dim reportseriessize As String
        Dim dateselectiontype As String
        Dim reporttype As String
        Dim htext2, htext3 As String
        Dim passbatsl As String

        ' These strings and sizes are handed to SK_LoadCusparty. querystring2 asks for the
        ' distinct batch numbers in stock, in order.
        querystring1 = "|SL|PURCHASE RATE, SALE RATE, TRADE RATE, INST RATE, NET RATE, MRP RATE"
        querystring2 = "SELECT DISTINCT stock.batchno FROM STOCK ORDER BY batchno"
        querystring3 = "SELECT BATCH NO"
        massqueryst = "SELECT RATE"
        reportseriessize = "2500"
        dateselectiontype = "1"
        reporttype = "Select Invoice Type Batch wise"

        Dim PharmaRstatus As Integer
        PharmaRstatus = pmsCheckPharmaRetail()
        Dim fFromReport As Boolean
        ' fFromReport is True only when the company table holds a row with sectorid 5.
        If PharmaRstatus = 1 Then
            fFromReport = True
        Else
            fFromReport = False
        End If

        ' The code reads SK_FrmCusparty's controls right after this call, so the user's choices
        ' must be in place when it returns.
        SK_LoadCusparty(querystring1, 1, massqueryst, reportseriessize, dateselectiontype, 2, dcnn, 0, "", "", querystring2, 0, querystring3, reportseriessize, dateselectiontype, 1, dcnn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, reporttype, "", "Show Quantity In Unit1 And Unit2", fFromReport)
        With SK_FrmCusparty

            ' A checked cbCheckReject abandons the selection: nothing is built, and the dialog and
            ' connection are closed at the end.
            If .cbCheckReject.Checked = True Then
            Else
                Dim itemrowcount As Integer
                Dim g As Object
                Dim Reserverd As Integer

                ' Loops below start at row 1, so Rows = 1 means no data rows. The first of rows 1
                ' to 6 with 1 in column 1 supplies passbatsl from column 2. For example, if only
                ' row 3 is ticked, passbatsl is row 3's text.
                If Not .MSHFlexGrid1.Rows = 1 Then
                    If .MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                        passbatsl = .MSHFlexGrid1.get_TextMatrix(1, 2)
                    ElseIf .MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        passbatsl = .MSHFlexGrid1.get_TextMatrix(2, 2)
                    ElseIf .MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                        passbatsl = .MSHFlexGrid1.get_TextMatrix(3, 2)
                    ElseIf .MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                        passbatsl = .MSHFlexGrid1.get_TextMatrix(4, 2)
                    ElseIf .MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
                        passbatsl = .MSHFlexGrid1.get_TextMatrix(5, 2)
                    ElseIf .MSHFlexGrid1.get_TextMatrix(6, 1) = 1 Then
                        passbatsl = .MSHFlexGrid1.get_TextMatrix(6, 2)
                    End If

                    ' Check2 becomes the Reserverd flag, 1 or 0, passed last to
                    ' StockStatusBatAllOnlyBatch.
                    If .Check2.Checked = True Then
                        Reserverd = 1
                    Else
                        Reserverd = 0
                    End If

                    Dim normalselected As Integer

                    normalselected = 0

                    Dim bothitemsl As String

                    ' Each row with 1 in column 1 adds its column-2 batch to a comma list, quoted
                    ' and with single quotes doubled. For example, ticks on A1 and B'2 give
                    ' 'A1','B''2'.
                    If Not .MSHFlexGrid2.Rows = 1 Then
                        For g = 1 To .MSHFlexGrid2.Rows - 1
                            If .MSHFlexGrid2.get_TextMatrix(g, 1) = 1 Then
                                If bothitemsl = "" Then
                                    bothitemsl = "'" & Replace(.MSHFlexGrid2.get_TextMatrix(g, 2), "'", "''") & "'"
                                Else
                                    bothitemsl = bothitemsl & "," & "'" & Replace(.MSHFlexGrid2.get_TextMatrix(g, 2), "'", "''") & "'"
                                End If
                                itemrowcount = itemrowcount + 1
                                normalselected = normalselected + 1
                            End If

                        Next

                        ' With nothing ticked, every row's batch is taken, so an empty selection
                        ' means all batches.
                        If normalselected = 0 Then
                            For g = 1 To .MSHFlexGrid2.Rows - 1
                                If bothitemsl = "" Then
                                    bothitemsl = "'" & Replace(.MSHFlexGrid2.get_TextMatrix(g, 2), "'", "''") & "'"
                                Else
                                    bothitemsl = bothitemsl & "," & "'" & Replace(.MSHFlexGrid2.get_TextMatrix(g, 2), "'", "''") & "'"
                                End If
                                itemrowcount = itemrowcount + 1
                            Next
                        End If

                        ' An empty list ends the method before the dialog is closed or anything is
                        ' pushed.
                        If bothitemsl = "" Then
                            dcnn.Close()
                            Exit Function
                        End If

                        .Close()

                        ' DispStack rises by one, and slots 0 to 8 of the new row get a title with
                        ' a |PMS| tag plus the arguments given to the report below.
                        DispStack = DispStack + 1
                        DispRecord(DispStack, 0) = "Stock Report, Batch Wise Only Batch" & "|PMS|" & 5
                        DispRecord(DispStack, 1) = myform
                        DispRecord(DispStack, 2) = constring
                        DispRecord(DispStack, 3) = htext2
                        DispRecord(DispStack, 4) = htext3
                        DispRecord(DispStack, 5) = CStr(ReportFromDate)
                        DispRecord(DispStack, 6) = CStr(EndDate)
                        DispRecord(DispStack, 7) = bothitemsl
                        DispRecord(DispStack, 8) = passbatsl

                        ' The dates passed here are ReportFromDate and EndDate, not the cddt1 and
                        ' cddt2 parameters.
                        StockStatusBatAllOnlyBatch(myform, constring, htext2, htext3, ReportFromDate, EndDate, bothitemsl, passbatsl, LoginOperator, RptMenuPath, RptLegend, letterformat, Reserverd)

                        ' retval11 is cleared and refilled on each run, so it carries only this
                        ' call's stack depth and record array.
                        retval11.Clear()
                        retval11.Add("1", DispStack)
                        retval11.Add("2", DispRecord)

                        dcnn.Close()
                        Return retval11
                    End If
                End If
            End If
        End With
        ' Reached when the selection was rejected or a grid had no data rows.
        SK_FrmCusparty.Close()
        dcnn.Close()
    End Function

#End Region

    ''' <summary>
    ''' Returns 1 when any company row has sectorid 5, else 0. It opens its own OleDb connection
    ''' from AdoConnectionString rather than using the constring given to the report method.
    ''' </summary>
    Function pmsCheckPharmaRetail() As Integer
        On Error Resume Next
        Dim strsql As String = String.Empty
        Dim dt As New DataTable
        Dim da As New OleDb.OleDbDataAdapter
        Dim oledbconn As New OleDb.OleDbConnection(AdoConnectionString)

        oledbconn.Open()
        strsql = "Select sectorid from company where sectorid=5"
        da = New OleDb.OleDbDataAdapter(strsql, oledbconn)
        da.Fill(dt)
        Dim rowcount As Integer = dt.Rows.Count
        oledbconn.Close()

        If rowcount > 0 Then
            Return 1
        Else
            Return 0
        End If

    End Function

End Class
