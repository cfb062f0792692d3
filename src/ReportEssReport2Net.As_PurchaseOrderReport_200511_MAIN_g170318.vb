' Resolves a reporting date range, shows a selection form listing the companies and products that
' have orders in that range, and passes the chosen lists to a bill-wise or a product-wise order
' routine. The range is held in the class fields ReportFromDate and EndDate. These fall back to
' the company table's year bounds and then pass through Sk_CallDateDialog before any query is
' built. Selections are read back from the grids of SK_FrmCusparty after Sk_LoadCusparty returns,
' so that call must come before the lists are built. A small helper reports whether any data row
' of a grid is ticked.
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Scans data rows from 1, which skips header row 0, and stops at the first row whose column 1
    ''' equals 1. A grid with only its header row gives False.
    ''' </summary>
    Private Function AS_CheckIfAnyItemIsSelectedInGrid_200511(grid) As Boolean
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim i As Integer = 0
        Dim myval As Boolean = False
        For i = 1 To grid.Rows - 1
            If grid.TextMatrix(i, 1) = 1 Then
                myval = True
                Exit For
            End If
        Next
        AS_CheckIfAnyItemIsSelectedInGrid_200511 = myval
    End Function
    ''' <summary>
    ''' The connection opened here only fills the selection form and is closed before the chosen
    ''' routine runs, since that routine is given constring rather than the connection. Under On
    ''' Error Resume Next a failing statement is skipped, so the date and grid checks further down
    ''' act as the guards.
    ''' </summary>
    Public Sub As_PurchaseOrderReport_200511_MAIN_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Emptying the caller's grid first means an early exit leaves it blank rather than showing
        ' an earlier report.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.cols = 0
        With myform
            ReportFromDate = cddt1 : EndDate = cddt2
            If UseReportDateUniv = False Then
                Dim rsajk As New ADODB.Recordset
                Dim str1akj As String = "SELECT yearfrom, yearto,prefix From company"
                rsajk.Open(str1akj, cn, ADODB.CursorTypeEnum.adOpenStatic)
                ' Comparing a Date with "12:00:00 AM" is true for the unset Date value, so a
                ' missing argument falls back to the company table's yearfrom and yearto.
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    ReportFromDate = rsajk.Fields("yearfrom").Value : ReportFromDate.AddDays(-1)
                    EndDate = rsajk.Fields("yearto").Value : ReportFromDate.AddDays(1)
                    YearFromDate = rsajk.Fields("yearfrom").Value : ReportFromDate.AddDays(-1)
                Else
                    ReportFromDate = cddt1 : EndDate = cddt2
                End If
                rsajk.Close()

                Call Sk_CallDateDialog(constring, 0)
            Else
                ' In this branch the dialog appears only when a date is missing, while the branch
                ' above always shows it.
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    Call Sk_CallDateDialog(constring, 0)
                End If
            End If

            ' The escaped slashes keep the separator literal in any locale, giving the month-first
            ' form that the #...# date literals in the queries below expect.
            Dim cdt1c As String = Format(ReportFromDate, "MM\/dd\/yyyy")
            Dim cdt2c As String = Format(EndDate, "MM\/dd\/yyyy")
            ' cddt1 and cddt2 are ByVal, so this only updates local copies to the range in effect
            ' after the dialog.
            cddt1 = ReportFromDate : cddt2 = EndDate
            If IsDate(ReportFromDate) = False Then Exit Sub
            If IsDate(EndDate) = False Then Exit Sub
            Dim rs As New ADODB.Recordset

            ' These sixteen strings configure Sk_LoadCusparty in groups of four: option list,
            ' company list, product list and a grouping option. Each group holds its items or
            ' query, its headings, then the values 3600 and 0.
            Dim mystr1 As String = "|SL|BILL WISE,PRODUCT WISE"
            Dim mystr2 As String = ""
            Dim mystr3 As String = "3600"
            Dim mystr4 As String = "0"
            ' The union adds a 'BLANK' row with code 0 to the distinct parties with orders dated
            ' in the range, and the combined list is sorted by name.
            Dim mystr5 As String = "SELECT pname, pcode FROM (SELECT 'BLANK' AS pname, 0 AS pcode From companyorder Union SELECT DISTINCT party.pname, companyorder_1.pcode FROM  (companyorder companyorder_1 INNER JOIN party ON companyorder_1.pcode = party.pcode)  where companyorder_1.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) order by pname"
            Dim mystr6 As String = "COMPANY NAME,CODE"
            Dim mystr7 As String = "3600"
            Dim mystr8 As String = "0"
            ' The right outer joins keep every order in the range, even one with no detail or no
            ' matching product, so rows with a null name or code can appear.
            Dim mystr9 As String = "SELECT distinct product.pname, companyorderdetail.pno1,product.noofcase FROM ((product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) RIGHT OUTER JOIN companyorder ON companyorderdetail.sno = companyorder.sno)  where companyorder.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# order by product.pname"
            Dim mystr10 As String = "PRODUCTS,CODE,CASES"
            Dim mystr11 As String = "3600"
            Dim mystr12 As String = "0"
            Dim mystr13 As String = "GROUP BY COMPANY"
            Dim mystr14 As String = ""
            Dim mystr15 As String = "3600"
            Dim mystr16 As String = "0"

            Sk_LoadCusparty(mystr1, 1, mystr2, mystr3, mystr4, 2, cn, 0, "", "", mystr5, 0, mystr6, mystr7, mystr8, 1, cn, mystr9, 0, mystr10, mystr11, mystr12, 1, cn, mystr13, 1, mystr14, mystr15, mystr16, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            ' Rejecting the form, or an option grid holding only its header row, jumps to the
            ' cleanup label without running a report.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                GoTo skjskj
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo skjskj
            Dim gSelectProductWise As Boolean = False

            Dim gstock As String
            Dim gstock1 As String
            Dim gstock2 As String
            Dim gstock11 As String

            Dim cnt1 As Integer
            ' A tick in row 1 of the option grid selects the bill-wise routine (1). Anything else
            ' selects the product-wise one (2).
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                cnt1 = "1"
            Else
                cnt1 = "2"
            End If

            Dim i As Object
            Dim gchk As Integer = 0
            ' Collects column 3 of every ticked row as a comma list. For ticked rows holding 5 and
            ' 12 it gives "5,12".
            For i = 1 To SK_FrmCusparty.mshflexgrid2.Rows - 1
                If SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 1) = 1 Then
                    If gstock = "" Then
                        gstock = SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 3)
                    Else
                        gstock = gstock & "," & SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 3)
                    End If
                    gchk = 1
                End If
            Next
            ' With nothing ticked, every row is taken, so no selection means all listed rows:
            ' values 5, 9 and 12 give "5,9,12".
            If gchk = 0 Then
                For i = 1 To SK_FrmCusparty.mshflexgrid2.Rows - 1
                    If gstock = "" Then
                        gstock = SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 3)
                    Else
                        gstock = gstock & "," & SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 3)
                    End If
                Next
            End If
            gchk = 0
            ' Same rule for column 2, with each value in single quotes, for example "'A','B'".
            For i = 1 To SK_FrmCusparty.mshflexgrid2.Rows - 1
                If SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 1) = 1 Then
                    If gstock1 = "" Then
                        gstock1 = "'" & SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 2) & "'"
                    Else
                        gstock1 = gstock1 & "," & "'" & SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 2) & "'"
                    End If
                    gchk = 1
                End If
            Next
            If gchk = 0 Then
                For i = 1 To SK_FrmCusparty.mshflexgrid2.Rows - 1
                    If gstock1 = "" Then
                        gstock1 = "'" & SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 2) & "'"
                    Else
                        gstock1 = gstock1 & "," & "'" & SK_FrmCusparty.mshflexgrid2.TextMatrix(i, 2) & "'"
                    End If
                Next
            End If
            gchk = 0
            ' The product grid is read the same way into gstock2 from column 3, then into gstock11
            ' as quoted column 2 values.
            For i = 1 To SK_FrmCusparty.mshflexgrid3.Rows - 1
                If SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 1) = 1 Then
                    If gstock2 = "" Then
                        gstock2 = SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 3)
                    Else
                        gstock2 = gstock2 & "," & SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 3)
                    End If
                    gchk = 1
                End If
            Next
            If gchk = 0 Then
                For i = 1 To SK_FrmCusparty.mshflexgrid3.Rows - 1
                    If gstock2 = "" Then
                        gstock2 = SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 3)
                    Else
                        gstock2 = gstock2 & "," & SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 3)
                    End If
                Next
            End If
            gchk = 0
            For i = 1 To SK_FrmCusparty.mshflexgrid3.Rows - 1
                If SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 1) = 1 Then
                    If gstock11 = "" Then
                        gstock11 = "'" & SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 2) & "'"
                    Else
                        gstock11 = gstock11 & "," & "'" & SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 2) & "'"
                    End If
                    gchk = 1
                End If
            Next
            If gchk = 0 Then
                For i = 1 To SK_FrmCusparty.mshflexgrid3.Rows - 1
                    If gstock11 = "" Then
                        gstock11 = "'" & SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 2) & "'"
                    Else
                        gstock11 = gstock11 & "," & "'" & SK_FrmCusparty.mshflexgrid3.TextMatrix(i, 2) & "'"
                    End If
                Next
            End If
            ' A list is empty only when the company or product grid has no data rows. In that
            ' case the report is skipped.
            If gstock = "" Or gstock2 = "" Then GoTo skjskj

            ' A tick in row 1 of the fourth grid sets the flag passed to whichever routine runs.
            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
                gSelectProductWise = True
            Else
                gSelectProductWise = False
            End If
            ' cnt1 is an Integer assigned from "1" or "2", so this is a numeric test. Only gstock
            ' and gstock2 are handed to the routine.
            If cnt1 = 1 Then
                If cn.State = 1 Then cn.Close()
                Call AS_BillWise_ProductOrder_200511_g170318(myform, constring, gstock, gstock2, gSelectProductWise)
            Else
                If cn.State = 1 Then cn.Close()
                Call AS_ProductWise_ProductOrder_200511_g170318(myform, constring, gstock, gstock2, gSelectProductWise)
            End If
            SK_FrmCusparty.Close()
skjskj:
            ' The state test avoids a second close when a routine branch has already closed the
            ' connection.
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
        End With
    End Sub


End Class
