' Builds a bill-wise remarks report in the caller's form grid from one ADO query. Rows come back
' ordered by party, and each party gets a blank spacer row and a yellow name row, then one row per
' invoice showing number, date, gross and remarks. A party with more than one invoice also gets a
' subtotal row, and a grand total follows when there is more than one invoice overall. Finally the
' label and caption are set and the form is shown.
Imports ADODB

Partial Public Class ReportEssReport2Net
    Public Sub Sk_RemarksReport_160510_g170318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Sql As Object, ByVal P_TParty As Object, ByVal P_Sl As Object, ByVal LoginOperator As String)
        ' Any failing statement is skipped and the next one runs, so a bad query or connection
        ' leaves the grid with only its headers.
        On Error Resume Next

        Dim Rc As Object
        Dim i As Object
        Dim j As Object
        Dim cnt_party As Object
        Dim Lastparty As Object, L_Gross As Object, G_Gross As Object, G_CntTot As Object

        Dim cn As New ADODB.Connection
        Dim rsD1 As New ADODB.Recordset
        cn.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        With myform
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.FixedRows = 1

            ' j has not been assigned yet, so it converts to 0 and the headers land in the fixed
            ' row 0.
            .MSHFlexGrid1.set_TextMatrix(j, 0, "PARTY NAME/INV NO") : .MSHFlexGrid1.set_ColWidth(0, 3500) : .MSHFlexGrid1.set_ColAlignment(0, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(j, 1, "INV DATE") : .MSHFlexGrid1.set_ColWidth(1, 1200) : .MSHFlexGrid1.set_ColAlignment(1, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(j, 2, "GROSS") : .MSHFlexGrid1.set_ColWidth(2, 1500) : .MSHFlexGrid1.set_ColAlignment(2, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(j, 3, "REMARKS") : .MSHFlexGrid1.set_ColWidth(3, 6000) : .MSHFlexGrid1.set_ColAlignment(3, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)


            ' The ORDER BY is appended here, so P_Sql must have no ORDER BY of its own and must
            ' return the columns Party, Invno, Invdate, Gross and Remarks. The party grouping
            ' below depends on rows arriving sorted by Party.
            rsD1.Open("" & P_Sql & " Order By Party,Invdate,Invno", cn, CursorTypeEnum.adOpenStatic)

            Rc = rsD1.RecordCount
            If Rc > 0 Then
                Do While rsD1.EOF = False
                    i = rsD1.Fields("Party").Value
                    If i <> Lastparty Then
                        ' Subtotals are written only for parties with two or more invoices.
                        If cnt_party > 1 Then
                            j = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = j + 1
                            .MSHFlexGrid1.set_TextMatrix(j, 0, "TOTAL : " & Val(cnt_party))
                            .MSHFlexGrid1.set_TextMatrix(j, 2, Format(Val(L_Gross), "########0.00"))
                        End If
                        If cnt_party > 0 Then j = .MSHFlexGrid1.Rows
                        ' For the first party, j is still unset, so Rows becomes 1 and the party
                        ' name goes in row 1, with no spacer. Later parties get a blank row first.
                        ' For example, if party A has invoices in rows 2-3 and its total in row 4,
                        ' row 5 stays blank and party B's name goes in row 6.
                        .MSHFlexGrid1.Rows = j + 1 : j = .MSHFlexGrid1.Rows : .MSHFlexGrid1.Rows = j + 1
                        .MSHFlexGrid1.set_TextMatrix(j, 0, rsD1.Fields("Party").Value)
                        .MSHFlexGrid1.Row = j : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellBackColor = Color.Yellow
                        cnt_party = 0 : L_Gross = 0
                    End If

                    Lastparty = rsD1.Fields("Party").Value
                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1
                    .MSHFlexGrid1.set_TextMatrix(j, 0, rsD1.Fields("Invno").Value)
                    .MSHFlexGrid1.set_TextMatrix(j, 1, Format(rsD1.Fields("Invdate").Value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(j, 2, Format(rsD1.Fields("Gross").Value, "########0.00"))
                    ' Totals are summed from the cell text after formatting, so each gross value
                    ' is rounded to two decimals before it is added.
                    L_Gross = Val(L_Gross) + Val(.MSHFlexGrid1.get_TextMatrix(j, 2))
                    G_Gross = Val(G_Gross) + Val(.MSHFlexGrid1.get_TextMatrix(j, 2))
                    ' A null Remarks field shows as an empty cell.
                    .MSHFlexGrid1.set_TextMatrix(j, 3, IIf(IsDBNull(rsD1.Fields("Remarks").Value) = False, rsD1.Fields("Remarks").Value, ""))

                    cnt_party = cnt_party + 1
                    G_CntTot = G_CntTot + 1
                    rsD1.MoveNext()
                Loop
                If cnt_party > 1 Then
                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1

                    .MSHFlexGrid1.set_TextMatrix(j, 0, "TOTAL : " & Val(cnt_party))
                    .MSHFlexGrid1.set_TextMatrix(j, 2, Format(Val(L_Gross), "########0.00"))
                End If


                ' One blank row is added before the grand-total row.
                If G_CntTot > 1 Then
                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1
                    j = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = j + 1
                    .MSHFlexGrid1.set_TextMatrix(j, 0, "GRAND TOTAL : " & Val(G_CntTot))
                    .MSHFlexGrid1.set_TextMatrix(j, 2, Format(Val(G_Gross), "########0.00"))
                End If
            End If

            rsD1.Close()
            cn.Close()

            ' Adds a trailing empty row after all data.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            .Label3.Text = "Bill Wise Remarks Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "Bill Wise Remarks Report"
            .Show()
            ' State 1 means the connection is open. It was already closed above, so this only
            ' matters if that earlier Close failed.
            If cn.State = 1 Then cn.Close()
        End With
        Exit Sub

    End Sub
End Class
