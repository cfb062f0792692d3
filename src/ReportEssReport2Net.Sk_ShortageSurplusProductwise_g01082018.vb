' Builds a product-wise shortage and surplus report in a grid on the form passed in, covering one
' date range. It settles the date range first, then sizes a seven-column grid and lists every
' product that has a shortage or surplus line in that range. For each product it runs two sum
' queries and adds a row holding both figures and their difference. Running totals are kept from
' the grid text, a TOTAL row is appended, and a progress window shown over the loop lets the run
' be cancelled.
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports System
Imports ADODB
Imports System.IO.StreamWriter
Imports System.Math
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Array

Partial Public Class ReportEssReport2Net

#Region "Sk_ShortageSurplusProductwise_g01082018"
    ''' <summary>
    ''' The myform argument is late-bound, so it must expose MSHFlexGrid1, Label3, Text and Show.
    ''' </summary>
    Public Sub Sk_ShortageSurplusProductwise_g01082018(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is passed over and the next one runs, so later lines see whatever
        ' values the variables already held.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim Rs1 As ADODB.Recordset
        Dim Rs As ADODB.Recordset
        Dim Cn As ADODB.Connection

        Dim Classi As String
        Dim ReportTitle1 As String
        Dim bg As Integer
        Dim cnt As Integer
        Dim ShortAmt As Double
        Dim ShortQty As Double
        Dim RecCount As Integer
        Dim n As Integer
        Dim strcrdate2 As String
        Dim strcrdate1 As String
        Dim fyear As Date
        Dim Pno As String
        Dim Total_Column As Integer
        Dim shtqty As Double
        Dim Srpqty As Double
        Dim amtdiff As Double
        Dim shtamt As Double
        Dim Srpamt As Double
        Dim qtydiff As Double
        Dim shortqty1 As Double
        Dim shortamt1 As Double
        Dim Serialno As Integer
        Dim surpamt As Double
        Dim surpqty As Double

        Dim strShortFirst1 As String
        Dim strShortSecond1 As String

        Cn = New ADODB.Connection
        Cn.Open(constring)
        ' The grid is emptied before any date or query work, so an earlier report never shows
        ' beside this one.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        ReportFromDate = cddt1
        EndDate = cddt2

        ' When the universal report date is off, the company table's year bounds replace either
        ' date if it is not a date or is only midnight (an unset Date), and the date dialog is
        ' then called in either case; otherwise the dialog is called only when a date is unset.
        If UseReportDateUniv = False Then
            Dim rs2 As New ADODB.Recordset
            Dim SqlStr As String
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            rs2.Open(SqlStr, Cn, 3, -1)
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs2.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs2.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                fyear = rs2.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs2.Close()

            Call Sk_CallDateDialog(constring, 0)
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                Call Sk_CallDateDialog(constring, 0)
            End If
        End If
        ' The backslash makes the slash literal whatever the locale separator, so the
        ' month/day/year text fits the #...# date literals in the queries below.
        strcrdate2 = Format(EndDate, "MM\/dd\/yyyy")
        strcrdate1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        With myform
            .Label3.Text = "Shortage / Surplus Report (Product wise) from: " & ReportFromDate & " To: " & EndDate
            .Text = "Shortage / Surplus Report (Product wise)"
        End With
        ' The first connection only served the date lookup, and it is closed. Report queries use a
        ' new connection opened from the class-level AdoConnectionString.
        If Cn.State = ADODB.ObjectStateEnum.adStateOpen Then Cn.Close()
        Cn = New ADODB.Connection
        Rs1 = New ADODB.Recordset
        Rs = New ADODB.Recordset
        Cn.Open(AdoConnectionString)
        With myform
            .MSHFlexGrid1.rows = (1)
            ' The columns are product name, shortage quantity and amount, surplus quantity and
            ' amount, and their difference. Alignment 1 is left-centre and 7 is right-centre.
            .MSHFlexGrid1.Set_cols(7)
            .MSHFlexGrid1.Set_ColWidth((0), 3000)
            .MSHFlexGrid1.Set_ColWidth((1), 1600)
            .MSHFlexGrid1.Set_ColWidth((2), 1500)
            .MSHFlexGrid1.Set_ColWidth((3), 1400)
            .MSHFlexGrid1.Set_ColWidth((4), 1500)
            .MSHFlexGrid1.Set_ColWidth((5), 1000)
            .MSHFlexGrid1.Set_ColWidth((6), 1500)

            .MSHFlexGrid1.Set_TextMatrix(0, 0, "PRODUCT NAME")
            .MSHFlexGrid1.Set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.Set_ColAlignment(0, 1)

            .MSHFlexGrid1.Set_TextMatrix(0, 1, "SHORTAGE(QTY)")
            .MSHFlexGrid1.Set_ColAlignment(1, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 2, "AMT")
            .MSHFlexGrid1.Set_ColAlignment(2, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 3, "SURPLUS(QTY)")
            .MSHFlexGrid1.Set_ColAlignment(3, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 4, "AMT")
            .MSHFlexGrid1.Set_ColAlignment(4, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 5, "DIFF(QTY)")
            .MSHFlexGrid1.Set_ColAlignment(5, 7)
            .MSHFlexGrid1.Set_TextMatrix(0, 6, "AMT")
            .MSHFlexGrid1.Set_ColAlignment(6, 7)
        End With

        'Note Over Here There 3 Main Calculations QTY and AMOUNT asper Surplus Qty and shortage Qty  asper Surplus Amt and shortage Amt
        'asper Difference Qty & Amt.

        strShortFirst1 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno" _
                   & " From Shortage,Shortagedetail,Product" _
                   & " Where Shortage.Invno = Shortagedetail.Invno" _
                   & " And Shortagedetail.Pno1 = Product.Pno1" _
                   & " And Shortage.Invdate Between #" & strcrdate1 & "#" _
                   & " And #" & strcrdate2 & "#"

        ' This has the same shape as the shortage list so the two can be joined by Union.
        strShortSecond1 = "Select Distinct Product.Pname As Product,Product.Pno1 As Pno" _
                   & " From Surplus,Surplusdetail,Product" _
                   & " Where Surplus.Invno = Surplusdetail.Invno" _
                   & " And Surplusdetail.Pno1 = Product.Pno1" _
                   & " And Surplus.Invdate Between #" & strcrdate1 & "#" _
                   & " And #" & strcrdate2 & "#"


        ' Union drops duplicates, so a product with both shortage and surplus lines appears once,
        ' sorted by name. Mode 3 is a static cursor, which gives RecordCount a real value.
        Rs.Open(strShortFirst1 & " Union " & strShortSecond1 & " Order By Product", Cn, 3, -1)
        RecCount = Rs.RecordCount

        If RecCount > 0 Then

            Do While Not Rs.EOF = True
                ' AbsolutePosition counts from 1, so cnt is 1 only on the first product.
                bg = Rs.AbsolutePosition
                cnt = bg
                ReportTitle1 = "Shortage Surplus Product Wise From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                ' The progress window is created on the first record only; later records poll it.
                ' A True status closes the recordset, the connection and the progress window,
                ' then ends the Sub.
                If Val(cnt) = 1 Then
                    n = pmsSetProcess("Please Wait !!! Preparing Report.....", ReportTitle1)
                Else
                    If pmsProcessStatus(n, "") Then
                        Rs.Close()
                        Cn.Close()
                        Call pmsCloseProcess(n)
                        Exit Sub
                    End If
                End If

                Classi = "Gathering Information....."
                ' The product number from the outer list keys both sum queries below.
                Pno = Rs.Fields("Pno").Value

                If Rs1.State = 1 Then Rs1.Close()
                ' The sums are limited to this product and the same date range. Amount is quantity
                ' times rate per detail line, and single quotes in the key are doubled before it
                ' goes into the text.
                Rs1.Open("Select Sum(Shortagedetail.Quantity) As Qty , Sum(Shortagedetail.Quantity * Shortagedetail.rate) As Amt" &
                         " From Shortage,Shortagedetail" &
                         " Where Shortage.Invno = Shortagedetail.Invno" &
                         " And Val(Shortagedetail.Pno1) = '" & Replace(Pno, "'", "''") & "'" &
                         " And Shortage.Invdate Between #" & strcrdate1 & "# And #" & strcrdate2 & "#", Cn, 3, -1)
                ' A sum over no rows comes back Null, whose text is empty, so a product with no
                ' shortage lines gets zero.
                If (Rs1.Fields("Qty").Value).ToString <> "" Then ShortQty = Rs1.Fields("Qty").Value Else ShortQty = 0
                If (Rs1.Fields("Amt").Value).ToString <> "" Then ShortAmt = Rs1.Fields("Amt").Value Else ShortAmt = 0
                Rs1.Close()

                If Rs1.State = 1 Then Rs1.Close()
                Rs1.Open("Select Sum(Surplusdetail.Quantity) As Qty , Sum(Surplusdetail.Quantity * Surplusdetail.rate) As Amt" &
                         " From Surplus,Surplusdetail" &
                         " Where Surplus.Invno = Surplusdetail.Invno" &
                         " And Val(Surplusdetail.Pno1) = '" & Replace(Pno, "'", "''") & "'" &
                         " And Surplus.Invdate Between #" & strcrdate1 & "# And #" & strcrdate2 & "#", Cn, 3, -1)
                ' A product that only had shortage lines gets zero surplus here in the same way.
                If (Rs1.Fields("Qty").Value).ToString <> "" Then surpqty = Rs1.Fields("Qty").Value Else surpqty = 0
                If (Rs1.Fields("Amt").Value).ToString <> "" Then surpamt = Rs1.Fields("Amt").Value Else surpamt = 0
                Rs1.Close()

                ' The difference is shortage minus surplus, and it goes negative when surplus is
                ' larger. For example, shortage 5 at 50.00 and surplus 2 at 30.00 give 3 and
                ' 20.00.
                shortqty1 = Val(ShortQty) - Val(surpqty)   'Qty
                shortamt1 = Val(ShortAmt) - Val(surpamt)  'Amt

                ' The current row count is the index of the row about to be added, because row 0
                ' is the header.
                Serialno = CType(myform.MSHFlexGrid1.rows, Integer)
                myform.MSHFlexGrid1.rows = Serialno + 1
                myform.MSHFlexGrid1.set_TextMatrix(Serialno, 0, Rs.Fields("Product").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Serialno, 1, ShortQty)
                ' Each total is built by reading back what the grid now holds, so amount totals
                ' add the two-decimal text shown in each row.
                shtqty = Val(shtqty) + Val(myform.MSHFlexGrid1.get_TextMatrix(Serialno, 1))

                myform.MSHFlexGrid1.set_TextMatrix(Serialno, 2, Format(Val(ShortAmt), "########0.00"))
                shtamt = Val(shtamt) + Val(myform.MSHFlexGrid1.get_TextMatrix(Serialno, 2))

                myform.MSHFlexGrid1.set_TextMatrix(Serialno, 3, surpqty)
                Srpqty = Val(Srpqty) + Val(myform.MSHFlexGrid1.get_TextMatrix(Serialno, 3))

                myform.MSHFlexGrid1.set_TextMatrix(Serialno, 4, Format(Val(surpamt), "########0.00"))
                Srpamt = Val(Srpamt) + Val(myform.MSHFlexGrid1.get_TextMatrix(Serialno, 4))

                myform.MSHFlexGrid1.set_TextMatrix(Serialno, 5, shortqty1)
                qtydiff = Val(qtydiff) + Val(myform.MSHFlexGrid1.get_TextMatrix(Serialno, 5))

                myform.MSHFlexGrid1.set_TextMatrix(Serialno, 6, Format(Val(shortamt1), "########0.00"))
                amtdiff = Val(amtdiff) + Val(myform.MSHFlexGrid1.get_TextMatrix(Serialno, 6))


                ' This counts product rows, and only that count decides whether a total row is
                ' written.
                Total_Column = Total_Column + 1
                Rs.MoveNext()
            Loop

            ' A total row is added only when more than one product was listed. For example, three
            ' products fill rows 1 to 3, row 4 stays blank, and TOTAL goes in row 5.
            If Total_Column > 1 Then

                ' This first added row is left empty as a spacer before the total.
                Serialno = CType(myform.MSHFlexGrid1.rows, Integer)
                myform.MSHFlexGrid1.rows = Serialno + 1

                Serialno = CType(myform.MSHFlexGrid1.rows, Integer)
                myform.MSHFlexGrid1.rows = Serialno + 1

                myform.MSHFlexGrid1.Set_TextMatrix(Serialno, 0, "TOTAL : ")

                myform.MSHFlexGrid1.Set_TextMatrix(Serialno, 1, shtqty)
                myform.MSHFlexGrid1.Set_TextMatrix(Serialno, 2, Format(Val(shtamt), "########0.00"))
                myform.MSHFlexGrid1.Set_TextMatrix(Serialno, 3, Srpqty)
                myform.MSHFlexGrid1.Set_TextMatrix(Serialno, 4, Format(Val(Srpamt), "########0.00"))
                myform.MSHFlexGrid1.Set_TextMatrix(Serialno, 5, qtydiff)
                myform.MSHFlexGrid1.Set_TextMatrix(Serialno, 6, Format(Val(amtdiff), "########0.00"))
            End If
        End If

        ' Both the product list and the connection are closed after the loop, whether or not any
        ' products were found.
        Rs.Close()
        Cn.Close()

        ' One more empty row is always appended at the end. Starting from the single header row,
        ' the grid has at least two rows here.
        Serialno = CType(myform.MSHFlexGrid1.rows, Integer)
        myform.MSHFlexGrid1.rows = Serialno + 1
        If myform.MSHFlexGrid1.rows > 1 Then
            ' Freezing the header row and the name column keeps them in view while scrolling.
            myform.MSHFlexGrid1.FixedRows = 1
            myform.MSHFlexGrid1.FixedCols = 1
        Else
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
            myform.MSHFlexGrid1.FixedCols = 1
        End If
        myform.Show()
        If Cn.State = 1 Then
            Cn.Close()
        End If
        ' The progress window opened on the first product is closed only after the form is shown.
        Call pmsCloseProcess(n)
    End Sub
#End Region

End Class
