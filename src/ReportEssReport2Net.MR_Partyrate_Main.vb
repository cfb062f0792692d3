' Walks the user through a party-wise product rate report in three picks, then runs it through
' MR_Partyrate. The first picker dialog offers parties and product groups. A second offers only
' the products that match those choices. Each pick shows the shared SK_FrmCusparty form through
' Sk_LoadCusparty and reads the ticked grid rows into a comma list. If nothing is ticked, every
' listed row counts as chosen. After the report runs, its arguments are pushed onto DispRecord at
' a new DispStack index, and both are returned through retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Imports PMSTEMP_Ralleria

Partial Public Class ReportEssReport2Net

    Public Function MR_Partyrate_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal p_Dt1 As Date, ByVal p_Dt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With this in force, a statement that fails, such as a bad query or a missing control, is
        ' skipped and the next line runs.
        On Error Resume Next

        Dim pSrno As Object
        Dim obj As New clsPmsErrorLog
        Dim dbTemp As New ADODB.Connection
        dbTemp.Open(constring)
        Dim M_str As String
        Dim P_str As String
        Dim GrFlag As Integer
        Dim Product As String
        ' Empties the caller's grid, label and caption before any picking starts.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        ' Lists only parties of account type 1 that have rows in partydetailrate.
        Dim strquery As String = "select distinct party.pname,party.pcode from partydetailrate LEFT JOIN party on partydetailrate.pcode=party.pcode where accounttype=1  order by party.pname"
        Dim strtitle As String
        Dim strInvcol As String = "PARTY,CODE"
        Dim strinvsize As String = "2500,800"
        Dim strinvpos As String = "1,1"
        Dim strgroupquery As String = "Select distinct [group].groupname,[group].groupno from (partydetailrate left join product on partydetailrate.product=product.pno1)left join [group] on product.groupname=[group].groupname order by [group].groupname"
        Dim strgroupcol As String = "GROUP,GNO"
        Dim strgroupsize As String = "2500,800"
        Dim strgrouppos As String = "1,1"
        strtitle = "Select Party Group Wise Report "

        ' Fills the party grid (MSHFlexGrid1) and the group grid (MSHFlexGrid2) of one dialog.
        ' SK_FrmCusparty's controls are read straight after this returns, so the user's choices
        ' must be in place by then.
        Sk_LoadCusparty(strquery, False, strInvcol, strinvsize, strinvpos, 1, dbTemp, 0, "", "", strgroupquery, False, strgroupcol, strgroupsize, strgrouppos, 1, dbTemp, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strtitle, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            dbTemp.Close()
        Else
            ' A Row of -1 means the grid has no current row, so there is nothing to pick from.
            If SK_FrmCusparty.MSHFlexGrid1.Row = -1 Then
                SK_FrmCusparty.Close()
                dbTemp.Close()
                Exit Function
            End If
            GrFlag = 0
            ' Column 1 holds the tick flag and column 3 the value placed unquoted into the later
            ' pcode IN list. For example, ticks on two rows with codes 10 and 25 give M_str =
            ' "10,25".
            For pSrno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 1) = 1 Then
                    If M_str = "" Then
                        M_str = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 3)
                    Else
                        M_str = M_str & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 3)
                    End If
                    GrFlag = 1
                End If
            Next
            ' When no row was ticked, all listed parties are taken.
            If GrFlag = 0 Then
                For pSrno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If M_str = "" Then
                        M_str = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 3)
                    Else
                        M_str = M_str & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 3)
                    End If
                Next
            End If


            GrFlag = 0

            ' Group names come from column 2 and are quoted, with any apostrophe doubled, so Tom's
            ' becomes 'Tom''s' inside the SQL IN list.
            For pSrno = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(pSrno, 1) = 1 Then
                    If P_str = "" Then
                        P_str = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(pSrno, 2), "'", "''") & "'"
                    Else
                        P_str = P_str & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(pSrno, 2), "'", "''") & "'"
                    End If
                    GrFlag = 1
                End If
            Next

            ' Same fallback: no tick means every group.
            If GrFlag = 0 Then
                For pSrno = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If P_str = "" Then
                        P_str = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(pSrno, 2), "'", "''") & "'"
                    Else
                        P_str = P_str & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(pSrno, 2), "'", "''") & "'"
                    End If
                Next
            End If
            SK_FrmCusparty.Close()

            ' Either list can still be empty here only if its grid had no data rows.
            If M_str = "" Then
                MsgBox("No Record Found...!!!", MsgBoxStyle.Information, "Listing Party Wise Product Rate")
                dbTemp.Close()
                Exit Function
            End If
            If P_str = "" Then
                MsgBox("No Record Found...!!!", MsgBoxStyle.Information, "Listing Party Wise Product Rate")
                dbTemp.Close()
                Exit Function
            End If

            ' Narrows the product choice to products linked in partydetailrate to the chosen
            ' parties and lying in the chosen groups.
            strquery = "Select distinct product.pname as product,product.pno1 from partydetailrate left join product on partydetailrate.product=product.pno1 where partydetailrate.pcode in(" & M_str & ") and product.groupname in(" & P_str & ")   order by product.pname"
            strInvcol = "PRODUCT,PNO"
            strinvsize = "2500,800"
            strinvpos = "1,1"
            strtitle = "Select Product Wise Report"
            Sk_LoadCusparty(strquery, False, strInvcol, strinvsize, strinvpos, 1, dbTemp, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strtitle, "", "", False)

            ' Cancelling the product pick ends the method with nothing returned.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_FrmCusparty.Close()
                dbTemp.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Row = -1 Then
                SK_FrmCusparty.Close()
                dbTemp.Close()
                Exit Function
            End If
            GrFlag = 0
            ' Same tick-or-all rule, with column 3 taken as the product number list.
            For pSrno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 1) = 1 Then
                    If Product = "" Then
                        Product = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 3)
                    Else
                        Product = Product & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 3)
                    End If
                    GrFlag = 1
                End If
            Next
            If GrFlag = 0 Then
                For pSrno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If Product = "" Then
                        Product = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 3)
                    Else
                        Product = Product & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pSrno, 3)
                    End If
                Next
            End If
            SK_FrmCusparty.Close()
            If Product = "" Then
                MsgBox("No Record Found...!!!", MsgBoxStyle.Information, "Listing Party Wise Product Rate")
                dbTemp.Close()
                Exit Function
            End If

            ' DispStack is passed ByVal, so the new index reaches the caller only through
            ' retval11. DispRecord must already have room for this row and columns 0 to 8. As an
            ' array, its element writes land in the caller's array.
            DispStack = DispStack + 1

            ' Header of the stacked entry: the title, "PMS" and 5, joined by "|".
            DispRecord(DispStack, 0) = "Party Wise Product Rate" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(p_Dt1)
            DispRecord(DispStack, 4) = CStr(p_Dt2)
            ' These two dates come from class-level ReportFromDate and EndDate, not from the p_Dt
            ' parameters.
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = M_str
            DispRecord(DispStack, 8) = Product


            ' Only party codes and product numbers are passed. The group list served only to
            ' narrow the product choice.
            Call MR_Partyrate(myform, constring, p_Dt1, p_Dt2, ReportFromDate, EndDate, M_str, Product, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' retval11 is shared class state, so it is cleared first. Key "1" carries the new
            ' stack index and key "2" the record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            dbTemp.Close()
            Return retval11

        End If

    End Function
End Class
