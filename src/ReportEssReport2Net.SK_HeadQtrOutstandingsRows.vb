' Filters the rows of the form's MSHFlexGrid1 by balance type and recomputes totals for the rows
' left. SK_ApplyHeadQtrOutstandingsFilter scans the rows in order and treats each one as a group
' header, a detail, a TOTAL or a GRAND TOTAL row. It hides a row by setting its height to zero.
' Hidden rows are removed only after the scan, so row indices stay fixed while the sums are
' gathered.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' P_Rt1 = 2 selects the grouped layout, whose balance columns start at 7. stype is passed to
    ''' SK_ShowHeadQtrOutstandingsRow. The group sums reset at every TOTAL or header row, while the
    ''' grand sums and adnCol cover the whole grid.
    ''' </summary>
    Private Sub SK_ApplyHeadQtrOutstandingsFilter(ByVal myform As Object, ByVal P_Rt1 As Integer, ByVal stype As Integer)
        Dim ci As Integer
        Dim cNm As Integer
        Dim dsc As Double
        Dim grandaTotal As Double
        Dim grandcTotal As Double
        Dim grandBtotal As Double
        Dim grandAsum As Double
        Dim grandBsum As Double
        Dim grandCsum As Double
        Dim grandDsum As Double
        Dim kpj As Integer
        Dim jLstBRow2 As Integer
        Dim adnCol As Integer
        If Val(P_Rt1) = 2 Then cNm = 7 Else cNm = 1

        For ci = 1 To myform.MSHFlexGrid1.Rows - 1
            Dim sText1 As String = UCase(Trim(myform.MSHFlexGrid1.get_TextMatrix(ci, 0)))
            Dim sText2 As String = Trim(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm + 3))
            Dim sumvalA As Double = 0
            Dim sumvalB As Double = 0
            Dim deltaBal As Double = 0
            Dim netBal As Double = 0
            Dim tVar1 As Double = 0
            Dim tVar2 As Double = 0
            ' With no balance text, a balance is built from column cNm plus cNm+1 (debit) and
            ' cNm+2 (credit). For example, "100.00 CR", 50 and 30 give 50 against 130, which is
            ' "80.00 CR". The result only classifies the row and is never written back.
            If sText2 = "" And Trim(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm)) <> "" Then
                SK_AddHeadQtrOutstandingsBalance(Trim(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm)), sumvalA, sumvalB)
                deltaBal = Val(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm + 1))
                netBal = Val(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm + 2))
                tVar1 = Val(sumvalA) + Val(deltaBal)
                tVar2 = Val(sumvalB) + Val(netBal)
                If Val(tVar1) >= Val(tVar2) Then
                    sText2 = Format(Val(tVar1) - Val(tVar2), "########0.00") + " DR"
                Else
                    sText2 = Format(Val(tVar2) - Val(tVar1), "########0.00") + " CR"
                End If
            End If
            If sText1 = "TOTAL :" Or sText1 = "TOTAL" Then
                ' kpj counts the detail rows shown in this group. When it is zero, both the TOTAL
                ' row and its header are hidden.
                If kpj = 0 Then
                    myform.MSHFlexGrid1.set_RowHeight(ci, 0)
                    If Val(jLstBRow2) > 0 Then myform.MSHFlexGrid1.set_RowHeight(jLstBRow2, 0)
                Else
                    SK_WriteHeadQtrOutstandingsTotal(myform, ci, cNm, dsc, grandaTotal, grandcTotal, grandAsum, Val(P_Rt1) = 1)
                End If

                dsc = 0
                grandaTotal = 0
                grandcTotal = 0
                grandAsum = 0
                kpj = 0
                jLstBRow2 = 0
            ElseIf sText1 = "GRAND TOTAL" Then
                ' adnCol counts the detail rows shown across the whole grid, so a fully filtered
                ' grid also hides GRAND TOTAL.
                If Val(adnCol) = 0 Then
                    myform.MSHFlexGrid1.set_RowHeight(ci, 0)
                Else
                    SK_WriteHeadQtrOutstandingsTotal(myform, ci, cNm, grandBtotal, grandBsum, grandCsum, grandDsum, Val(P_Rt1) = 1)
                End If
            ElseIf Val(P_Rt1) = 2 And sText2 = "" And sText1 <> "" Then
                If Val(jLstBRow2) > 0 And Val(kpj) = 0 Then myform.MSHFlexGrid1.set_RowHeight(jLstBRow2, 0)
                jLstBRow2 = ci
                dsc = 0
                grandaTotal = 0
                grandcTotal = 0
                grandAsum = 0
                kpj = 0
            ElseIf sText2 <> "" Then
                Dim iBalText As String = Trim(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm))
                If SK_ShowHeadQtrOutstandingsRow(sText2, stype) Then
                    ' Each shown row adds to both the group sums and the grand sums.
                    SK_AddHeadQtrOutstandingsBalance(iBalText, dsc, grandaTotal)

                    grandcTotal = Val(grandcTotal) + Val(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm + 1))
                    grandAsum = Val(grandAsum) + Val(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm + 2))

                    SK_AddHeadQtrOutstandingsBalance(iBalText, grandBtotal, grandBsum)

                    grandCsum = Val(grandCsum) + Val(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm + 1))
                    grandDsum = Val(grandDsum) + Val(myform.MSHFlexGrid1.get_TextMatrix(ci, cNm + 2))
                    kpj = kpj + 1
                    adnCol = adnCol + 1
                Else
                    myform.MSHFlexGrid1.set_RowHeight(ci, 0)
                End If
            End If
        Next ci
        ' The last group has no later header or TOTAL row to hide its header, so an empty last
        ' group is handled here.
        If Val(P_Rt1) = 2 And Val(jLstBRow2) > 0 And Val(kpj) = 0 Then myform.MSHFlexGrid1.set_RowHeight(jLstBRow2, 0)
        'remove hidden rows
        For ci = myform.MSHFlexGrid1.Rows - 1 To 1 Step -1
            ' Scanning backwards and moving each hidden row to the end before shrinking Rows
            ' leaves the lower rows, not yet visited, where they are.
            If Val(myform.MSHFlexGrid1.get_RowHeight(ci)) = 0 Then
                myform.MSHFlexGrid1.set_RowPosition(ci, myform.MSHFlexGrid1.Rows - 1)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows - 1
            End If
        Next ci
    End Sub

    ''' <summary>
    ''' With stype 1, text without "DR" is hidden. With stype 2, text without "CR" or with an amount
    ''' not above zero is hidden, so "0.00 CR" is hidden. Any other stype keeps every row.
    ''' </summary>
    Private Function SK_ShowHeadQtrOutstandingsRow(ByVal clText As String, ByVal stype As Integer) As Boolean
        Dim mval As String
        Dim dctv As Double
        Dim etv As Boolean
        mval = UCase(Trim(clText))
        dctv = Val(Replace(Replace(mval, "DR", ""), "CR", ""))
        etv = True
        If Val(stype) = 1 And InStr(mval, "DR") = 0 Then etv = False
        If Val(stype) = 2 And (InStr(mval, "CR") = 0 Or Val(dctv) <= 0) Then etv = False
        SK_ShowHeadQtrOutstandingsRow = etv
    End Function

    ''' <summary>
    ''' Strips DR and CR and parses the rest with Val. Text containing "CR" adds to crAmt, and
    ''' anything else, including untagged text, adds to drAmt.
    ''' </summary>
    Private Sub SK_AddHeadQtrOutstandingsBalance(ByVal balText As String, ByRef drAmt As Double, ByRef crAmt As Double)
        Dim mval As String
        Dim ftv As Double
        mval = UCase(Trim(balText))
        ftv = Val(Replace(Replace(mval, "DR", ""), "CR", ""))
        If InStr(mval, "CR") > 0 Then
            crAmt = Val(crAmt) + Val(ftv)
        Else
            drAmt = Val(drAmt) + Val(ftv)
        End If
    End Sub

End Class
