' Drives the sales outstanding report by company. It settles the report date range, shows a
' selection dialog listing companies with unpaid sale or transfer-out invoices in that range,
' reads the user's choices back from the dialog's grids, and passes them to
' NK_SALEOUTSTANDING_COMPANY_MONTH_g160318. The dates travel through the shared ReportFromDate,
' EndDate and YearFromDate fields, which Sk_CallDateDialog may change before they are formatted
' for SQL. The Sk_FrmCusparty grids are cleared first, so only selections made in this run are
' read.
Imports NorneNor.Module1
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient '------------ For SQL Server
Imports ADODB
Imports System.Drawing.Printing
Imports System.Drawing.Text

Partial Public Class ReportEssReport2Net

    Sub NK_SALEOUTSTANDING_COMPANY_MONTH_Main_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution continues, so a bad connection or a
        ' missing grid cell does not stop the flow.
        On Error Resume Next
        Dim cnn As New ADODB.Connection
        AdoConnectionString = constring
        cnn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)


        Sk_FrmCusparty.MSHFlexGrid2.Clear()
        Sk_FrmCusparty.MSHFlexGrid1.Clear()
        ReportFromDate = cddt1
        EndDate = cddt2

        Dim ADORs1 As ADODB.Recordset = Nothing
        If UseReportDateUniv = False Then
            ADORs1 = New ADODB.Recordset
            Dim str As Object
            str = "SELECT yearfrom, yearto,prefix From company"
            ADORs1.Open(str, cnn, 3, -1)
            ' A date equal to "12:00:00 AM" has no date part, so it counts as unset; the yearfrom
            ' and yearto of the first company row are then used, otherwise the caller's dates are
            ' kept.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = ADORs1.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = ADORs1.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                YearFromDate = ADORs1.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            ADORs1.Close()
            ' On this path the date dialog is always shown; on the other path it is shown only
            ' when a date is missing.
            Sk_CallDateDialog(constring, 0)
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                Sk_CallDateDialog(constring, 0)
            End If

        End If

        Dim s1 As Object
        Dim s2 As Object

        ' The escaped slashes give a literal "/" whatever the regional settings, so 5 March 2016
        ' becomes 03/05/2016, the month-first form placed inside the #...# date literals below.
        s1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        s2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        Dim S As Object
        Dim u As Object
        Dim SSQL As Object
        Dim DeLiMitStr As Object
        Dim FieldStr As Object

        Dim str1 As Object

        S = "|SL|SALE, TRANSEROUT"
        ' Selects each party with accounttype 2 whose products appear on a sale invoice in the
        ' range where GROSS is above PAID.
        SSQL = "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM " & _
            "((sale INNER JOIN saledetail ON sale.invno=saledetail.invno)INNER JOIN product ON product.pno1=saledetail.pno1)INNER JOIN party ON party.pcode=product.company WHERE party.accounttype=2 AND SALE.invdate " & _
             "between # " & s1 & "# and # " & s2 & "# AND SALE.GROSS > SALE.PAID"
        ' Applies the same test to transfer-out invoices; UNION removes parties found in both
        ' halves, and ORDER BY sorts the combined result by name.
        SSQL = SSQL & " union" & " " & _
        "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM " & _
          "((transferout INNER JOIN transferoutdetail ON transferout.invno=transferoutdetail.invno)INNER JOIN product ON product.pno1=transferoutdetail.pno1)INNER JOIN party ON party.pcode=product.company WHERE party.accounttype=2 AND transferout.invdate " & _
           "between # " & s1 & "# and # " & s2 & "# AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID ORDER BY pname"
        str1 = "INCLUDE CREDIT, INCLUDE DETAIL"
        u = "SELECT TYPE"
        DeLiMitStr = "SELECT PARTY NAME, PCODE"
        FieldStr = "SELECT TYPE"


        ' Shows the selection dialog with the invoice types, the party list from SSQL, and the
        ' credit and detail options; the user's choices are read back from the dialog's grids
        ' below.
        Sk_LoadCusparty(CType(S, String), 1, CType(u, String), "3000", "1", 1, cnn, 0, "", "", CType(SSQL, String), 0, CType(DeLiMitStr, String), "5000,1000", "1,1", 1, cnn, CType(str1, String), 1, CType(FieldStr, String), "3000", "1", 1, cnn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        Dim i As Object
        Dim cnt As Object
        Dim sl As Object
        Dim m As Object
        Dim n As Object
        Dim dt As Object
        Dim sr As Object


        ' A ticked reject box skips the report, and control falls through to closing the
        ' connection.
        If Sk_FrmCusparty.cbCheckReject.Checked = True Then
        Else

            ' Ticking both types, or neither, selects both (sl = 3); ticking only row 1 gives sl =
            ' 1, and ticking only row 2 gives sl = 2.
            If CType(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1), Object) = 1 And CType(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1), Object) = 1 Or CType(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1), Object) = 0 And CType(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1), Object) = 0 Then
                sl = 3

            Else
                If CType(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1), Object) = 1 Then
                    sl = 1
                Else
                    If CType(Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1), Object) = 1 Then
                        sl = 2
                    End If

                End If
            End If


            m = 0
            ' A grid holding only its header row has no parties, so n stays empty and the report
            ' is skipped at A1.
            If Sk_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                GoTo A1
            End If
            ' Builds a comma list of the column-3 codes from ticked rows; n starts as Nothing,
            ' which equals "", so ticking C1 and C7 gives "C1,C7".
            For i = 1 To Sk_FrmCusparty.MSHFlexGrid2.Rows - 1
                If CType(Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1), Object) = 1 Then
                    If n = "" Then
                        n = Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)

                    Else

                        n = n & "," & Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    cnt = cnt + 1
                    m = m + 1
                End If
            Next i

            ' When no row is ticked, every listed party is included.
            If m = 0 Then
                For i = 1 To Sk_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If n = "" Then
                        n = Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else

                        n = n & "," & Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    cnt = cnt + 1

                Next i


            End If

A1:
            If n = "" Then
                GoTo A2
            End If
            ' Rows 1 and 2 of the options grid become the dt and sr flags: 1 when ticked, 0
            ' otherwise.
            If CType(Sk_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1), Object) = "1" Then
                dt = 1
            Else
                dt = 0
            End If
            If CType(Sk_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1), Object) = "1" Then
                sr = 1


            Else
                sr = 0
            End If

            ' This connection is closed before the report builder runs; the builder is given
            ' constring instead.
            If cnn.State = 1 Then
                cnn.Close()
            End If
            NK_SALEOUTSTANDING_COMPANY_MONTH_g160318(myform, constring, CType(s1, String), CType(s2, String), ReportFromDate, EndDate, CType(sl, Object), CType(n, Object), CType(dt, Object), CType(sr, Object), YearFromDate, LoginOperator, RptMenuPath, RptLegend, LetterFormat)


        End If
A2:
        ' Every path reaches this point, including reject and an empty selection, so the
        ' connection is released unless it is already closed.
        If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cnn.Close()
        End If
    End Sub


End Class
