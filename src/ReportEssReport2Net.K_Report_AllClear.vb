' Builds a clear-date report into a form supplied by the caller. It chooses header queries over
' the money, voucher and journal tables from the report mode and the requested types, runs them
' for one party code and a date range, and writes one grid row for each entry. Each row is filled
' from the header record and from two follow-up queries on the matching detail table: one for the
' party's summed amount and one for the other party on the same entry. A party-name lookup then
' completes the row. OpenWithParameters runs the parameterised queries. All queries share the one
' connection opened at the start, which is closed when the report finishes or when the user
' cancels.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Globalization
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' myform is late-bound, so Label3, MSHFlexGrid1 and Text are resolved at run time and must
    ''' exist on whatever form is passed. K_RepNo selects the filter: 0 gives entries cleared in the
    ''' range, 1 gives entries dated in the range with no clear date, 2 gives entries whose clear
    ''' date is in the range, and 3 gives entries whose mopdate is in the range. k_sllist1 lists the
    ''' entry types to include: 1 money, 2 voucher, 3 journal.
    ''' </summary>
    Public Sub K_Report_AllClear(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal K_RepNo As Integer, ByVal K_reptitle As String, ByVal K_Party As Object, ByVal K_SlList As Object, ByVal k_sllist1 As Object, ByVal K_Pcode As Int64, ByVal LoginOperator As String)

        ' Any failing statement is skipped and the next one runs. A failed query, a missing field
        ' or a call on a Nothing recordset therefore does not stop the report, and the cell that
        ' statement would have written keeps its previous value.
        On Error Resume Next

        Dim ii, K_Type As Object

        Dim objErr As New clsPmsErrorLog

        Dim K_Conn As New ADODB.Connection

        ' This one connection serves every query in the method, including the per-row lookups.
        K_Conn.Open(constring)


        Dim dfrom, dto As Date

        Dim sl, sc_sql, ss_sql As String

        Dim i11, repcount, j11, sno As Integer

        Dim lval As Long

        Dim sqlm, sqlv, sqlj As String

        Dim m_mam, m_vam, m_jam As Boolean


        Dim hmm, left1, thismonth As String


        Dim rsm As New ADODB.Recordset

        Dim rsv As New ADODB.Recordset

        Dim rsj As New ADODB.Recordset

        Dim rsd As New ADODB.Recordset

        Dim rspc As New ADODB.Recordset

        Dim rsc As New ADODB.Recordset

        Dim rskh As New ADODB.Recordset


        ' Mode 0 shows the form, and every other mode hides it.
        If K_RepNo = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Text = "|| Clear Date Report Accounts Special ||"

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The caption uses cdt1 and cdt2, while the queries use pd1 and pd2, which are parsed from
        ' p_Dt1 and p_Dt2. The caller must pass the same range in both forms for the caption to
        ' match the rows.
        myform.Label3.Text = K_reptitle & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        dfrom = cdt1

        dto = cdt2

        ' The strings are parsed with the invariant culture, so they must be in a form that
        ' culture accepts, such as year-month-day. A day-first value with a day above 12 fails to
        ' parse, and because errors are resumed the variable then keeps its default date.
        Dim pd1 As Date = Date.Parse(p_Dt1, CultureInfo.InvariantCulture)
        Dim pd2 As Date = Date.Parse(p_Dt2, CultureInfo.InvariantCulture)

        If K_RepNo = 0 Then
            ' Each listed type fills only its own SQL variable. A repeated type rebuilds the same
            ' string, and values other than 1, 2 or 3 are ignored. Types that are not listed leave
            ' their variable unset, and the blocks below use that to skip the table.
            For ii = 0 To UBound(k_sllist1)
                K_Type = k_sllist1(ii)
                If K_Type = 1 Then
                    ' The two ? markers take pd1 and pd2 in that order. K_Pcode is concatenated
                    ' into the text, and as an Int64 it can only add digits and a sign. The
                    ' subquery keeps headers that have at least one detail line for that party,
                    ' and val(mno) orders numbers numerically within a date, so 9 sorts before 10.
                    sqlm = "select [money].* from [money] where mop in('H','D') and  [money].cleardate between ? And ? and cleardate is not null  and [money].mno in(select moneydetail.mno from moneydetail where moneydetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                ElseIf K_Type = 2 Then
                    sqlv = "select voucher.* from voucher where mop in('H','D') and  voucher.cleardate between ? And ? and cleardate is not null   and voucher.mno in(select voucherdetail.mno from voucherdetail where voucherdetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                ElseIf K_Type = 3 Then
                    sqlj = "select journal.* from journal where mop in('H','D') and  journal.cleardate between ? And ? and cleardate is not null   and journal.mno in(select journaldetail.mno from journaldetail where journaldetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                End If

            Next ii

        ElseIf K_RepNo = 1 Then
            For ii = 0 To UBound(k_sllist1)
                K_Type = k_sllist1(ii)
                If K_Type = 1 Then
                    ' Mode 1 filters on the entry date mdate instead and keeps only entries that
                    ' have no clear date yet.
                    sqlm = "select [money].* from [money] where mop in('H','D') and  [money].mdate between ? And ? and cleardate is null   and [money].mno in(select moneydetail.mno from moneydetail where moneydetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                ElseIf K_Type = 2 Then
                    sqlv = "select voucher.* from voucher where mop in('H','D') and  voucher.mdate between ? And ? and cleardate is null   and voucher.mno in(select voucherdetail.mno from voucherdetail where voucherdetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                ElseIf K_Type = 3 Then
                    sqlj = "select journal.* from journal where mop in('H','D') and  journal.mdate between ? And ? and cleardate is null  and journal.mno in(select journaldetail.mno from journaldetail where journaldetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                End If
            Next ii

        ElseIf K_RepNo = 2 Then
            For ii = 0 To UBound(k_sllist1)
                K_Type = k_sllist1(ii)
                If K_Type = 1 Then
                    ' Mode 2 filters on cleardate like mode 0 but without the explicit not-null
                    ' test; a between on cleardate already excludes null clear dates.
                    sqlm = "select [money].* from [money] where mop in('H','D') and  [money].cleardate between ? And ?  and [money].mno in(select moneydetail.mno from moneydetail where moneydetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                ElseIf K_Type = 2 Then
                    sqlv = "select voucher.* from voucher where mop in('H','D') and  voucher.cleardate between ? And ?  and voucher.mno in(select voucherdetail.mno from voucherdetail where voucherdetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                ElseIf K_Type = 3 Then
                    sqlj = "select journal.* from journal where mop in('H','D') and  journal.cleardate between ? And ?  and journal.mno in(select journaldetail.mno from journaldetail where journaldetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                End If
            Next ii

        ElseIf K_RepNo = 3 Then
            For ii = 0 To UBound(k_sllist1)
                K_Type = k_sllist1(ii)
                If K_Type = 1 Then
                    ' Mode 3 filters on mopdate, the value shown in the DD/CH DATE column, whether
                    ' or not the entry is cleared.
                    sqlm = "select [money].* from [money] where mop in('H','D') and  [money].mopdate between ? And ?   and [money].mno in(select moneydetail.mno from moneydetail where moneydetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                ElseIf K_Type = 2 Then
                    sqlv = "select voucher.* from voucher where mop in('H','D') and  voucher.mopdate between ? And ?  and voucher.mno in(select voucherdetail.mno from voucherdetail where voucherdetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                ElseIf K_Type = 3 Then
                    sqlj = "select journal.* from journal where mop in('H','D') and  journal.mopdate between ? And ?  and journal.mno in(select journaldetail.mno from journaldetail where journaldetail.pcode=" & K_Pcode & ")" & " order by mdate,val(mno)"
                End If
            Next ii
        End If

        With myform
            ' The ten columns follow the order of the headings set below. Column 6 (AMT) uses flex
            ' grid alignment 7, which is right-centre, while the other aligned columns use 1,
            ' which is left-centre.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(10)
            .MSHFlexGrid1.set_ColWidth(0, 1500)
            .MSHFlexGrid1.set_ColWidth(1, 1000)
            .MSHFlexGrid1.set_ColWidth(2, 1400)
            .MSHFlexGrid1.set_ColWidth(3, 1200)
            .MSHFlexGrid1.set_ColWidth(4, 1400)
            .MSHFlexGrid1.set_ColWidth(5, 1900)
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColWidth(7, 1900)
            .MSHFlexGrid1.set_ColWidth(8, 1400)
            .MSHFlexGrid1.set_ColWidth(9, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_ColAlignment(9, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "TYPE OF")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "NO")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 3, "DD/CH NO")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "CLEAR DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "PARTY NAME")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 7, "BANK NAME")
            .MSHFlexGrid1.set_TextMatrix(0, 8, "DD/CH DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 9, "NARRATION")
            .MSHFlexGrid1.set_TextMatrix(1, 0, "")
            .MSHFlexGrid1.set_TextMatrix(1, 1, "")
            .MSHFlexGrid1.set_TextMatrix(1, 2, "")
            .MSHFlexGrid1.set_TextMatrix(1, 3, "")
            .MSHFlexGrid1.set_TextMatrix(1, 4, "")
            .MSHFlexGrid1.set_TextMatrix(1, 5, "")
            .MSHFlexGrid1.set_TextMatrix(1, 6, "")
            .MSHFlexGrid1.set_TextMatrix(1, 7, "")
            .MSHFlexGrid1.set_TextMatrix(1, 8, "")
            .MSHFlexGrid1.set_TextMatrix(1, 9, "")
        End With

        With myform
            .MSHFlexGrid1.set_TextMatrix(1, 0, "")
            .MSHFlexGrid1.set_TextMatrix(1, 1, "")
            .MSHFlexGrid1.set_TextMatrix(1, 2, "")
            .MSHFlexGrid1.set_TextMatrix(1, 3, "")
            .MSHFlexGrid1.set_TextMatrix(1, 4, "")
            .MSHFlexGrid1.set_TextMatrix(1, 5, "")
            .MSHFlexGrid1.set_TextMatrix(1, 6, "")
            .MSHFlexGrid1.set_TextMatrix(1, 7, "")
            .MSHFlexGrid1.set_TextMatrix(1, 8, "")
            .MSHFlexGrid1.set_TextMatrix(1, 9, "")
        End With

        ' An unassigned String is Nothing, and VB's = treats Nothing as equal to "". A type absent
        ' from k_sllist1 therefore lands here, and its flag is set so the fill loop is skipped.
        If sqlm = "" Then
            rsm = Nothing
            m_mam = True

        Else
            rsm = Nothing
            ' Only this branch sets hmm, the caption written into column 0 of each money row. The
            ' voucher and journal branches do the same with thismonth and left1.
            rsm = OpenWithParameters(K_Conn, sqlm, pd1, pd2)
            m_mam = False

            hmm = "MONEY RECEIPT"
        End If

        If sqlv = "" Then
            rsv = Nothing
            m_vam = True
        Else
            rsv = Nothing
            rsv = OpenWithParameters(K_Conn, sqlv, pd1, pd2)
            m_vam = False

            thismonth = "VOUCHER"
        End If
        If sqlj = "" Then
            rsj = Nothing
            m_jam = True
        Else
            rsj = Nothing
            rsj = OpenWithParameters(K_Conn, sqlj, pd1, pd2)
            m_jam = False
            left1 = "JOURNAL"
        End If

        With myform
            ' Row 0 is the fixed heading row and i11 starts at 0, so the first entry goes into row
            ' 1. Each entry adds a row and then fills row i11, which leaves the grid two rows
            ' longer than the number of entries. With 4 entries, Rows ends at 7 and rows 5 and 6
            ' stay blank until the trim below.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.fixedRows = 1

            If m_mam = False Then

                If rsm.RecordCount > 0 Then
                    rsm.MoveFirst()
                    ' sno only records that some type produced rows, and it gates the trailing-row
                    ' trim.
                    sno = True

                    Do While Not rsm.EOF

                        .MSHFlexGrid1.Rows += 1
                        i11 += 1
                        .MSHFlexGrid1.set_TextMatrix(i11, 0, hmm)
                        .MSHFlexGrid1.set_TextMatrix(i11, 1, rsm.Fields("mno").Value)
                        .MSHFlexGrid1.set_TextMatrix(i11, 2, Format(rsm.Fields("mdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(i11, 3, rsm.Fields("mopno").Value)
                        If Not IsDBNull(rsm.Fields("cleardate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(i11, 4, Format(rsm.Fields("cleardate").Value, "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(i11, 4, "")
                        End If
                        ' Sums this entry's detail lines that belong to K_Pcode.
                        ' OpenWithParameters binds the mno value to the ? as text.
                        sc_sql = "select sum(cramount) as[crtot],sum(dramount) as[drtot] from moneydetail where mno=? and pcode=" & K_Pcode
                        rsc = Nothing
                        rsc = OpenWithParameters(K_Conn, sc_sql, rsm.Fields("mno").Value)

                        If rsc.RecordCount >= 0 Then
                            ' A positive credit total is shown, and otherwise the debit total. For
                            ' example, crtot 0 with drtot 1500 displays 1500.00. A value of 0.5
                            ' would display as 0.50, because the mask forces one integer digit and
                            ' two decimals.
                            If rsc.Fields("crtot").Value > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(i11, 6, Format(rsc.Fields("crtot").Value, "#######0.00"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(i11, 6, Format(rsc.Fields("drtot").Value, "#######0.00"))
                            End If

                        End If

                        ' Finds detail lines on the same entry for any party other than K_Pcode.
                        ' The first one found supplies the name shown in PARTY NAME.
                        sc_sql = "select pcode from moneydetail where mno=? and pcode <>" & K_Pcode

                        ' rsc is closed and released before it is reopened with the other-party
                        ' query.
                        If Not IsNothing(rsc) Then
                            If rsc.State = 1 Then
                                rsc.Close()
                            End If
                            rsc = Nothing
                        End If

                        rsc = Nothing
                        rsc = OpenWithParameters(K_Conn, sc_sql, rsm.Fields("mno").Value)
                        If rsc.RecordCount > 0 Then
                            rspc = Nothing
                            rspc = New Recordset
                            ' Cursor type 3 is a static cursor, which gives a usable RecordCount.
                            ' Only the first other-party row is looked up, so an entry with
                            ' several other parties shows just one of them. When no other party
                            ' exists, column 5 stays blank.
                            rspc.Open("select * from party where party.pcode=" & rsc.Fields("pcode").Value, K_Conn, 3, -1)
                            If rspc.RecordCount > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(i11, 5, rspc.Fields("pname").Value)
                            Else
                                .MSHFlexGrid1.set_TextMatrix(i11, 5, "")
                            End If

                        End If
                        ' Closing both recordsets here keeps at most one lookup recordset open per
                        ' row on the shared connection.
                        If rspc.State = ADODB.ObjectStateEnum.adStateOpen Then rspc.Close()
                        If rsc.State = ADODB.ObjectStateEnum.adStateOpen Then rsc.Close()

                        .MSHFlexGrid1.set_TextMatrix(i11, 7, rsm.Fields("mopbank").Value)

                        If Not IsDBNull(rsm.Fields("mopdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(i11, 8, Format(rsm.Fields("mopdate").Value, "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(i11, 8, "")
                        End If

                        .MSHFlexGrid1.set_TextMatrix(i11, 9, rsm.Fields("narration").Value)

                        rsm.MoveNext()
                    Loop

                End If
            End If


            If m_vam = False Then

                If rsv.RecordCount > 0 Then
                    rsv.MoveFirst()
                    sno = True
                    Do While Not rsv.EOF

                        ' Only the voucher loop drives the progress window. The first voucher row
                        ' (AbsolutePosition 1) opens it, and each later row polls it. Cancelling
                        ' closes the recordsets, the connection and the progress window and
                        ' leaves through Exit Sub, skipping the user log further down.
                        lval = rsv.AbsolutePosition

                        repcount = lval
                        sl = "Clear Date Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                        If Val(repcount) = 1 Then
                            ' j11 is the handle returned by pmsSetProcess. pmsProcessStatus and
                            ' pmsCloseProcess both take it.
                            j11 = pmsSetProcess("Please Wait !!! Preparing Report.....", sl)
                        Else
                            If pmsProcessStatus(j11, "") = True Then
                                ' rsm or rsj may be Nothing here when their type was not
                                ' requested. Errors are resumed, so a close that fails is skipped
                                ' and the cancel path still reaches Exit Sub.
                                rsm.Close()
                                rsv.Close()
                                rsj.Close()
                                K_Conn.Close()
                                Call pmsCloseProcess(j11)
                                Exit Sub
                            End If
                        End If

                        ss_sql = "Gathering Information....."

                        .MSHFlexGrid1.Rows += 1
                        i11 += 1
                        .MSHFlexGrid1.set_TextMatrix(i11, 0, thismonth)
                        .MSHFlexGrid1.set_TextMatrix(i11, 1, rsv.Fields("mno").Value)

                        If Not IsDBNull(rsv.Fields("mdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(i11, 2, Format(rsv.Fields("mdate").Value, "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(i11, 2, "")
                        End If

                        .MSHFlexGrid1.set_TextMatrix(i11, 3, rsv.Fields("mopno").Value)

                        If Not IsDBNull(rsv.Fields("cleardate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(i11, 4, Format(rsv.Fields("cleardate").Value, "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(i11, 4, "")
                        End If

                        ' Uses the same amount rule as the money rows, applied to voucherdetail.
                        sc_sql = "select sum(cramount) as[crtot],sum(dramount) as[drtot] from voucherdetail where mno=? and pcode=" & K_Pcode
                        rsc = Nothing
                        rsc = OpenWithParameters(K_Conn, sc_sql, rsv.Fields("mno").Value)
                        If rsc.RecordCount >= 0 Then
                            If rsc.Fields("crtot").Value > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(i11, 6, Format(rsc.Fields("crtot").Value, "#######0.00"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(i11, 6, Format(rsc.Fields("drtot").Value, "#######0.00"))
                            End If
                        End If

                        sc_sql = "select pcode from voucherdetail where mno=? and pcode <>" & K_Pcode
                        If Not IsNothing(rsc) Then
                            If rsc.State = 1 Then
                                rsc.Close()
                            End If
                            rsc = Nothing
                        End If

                        rsc = Nothing
                        rsc = OpenWithParameters(K_Conn, sc_sql, rsv.Fields("mno").Value)
                        If rsc.RecordCount >= 0 Then
                            rspc = Nothing
                            rspc = New Recordset
                            ' Looks up the name for the first other-party pcode, as for money
                            ' rows.
                            rspc.Open("Select * from party where party.pcode=" & rsc.Fields("pcode").Value, K_Conn, 3, -1)
                            If rspc.RecordCount > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(i11, 5, rspc.Fields("pname").Value)
                            Else
                                .MSHFlexGrid1.set_TextMatrix(i11, 5, "")
                            End If

                        End If
                        If rspc.State = ADODB.ObjectStateEnum.adStateOpen Then rspc.Close()
                        If rsc.State = ADODB.ObjectStateEnum.adStateOpen Then rsc.Close()

                        .MSHFlexGrid1.set_TextMatrix(i11, 7, rsv.Fields("mopbank").Value)

                        If Not IsDBNull(rsv.Fields("mopdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(i11, 8, Format(rsv.Fields("mopdate").Value, "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(i11, 8, "")
                        End If

                        .MSHFlexGrid1.set_TextMatrix(i11, 9, rsv.Fields("narration").Value)

                        rsv.MoveNext()
                    Loop
                End If

            End If

            If m_jam = False Then
                If rsj.RecordCount > 0 Then
                    rsj.MoveFirst()
                    sno = True
                    Do While Not rsj.EOF
                        .MSHFlexGrid1.Rows += 1

                        i11 += 1
                        .MSHFlexGrid1.set_TextMatrix(i11, 0, left1)
                        .MSHFlexGrid1.set_TextMatrix(i11, 1, rsj.Fields("mno").Value)
                        If Not IsDBNull(rsj.Fields("mdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(i11, 2, Format(rsj.Fields("mdate").Value, "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(i11, 2, "")
                        End If

                        .MSHFlexGrid1.set_TextMatrix(i11, 3, rsj.Fields("mopno").Value)

                        If Not IsDBNull(rsj.Fields("cleardate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(i11, 4, Format(rsj.Fields("cleardate").Value, "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(i11, 4, "")
                        End If
                        ' Journal rows repeat the money-row logic against journaldetail. Only the
                        ' caption in column 0 and the detail table differ.
                        sc_sql = "select sum(cramount) as[crtot],sum(dramount) as[drtot] from journaldetail where mno=? and pcode=" & K_Pcode
                        rsc = Nothing
                        rsc = OpenWithParameters(K_Conn, sc_sql, rsj.Fields("mno").Value)
                        If rsc.RecordCount >= 0 Then
                            If rsc.Fields("crtot").Value > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(i11, 6, Format(rsc.Fields("crtot").Value, "#######0.00"))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(i11, 6, Format(rsc.Fields("drtot").Value, "#######0.00"))
                            End If
                        End If

                        sc_sql = "select pcode from journaldetail where mno=? and pcode<>" & K_Pcode
                        If Not IsNothing(rsc) Then
                            If rsc.State = 1 Then
                                rsc.Close()
                            End If
                            rsc = Nothing
                        End If

                        rsc = Nothing
                        rsc = OpenWithParameters(K_Conn, sc_sql, rsj.Fields("mno").Value)
                        If rsc.RecordCount > 0 Then
                            rspc = Nothing
                            rspc = New Recordset
                            rspc.Open("Select * from party where party.pcode=" & rsc.Fields("pcode").Value, K_Conn, 3, -1)
                            If rspc.RecordCount > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(i11, 5, rspc.Fields("pname").Value)
                            Else
                                .MSHFlexGrid1.set_TextMatrix(i11, 5, "")
                            End If
                        End If
                        If rspc.State = ADODB.ObjectStateEnum.adStateOpen Then rspc.Close()
                        ' Unlike the other two loops, this one releases rsc as well as closing it,
                        ' so each journal row starts its lookups from Nothing.
                        If Not IsNothing(rsc) Then
                            If rsc.State = 1 Then
                                rsc.Close()
                            End If
                            rsc = Nothing
                        End If
                        .MSHFlexGrid1.set_TextMatrix(i11, 7, rsj.Fields("mopbank").Value)
                        If Not IsDBNull(rsj.Fields("mopdate").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(i11, 8, Format(rsj.Fields("mopdate").Value, "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(i11, 8, "")
                        End If
                        .MSHFlexGrid1.set_TextMatrix(i11, 9, rsj.Fields("narration").Value)
                        rsj.MoveNext()
                    Loop
                End If
            End If

            If sno = True Then
                ' Removes one blank trailing row, judged by column 0 of the last row. In the
                ' 4-entry example, Rows drops from 7 to 6, and one blank row remains below the
                ' data.
                If .MSHFlexGrid1.get_TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = "" Then
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 1
                End If
            End If

            ' Logs the form caption, and at most the first 200 characters of the report caption,
            ' against the operator.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' j11 is assigned only in the voucher loop. When no voucher rows were read, it still
            ' holds 0 when it is passed here.
            Call pmsCloseProcess(j11)
        End With
        ' State 1 is adStateOpen. Each header recordset is closed only if it is still open, and is
        ' then released.
        If Not IsNothing(rsj) Then
            If rsj.State = 1 Then
                rsj.Close()
            End If
            rsj = Nothing
        End If
        If Not IsNothing(rsv) Then
            If rsv.State = 1 Then
                rsv.Close()
            End If
            rsv = Nothing
        End If
        If Not IsNothing(rsm) Then
            If rsm.State = 1 Then
                rsm.Close()
            End If
            rsm = Nothing
        End If

        K_Conn.Close()
        rsj = Nothing
        rsv = Nothing
        rsm = Nothing
        rsc = Nothing
        ' Forces a garbage collection so the released ADO wrappers are collected now rather than
        ' at some later collection.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Runs sql with each ? bound by position, in the order of values. The header queries pass the
    ''' two dates, and the detail queries pass one entry number. The returned recordset is open, and
    ''' the caller must close it.
    ''' </summary>
    Private Function OpenWithParameters(ByVal conn As ADODB.Connection, ByVal sql As String, ByVal ParamArray values() As Object) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = conn
        cmd.CommandText = sql
        For Each v As Object In values
            ' Date values bind as adDate. Every other value, numbers included, is converted to
            ' text and bound as a Unicode string.
            If TypeOf v Is Date Then
                cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, v))
            Else
                ' Convert.ToString turns Nothing and DBNull into an empty string. Math.Max keeps
                ' the declared size at 1 or more, so an empty value still has a nonzero length.
                Dim s As String = Convert.ToString(v)
                cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, s.Length), s))
            End If
        Next
        Dim rs As New ADODB.Recordset
        ' Cursor type 3 (static) with lock type -1 (unspecified) gives a recordset on which
        ' RecordCount, MoveFirst and AbsolutePosition work, and the report's loops depend on all
        ' three.
        rs.Open(cmd, , 3, -1)
        Return rs
    End Function


End Class
