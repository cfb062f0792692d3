' Collects the party and status-type filters for a replace-in/replace-out report, then passes them
' to NK_ReplaceInOutBillCopy_status_g160318. It first settles the date range from the arguments,
' from the company year or through SK_CallDateDialog. It then builds a query of the distinct
' parties that have replacein credit dates or replaceout invoice dates in that range. That query
' and its column settings go to SK_LoadCusparty, and afterwards the routine reads the ticks left
' in SK_FrmCusparty. Every exit path closes the connection, and the last one does so before the
' report routine is called.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports NorneNor.SK_ModCusparty
Imports ADODB

Partial Public Class ReportEssReport2Net

	Sub NK_ReplaceInOutBillCopy_status_MAIN_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' A failing statement is skipped and the next one runs, so a failed open or query leaves
		' later steps with empty values instead of stopping the routine.
		On Error Resume Next


        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        Dim strquer As Object

        Dim g As Object
        Dim o As Object
        Dim r As Object
        Dim s As Object
        Dim u As Object
        Dim as1 As Object

        Dim bg As Object
        Dim bh As Object
        Dim bi As Object
        Dim bj As Object
        Dim bm As Object

        cn.Open(constring)

        ' Empties the caller's grid before any report output is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)

        On Error Resume Next

        Dim form1 As Object

        form1 = myform


        'Date Dialog Call
        ReportFromDate = cddt1
        EndDate = cddt2

        ' With the universal date off, the company year replaces a range that is not a date or
        ' equals "12:00:00 AM" as text. The dialog is then called either way, while the other
        ' branch calls it only for such an unset range.
        If UseReportDateUniv = False Then

            Dim rsdate As Recordset
            rsdate = New ADODB.Recordset
            strquer = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(strquer, cn, 3, -1)


            If (Not IsDate(ReportFromDate)) Or (ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate)) Or (EndDate = "12:00:00 AM") Then
                ReportFromDate = rsdate.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rsdate.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                YearFromDate = rsdate.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            rsdate.Close()

            SK_CallDateDialog(constring, 0)
        Else
            If (Not IsDate(ReportFromDate)) Or (ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate)) Or (EndDate = "12:00:00 AM") Then
                SK_CallDateDialog(constring, 0)
            End If
        End If

        ' The escaped slash stays literal whatever the locale's date separator is, so 5 March 2024
        ' becomes 03/05/2024. g and o carry these texts to the report routine.
        g = Format(ReportFromDate, "MM\/dd\/yyyy")
        o = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ' The dialog may still leave an invalid date, and then the routine stops with no selection
        ' form shown.
        If Not IsDate(ReportFromDate) Then
            If cn.State = 1 Then cn.Close()
            Exit Sub
        End If

        If Not IsDate(EndDate) Then
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
            Exit Sub
        End If


        Dim q As String
        Dim q1 As String

        ' Uses #…# date literals, and BETWEEN includes both ends. Union All keeps repeats, which
        ' q1 then removes with DISTINCT and sorts by pname.
        q = "SELECT  party.pname, party.pcode FROM replacein LEFT JOIN party ON replacein.pcode = party.pcode where replacein.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# Union All SELECT  party.pname, party.pcode FROM replaceout LEFT JOIN party ON replaceout.pcode = party.pcode  where replaceout.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#"
        q1 = "Select distinct pname,pcode from (" & q & ") order by pname"

        ' s, u and as1 set up the party list, and bg, bh, bi and bj set up the status list. The
        ' order of the four bg entries matches rows 1 to 4 of MSHFlexGrid2, which are read further
        ' down.
        r = q1
        s = "PARTY NAME,CODE"
        u = "3600"
        as1 = "0"

        bg = "EXPIRY, BREAKAGE,PRICEDIFF,SALES RETURN"
        bh = "3000,1000"

        bi = "1,1"
        bj = "SELECT STATUS TYPE"


        Call SK_LoadCusparty(r, 0, s, u, as1, 1, cn, 0, "",
            "Group By Party", bg, 1, bj, bh, bi, 1, cn,
            "", 0, "", "", "", 0, Nothing,
            "", 0, "", "", "", 0, Nothing,
            "", 0, 0, 0, 0, 0, 0, 0, False,
            "Select The Range", "", "", False)
        ' A ticked cbCheckReject ends the routine with no report, after the form and the
        ' connection are closed.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
        Else

            If SK_FrmCusparty.MSHFlexGrid1.rows = -1 Then
                If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
                Exit Sub
            End If
            Dim pcode As String
            Dim les As Integer

            Dim statusval As Boolean
            Dim counter As Object

            Dim ll As Object
            Dim pp As Object

            ' les is fixed at 3 and passed on unchanged.
            les = 3

            statusval = False

            counter = 0

            ' Row 0 is skipped. Column 1 holds 1 for a ticked party and column 3 holds its code,
            ' so ticks on codes A1 and C7 give "A1,C7", and counter records that at least one row
            ' was ticked.
            For pp = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1 Step 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pp, 1) = 1 Then
                    If pcode = "" Then

                        pcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pp, 3)
                    Else
                        pcode = pcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pp, 3)
                    End If
                    counter = 1
                End If
            Next pp
            ' With no ticks, every listed party's code goes into the list.
            If counter = 0 Then
                For ll = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1 Step 1
                    If pcode = "" Then

                        pcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ll, 3)
                    Else
                        pcode = pcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ll, 3)
                    End If
                Next ll
            End If

            ' Check1 only sets statusval, which is passed on.
            If SK_FrmCusparty.Check1.Checked = True Then
                statusval = True

            End If

            '****contractorstype from form******

            bm = ""

            ' Each ticked status row adds its quoted letter, so ticks on rows 1 and 3 give
            ' "'E','P'".
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                bm = "'E'"
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                If bm = "" Then
                    bm = "'B'"
                Else
                    bm = bm & ",'B'"
                End If
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                If bm = "" Then
                    bm = "'P'"
                Else
                    bm = bm & ",'P'"
                End If
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
                If bm = "" Then
                    bm = "'F'"
                Else
                    bm = bm & ",'F'"
                End If
            End If

            ' With no status ticked, all four letters are used.
            If bm = "" Then
                bm = "'E','B','P','F'"
            End If

            '****contractorstype from form******


            If pcode = "" Then
                ' An empty code list means no parties were listed, so the routine stops.
                SK_FrmCusparty.Close()
                If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
                Exit Sub
            End If

            ' The form and the connection are closed first, and the report routine receives
            ' constring rather than cn.
            SK_FrmCusparty.Close()
            form1 = Nothing

            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()

            NK_ReplaceInOutBillCopy_status_g160318(myform, constring, ReportFromDate, EndDate, g, o, pcode, les, statusval, bm, LoginOperator)
        End If
    End Sub

End Class
