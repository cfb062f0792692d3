Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with cheque and payment-mode entries from the Money, Voucher,
    ''' Journal and MJournal tables whose Mop is not 'C'. Rows are grouped under one yellow heading
    ''' per source table, with a total per group and a grand total. qtype picks the filter: 3 keeps
    ''' entries without a clear date and 2 keeps those with one, both bounded by Mopdate, while 1
    ''' ignores the clear date and filters on the column named by DTYPE. p_Dt1 and p_Dt2 go into the
    ''' SQL between # marks; cdt1 and cdt2 only feed the captions.
    ''' </summary>
    Public Sub SK_VoucherReportCheque(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal DTYPE As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' i tracks the grid row being written, r holds the handle returned by pmsSetProcess, and
        ' mvt counts how many source sections received a heading.
        Dim i, r, mvt As Integer
        Dim Sql, sql1, sql2, sql30 As String
        Dim cno As Double
        Dim Str1 As String
        ' tramt and tvamt are the debit and credit totals of the current section and are reset at
        ' each heading. tOBamt and vamt keep running across all sections for the grand total.
        Dim tOBamt, tramt, vamt, tvamt As Double

        ' From here on a failing statement does not reach the caller; it is skipped and the next
        ' statement runs.
        On Error Resume Next

        Dim pmsbj As New clsPmsErrorLog

        Dim Sql4 As String
        Dim con1 As New ADODB.Connection
        con1.Open(constring)

        Dim j2 As Integer
        Dim j, J1 As Long
        Dim tamt As Double
        Dim prgcnt As Integer
        Dim Sql5, b1, str, typ1, typ2, typ, Sql6, Str2 As String
        Dim RsVoucher As New Recordset
        Dim RsMaster As New Recordset

        ' typ1 drops entries whose Mop is 'C' from every query below. typ is an already quoted
        ' list that is pasted into the In clauses for Journal and MJournal parties.
        typ1 = "C"
        typ = "'1','2'"

        ' DTYPE is concatenated as a column name, so with qtype 1 it must name a date column that
        ' exists in all four header tables. Every other qtype counts by Mopdate.
        If qtype = 1 Then
            Sql5 = "Select Count(*) As Cnt From [Money] Where [Money].Mop <> '" & typ1 & "' And [Money]." & DTYPE & " Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sql5 = Sql5 & " UNION ALL Select Count(*) As Cnt From Voucher Where Voucher.Mop <> '" & typ1 & "' And Voucher." & DTYPE & " Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sql5 = Sql5 & " UNION ALL Select Count(*) As Cnt From Journal Where Journal.Mop <> '" & typ1 & "' And Journal." & DTYPE & " Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sql5 = Sql5 & " UNION ALL Select Count(*) As Cnt From MJournal Where MJournal.Mop <> '" & typ1 & "' And MJournal." & DTYPE & " Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        Else
            ' This count ignores the clear date. For qtype 2 or 3 it can therefore be nonzero
            ' while the detail query later returns no rows, and the grid then keeps only its
            ' header area.
            Sql5 = "Select Count(*) As Cnt From [Money] Where [Money].Mop <> '" & typ1 & "' And [Money].Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sql5 = Sql5 & " UNION ALL Select Count(*) As Cnt From Voucher Where Voucher.Mop <> '" & typ1 & "' And Voucher.Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sql5 = Sql5 & " UNION ALL Select Count(*) As Cnt From Journal Where Journal.Mop <> '" & typ1 & "' And Journal.Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            Sql5 = Sql5 & " UNION ALL Select Count(*) As Cnt From MJournal Where MJournal.Mop <> '" & typ1 & "' And MJournal.Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        End If

        RsMaster = New ADODB.Recordset

        RsMaster.Open(Sql5, con1, ADODB.CursorTypeEnum.adOpenStatic)
        ' Each of the four UNION ALL rows holds one table's count, and they are added into cno,
        ' skipping nulls. UNION ALL matters here because plain UNION would merge two tables that
        ' happen to have equal counts into one row.
        While RsMaster.EOF = False
            If IsDBNull(RsMaster.Fields("Cnt").Value) = False Then
                cno = cno + Val(RsMaster.Fields("Cnt").Value)
            End If
            RsMaster.MoveNext()
        End While
        If (RsMaster.State = ADODB.ObjectStateEnum.adStateOpen) Then
            RsMaster.Close()
        End If
        RsMaster = Nothing
        ' With nothing in range, the grid gets only a header row and three empty rows, and the
        ' captions and log entry are written. The routine then returns before the show or hide
        ' step and before any progress window opens.
        If (cno = 0) Then
            myform.MSHFlexGrid1.Rows = 4
            myform.MSHFlexGrid1.set_Cols(11)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "VOUCHER NO")
            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "MDATE")
            myform.MSHFlexGrid1.set_TextMatrix(0, 2, "CHQ NO")
            myform.MSHFlexGrid1.set_TextMatrix(0, 3, "CHQ DATE")
            myform.MSHFlexGrid1.set_TextMatrix(0, 4, "DR AMT")
            myform.MSHFlexGrid1.set_TextMatrix(0, 5, "CR AMT")
            myform.MSHFlexGrid1.set_TextMatrix(0, 6, "PARTY")
            myform.MSHFlexGrid1.set_TextMatrix(0, 7, "C DATE")
            myform.MSHFlexGrid1.set_TextMatrix(0, 8, "ISSUED BANK")
            myform.MSHFlexGrid1.set_TextMatrix(0, 9, "DEPOSITED BANK")
            myform.MSHFlexGrid1.set_TextMatrix(0, 10, "MOP DATE")
            myform.MSHFlexGrid1.FixedRows = 1
            myform.MSHFlexGrid1.Row = 1
            myform.MSHFlexGrid1.Col = 1
            myform.Label3.Text = "Cheque Issue / Receipt Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            myform.Text = "|| Cheque Issue / Receipt Detail (Accounts Special) ||"
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            con1.Close()
            Exit Sub
        End If
        ' A LetterFormat of 0 shows the form; any other value keeps it hidden while the grid is
        ' filled.
        If LetterFormat = 0 Then myform.Show() Else myform.Hide()
        ' The label font is rebuilt as a bold copy with the same name and size. The empty-range
        ' path above leaves the font unchanged.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Cheque Issue / Receipt Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Cheque Issue / Receipt Detail (Accounts Special) ||"
        With myform
            ' Alignment 1 is left-center and 7 is right-center, so only the two amount columns are
            ' right aligned. Widths are in twips.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(11)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "VOUCHER NO")
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "MDATE")
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "CHQ NO")
            .MSHFlexGrid1.set_ColWidth(2, 2000)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "CHQ DATE")
            .MSHFlexGrid1.set_ColWidth(3, 1100)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "DR AMT")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "CR AMT")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "PARTY")
            .MSHFlexGrid1.set_ColWidth(6, 2500)

            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "C DATE")
            .MSHFlexGrid1.set_ColWidth(7, 1100)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
            .MSHFlexGrid1.set_ColAlignment(7, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "ISSUED BANK")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            .MSHFlexGrid1.set_ColAlignment(8, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "DEPOSITED BANK")
            .MSHFlexGrid1.set_ColWidth(9, 1800)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
            .MSHFlexGrid1.set_ColAlignment(9, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 10, "MOP DATE")
            .MSHFlexGrid1.set_ColWidth(10, 1100)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
            .MSHFlexGrid1.set_ColAlignment(10, 1)
            ' The cursor row moves below the header. The rows written later are addressed by index
            ' through TextMatrix, not through this cursor.
            .MSHFlexGrid1.row = .MSHFlexGrid1.row + 1
        End With
        ' i starts at 0 and becomes 1 here. The first section heading below relies on this value,
        ' because prgcnt is still 0 at that point and i is not read from Rows.
        i = i + 1
        tamt = 0
        prgcnt = 0
        typ1 = "C"
        typ2 = 0
        typ = "'1','2'"
        ' Each query sums detail amounts per voucher, party and acctype, so one voucher can
        ' produce several rows. qtype 3 keeps only headers whose cleardate is Null, qtype 2 only
        ' those where it is set, and qtype 1 does not test it at all.
        If qtype = 3 Then
            Sql = "Select 'A' As Type2,'MONEY RECEIPT' As Type1,"
            ' Vchno joins Type, a hyphen and Mno; for example, Type X with Mno 15 gives X-15. The
            ' bank lookup further down rebuilds the same expression to find this voucher again.
            Sql = Sql & "[Money].Type + '-' + [Money].Mno As Vchno , [Money].Mdate As Vchdate,"
            Sql = Sql & "[Money].Mopno As Chqno , [Money].Mopdate As Chqdate ,Party.Pname As Party,"
            Sql = Sql & "Moneydetail.acctype As Acctype, Sum(Moneydetail.Dramount) As Dramount,"
            Sql = Sql & "Sum(Moneydetail.Cramount) As Cramount,[money].cleardate as cleardate,mopbank"
            Sql = Sql & " From [Money] INNER JOIN (Moneydetail INNER JOIN Party On Moneydetail."
            Sql = Sql & "Pcode = Party.Pcode) On Moneydetail.Mno = [Money].Mno Where [Money].Mop <> '" & typ1 & "'"
            ' Money rows are limited to parties whose accounttype reads as 1, Voucher rows to 2,
            ' and Journal and MJournal rows to either, through Val on the stored value.
            Sql = Sql & " And Val(party.accounttype) = '1' And [Money].Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And [Money].cleardate is Null"
            Sql = Sql & " Group By [Money].Type,[Money].Mno,[Money].Mdate,[Money].Mopno,[Money].Mopdate,Party.Pname,Moneydetail.acctype,[money].cleardate,mopbank"
            sql1 = "Select 'B' As Type2,'VOUCHER' As Type1, Voucher.Type + '-' + Voucher.Mno As Vchno , Voucher.Mdate As Vchdate,"
            sql1 = sql1 & "Voucher.Mopno As Chqno , Voucher.Mopdate As Chqdate ,Party.Pname As Party,"
            sql1 = sql1 & "Voucherdetail.acctype As Acctype, Sum(Voucherdetail.Dramount) As Dramount,"
            sql1 = sql1 & "Sum(Voucherdetail.Cramount) As Cramount,voucher.cleardate as cleardate,mopbank From Voucher"
            sql1 = sql1 & " INNER JOIN (Voucherdetail INNER JOIN Party On Voucherdetail."
            sql1 = sql1 & "Pcode = Party.Pcode) On Voucherdetail.Mno = Voucher.Mno Where Voucher.Mop <> '" & typ1 & "'"
            sql1 = sql1 & " And Val(party.accounttype) = '2' And Voucher.Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Voucher.cleardate is Null"
            sql1 = sql1 & " Group By Voucher.Type,Voucher.Mno,Voucher.Mdate,Voucher.Mopno,Voucher.Mopdate,Party.Pname,Voucherdetail.acctype,voucher.cleardate,mopbank"
            sql2 = "Select 'C' As Type2,'JOURNAL' As Type1,Journal.Type + '-' + Journal.Mno As Vchno , Journal.Mdate As Vchdate,"
            sql2 = sql2 & "Journal.Mopno As Chqno , Journal.Mopdate As Chqdate ,Party.Pname As Party,"
            sql2 = sql2 & "Journaldetail.acctype As Acctype, Sum(Journaldetail.Dramount) As Dramount,"
            sql2 = sql2 & "Sum(Journaldetail.Cramount) As Cramount,journal.cleardate as cleardate,mopbank From Journal"
            sql2 = sql2 & " INNER JOIN (Journaldetail INNER JOIN Party On Journaldetail."
            sql2 = sql2 & "Pcode = Party.Pcode) On Journaldetail.Mno = Journal.Mno Where Journal.Mop <> '" & typ1 & "'"
            sql2 = sql2 & " And Val(party.accounttype) in (" & typ & ") And Journal.Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Journal.cleardate is Null"
            sql2 = sql2 & " Group By Journal.Type,Journal.Mno,Journal.Mdate,Journal.Mopno,Journal.Mopdate,Party.Pname,Journaldetail.acctype,journal.cleardate,mopbank"
            ' Multi voucher rows use Mno alone as Vchno, with no Type prefix, so their bank lookup
            ' below must match on MJOURNAL.Mno directly.
            sql30 = "Select 'D' As Type2,'MULTI VOUCHER' As Type1,MJournal.Mno As Vchno , MJournal.Mdate As Vchdate,"
            sql30 = sql30 & "MJournal.Mopno As Chqno , MJournal.Mopdate As Chqdate ,Party.Pname As Party,"
            sql30 = sql30 & "MJournaldetail.acctype As Acctype, Sum(MJournaldetail.Dramount) As Dramount,"
            sql30 = sql30 & "Sum(MJournaldetail.Cramount) As Cramount,mjournal.cleardate as cleardate,mopbank From MJournal"
            sql30 = sql30 & " INNER JOIN (MJournaldetail INNER JOIN Party On MJournaldetail."
            sql30 = sql30 & "Pcode = Party.Pcode) On MJournaldetail.Mno = MJournal.Mno Where MJournal.Mop <> '" & typ1 & "'"
            sql30 = sql30 & " And Val(party.accounttype) in (" & typ & ") And MJournal.Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And MJournal.cleardate is Null"
            sql30 = sql30 & " Group By MJournal.Mno,MJournal.Mdate,MJournal.Mopno,MJournal.Mopdate,Party.Pname,MJournaldetail.acctype,mjournal.cleardate,mopbank"

        ElseIf qtype = 2 Then
            Sql = "Select 'A' As Type2,'MONEY RECEIPT' As Type1,"
            Sql = Sql & "[Money].Type + '-' + [Money].Mno As Vchno , [Money].Mdate As Vchdate,"
            Sql = Sql & "[Money].Mopno As Chqno , [Money].Mopdate As Chqdate ,Party.Pname As Party,"
            Sql = Sql & "Moneydetail.acctype As Acctype, Sum(Moneydetail.Dramount) As Dramount,"
            Sql = Sql & "Sum(Moneydetail.Cramount) As Cramount,[money].cleardate as cleardate,mopbank"
            Sql = Sql & " From [Money] INNER JOIN (Moneydetail INNER JOIN Party On Moneydetail."
            Sql = Sql & "Pcode = Party.Pcode) On Moneydetail.Mno = [Money].Mno Where [Money].Mop <> '" & typ1 & "'"
            Sql = Sql & " And Val(party.accounttype) = '1' And [Money].Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And [Money].cleardate is not Null"
            Sql = Sql & " Group By [Money].Type,[Money].Mno,[Money].Mdate,[Money].Mopno,[Money].Mopdate,Party.Pname,Moneydetail.acctype,[money].cleardate,mopbank"
            sql1 = "Select 'B' As Type2,'VOUCHER' As Type1, Voucher.Type + '-' + Voucher.Mno As Vchno , Voucher.Mdate As Vchdate,"
            sql1 = sql1 & "Voucher.Mopno As Chqno , Voucher.Mopdate As Chqdate ,Party.Pname As Party,"
            sql1 = sql1 & "Voucherdetail.acctype As Acctype, Sum(Voucherdetail.Dramount) As Dramount,"
            ' This select leaves voucher.cleardate without an alias. A UNION takes its column
            ' names from the first select, so the column is still read as cleardate in the loop.
            sql1 = sql1 & "Sum(Voucherdetail.Cramount) As Cramount,voucher.cleardate,mopbank From Voucher"
            sql1 = sql1 & " INNER JOIN (Voucherdetail INNER JOIN Party On Voucherdetail."
            sql1 = sql1 & "Pcode = Party.Pcode) On Voucherdetail.Mno = Voucher.Mno Where Voucher.Mop <> '" & typ1 & "'"
            sql1 = sql1 & " And Val(party.accounttype) = '2' And Voucher.Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Voucher.cleardate is not Null"
            sql1 = sql1 & " Group By Voucher.Type,Voucher.Mno,Voucher.Mdate,Voucher.Mopno,Voucher.Mopdate,Party.Pname,Voucherdetail.acctype,voucher.cleardate,mopbank"
            sql2 = "Select 'C' As Type2,'JOURNAL' As Type1,Journal.Type + '-' + Journal.Mno As Vchno , Journal.Mdate As Vchdate,"
            sql2 = sql2 & "Journal.Mopno As Chqno , Journal.Mopdate As Chqdate ,Party.Pname As Party,"
            sql2 = sql2 & "Journaldetail.acctype As Acctype, Sum(Journaldetail.Dramount) As Dramount,"
            sql2 = sql2 & "Sum(Journaldetail.Cramount) As Cramount,journal.cleardate as cleardate,mopbank From Journal"
            sql2 = sql2 & " INNER JOIN (Journaldetail INNER JOIN Party On Journaldetail."
            sql2 = sql2 & "Pcode = Party.Pcode) On Journaldetail.Mno = Journal.Mno Where Journal.Mop <> '" & typ1 & "'"
            sql2 = sql2 & " And Val(party.accounttype) in (" & typ & ") And Journal.Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Journal.cleardate is not  Null"
            sql2 = sql2 & " Group By Journal.Type,Journal.Mno,Journal.Mdate,Journal.Mopno,Journal.Mopdate,Party.Pname,Journaldetail.acctype,journal.cleardate,mopbank"
            sql30 = "Select 'D' As Type2,'MULTI VOUCHER' As Type1,MJournal.Mno As Vchno , MJournal.Mdate As Vchdate,"
            sql30 = sql30 & "MJournal.Mopno As Chqno , MJournal.Mopdate As Chqdate ,Party.Pname As Party,"
            sql30 = sql30 & "MJournaldetail.acctype As Acctype, Sum(MJournaldetail.Dramount) As Dramount,"
            sql30 = sql30 & "Sum(MJournaldetail.Cramount) As Cramount,mjournal.cleardate as cleardate,mopbank From MJournal"
            sql30 = sql30 & " INNER JOIN (MJournaldetail INNER JOIN Party On MJournaldetail."
            sql30 = sql30 & "Pcode = Party.Pcode) On MJournaldetail.Mno = MJournal.Mno Where MJournal.Mop <> '" & typ1 & "'"
            sql30 = sql30 & " And Val(party.accounttype) in (" & typ & ") And MJournal.Mopdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And MJournal.cleardate is not  Null"
            sql30 = sql30 & " Group By MJournal.Mno,MJournal.Mdate,MJournal.Mopno,MJournal.Mopdate,Party.Pname,MJournaldetail.acctype,mjournal.cleardate,mopbank"
        ElseIf qtype = 1 Then
            Sql = "Select 'A' As Type2,'MONEY RECEIPT' As Type1,"
            Sql = Sql & "[Money].Type + '-' + [Money].Mno As Vchno , [Money].Mdate As Vchdate,"
            Sql = Sql & "[Money].Mopno As Chqno , [Money].Mopdate As Chqdate ,Party.Pname As Party,"
            Sql = Sql & "Moneydetail.acctype As Acctype, Sum(Moneydetail.Dramount) As Dramount,"
            Sql = Sql & "Sum(Moneydetail.Cramount) As Cramount,[money].cleardate as cleardate,mopbank"
            Sql = Sql & " From [Money] INNER JOIN (Moneydetail INNER JOIN Party On Moneydetail."
            Sql = Sql & "Pcode = Party.Pcode) On Moneydetail.Mno = [Money].Mno Where [Money].Mop <> '" & typ1 & "'"
            ' No clear-date condition appears in this branch, so entries both with and without a
            ' clear date are listed, bounded by the DTYPE column instead of Mopdate.
            Sql = Sql & " And Val(party.accounttype) = '1' And [Money]." & DTYPE & " Between #" & p_Dt1 & "# And #" & p_Dt2 & "#  Group By [Money].Type,[Money].Mno,[Money].Mdate,[Money].Mopno,[Money].Mopdate,Party.Pname,Moneydetail.acctype,[money].cleardate,mopbank"
            sql1 = "Select 'B' As Type2,'VOUCHER' As Type1, Voucher.Type + '-' + Voucher.Mno As Vchno , Voucher.Mdate As Vchdate,"
            sql1 = sql1 & "Voucher.Mopno As Chqno , Voucher.Mopdate As Chqdate ,Party.Pname As Party,"
            sql1 = sql1 & "Voucherdetail.acctype As Acctype, Sum(Voucherdetail.Dramount) As Dramount,"
            sql1 = sql1 & "Sum(Voucherdetail.Cramount) As Cramount,voucher.cleardate,mopbank From Voucher"
            sql1 = sql1 & " INNER JOIN (Voucherdetail INNER JOIN Party On Voucherdetail."
            sql1 = sql1 & "Pcode = Party.Pcode) On Voucherdetail.Mno = Voucher.Mno Where Voucher.Mop <> '" & typ1 & "'"
            sql1 = sql1 & " And Val(party.accounttype) = '2' And Voucher." & DTYPE & " Between #" & p_Dt1 & "# And #" & p_Dt2 & "#  Group By Voucher.Type,Voucher.Mno,Voucher.Mdate,Voucher.Mopno,Voucher.Mopdate,Party.Pname,Voucherdetail.acctype,voucher.cleardate,mopbank"
            sql2 = "Select 'C' As Type2,'JOURNAL' As Type1,Journal.Type + '-' + Journal.Mno As Vchno , Journal.Mdate As Vchdate,"
            sql2 = sql2 & "Journal.Mopno As Chqno , Journal.Mopdate As Chqdate ,Party.Pname As Party,"
            sql2 = sql2 & "Journaldetail.acctype As Acctype, Sum(Journaldetail.Dramount) As Dramount,"
            sql2 = sql2 & "Sum(Journaldetail.Cramount) As Cramount,journal.cleardate as cleardate,mopbank From Journal"
            sql2 = sql2 & " INNER JOIN (Journaldetail INNER JOIN Party On Journaldetail."
            sql2 = sql2 & "Pcode = Party.Pcode) On Journaldetail.Mno = Journal.Mno Where Journal.Mop <> '" & typ1 & "'"
            sql2 = sql2 & " And Val(party.accounttype) in (" & typ & ") And Journal." & DTYPE & " Between #" & p_Dt1 & "# And #" & p_Dt2 & "#  Group By Journal.Type,Journal.Mno,Journal.Mdate,Journal.Mopno,Journal.Mopdate,Party.Pname,Journaldetail.acctype,journal.cleardate,mopbank"
            sql30 = "Select 'D' As Type2,'MULTI VOUCHER' As Type1,MJournal.Mno As Vchno , MJournal.Mdate As Vchdate,"
            sql30 = sql30 & "MJournal.Mopno As Chqno , MJournal.Mopdate As Chqdate ,Party.Pname As Party,"
            sql30 = sql30 & "MJournaldetail.acctype As Acctype, Sum(MJournaldetail.Dramount) As Dramount,"
            sql30 = sql30 & "Sum(MJournaldetail.Cramount) As Cramount,mjournal.cleardate as cleardate,mopbank From MJournal"
            sql30 = sql30 & " INNER JOIN (MJournaldetail INNER JOIN Party On MJournaldetail."
            sql30 = sql30 & "Pcode = Party.Pcode) On MJournaldetail.Mno = MJournal.Mno Where MJournal.Mop <> '" & typ1 & "'"
            sql30 = sql30 & " And Val(party.accounttype) in (" & typ & ") And MJournal." & DTYPE & " Between #" & p_Dt1 & "# And #" & p_Dt2 & "#  Group By MJournal.Mno,MJournal.Mdate,MJournal.Mopno,MJournal.Mopdate,Party.Pname,MJournaldetail.acctype,mjournal.cleardate,mopbank"
        End If
        ' UNION removes rows that are identical in every column, so two detail groups with the
        ' same voucher, party, acctype and amounts show once. The Type2 letters A to D fix the
        ' section order: Money, Voucher, Journal, then Multi voucher. Within a section, rows
        ' follow voucher date and number.
        Sql6 = Sql & " UNION " & sql1 & " UNION " & sql2 & " UNION " & sql30 & "  Order By Type2,Vchdate,Vchno,Chqdate,Chqno,acctype"
        RsVoucher = Nothing
        RsVoucher = New ADODB.Recordset
        RsVoucher.Open(Sql6, con1, ADODB.CursorTypeEnum.adOpenStatic)
        ' Sql4 holds the row count as text here and is compared with 0 below. It is then reused to
        ' hold each bank lookup query.
        Sql4 = RsVoucher.RecordCount
        ' AbsolutePosition is 1 only when the recordset has rows. Otherwise r stays 0, and the
        ' routine leaves early only if pmsProcessStatus returns True for it.
        j2 = RsVoucher.AbsolutePosition
        J1 = j2
        b1 = "Cheque Issue Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        If Val(J1) = 1 Then
            ' b1 is shown only by the progress window; the form caption keeps the text set above.
            r = pmsSetProcess("Please Wait !!! Preparing Report.....", b1)
        ElseIf pmsProcessStatus(r, "") Then
            Exit Sub
        End If
        str = "Gathering Information....."
        ' With no rows the loop is skipped, and after the trailing row added below the grid ends
        ' with four rows and no data.
        If Sql4 > 0 Then
            j = RsVoucher.RecordCount
            ' Rows arrive sorted by Type2, so all rows of one source are contiguous and a change
            ' in Type1 marks a new section.
            Do While RsVoucher.EOF = False
                Str2 = RsVoucher.Fields("Type1").Value
                ' Str1 starts empty, so the first row always opens a section. Before a new
                ' heading, the previous section gets a TOTAL row only when it had at least two
                ' rows, since a single row already shows its own amounts.
                If Str2 <> Str1 Then
                    If Val(prgcnt) > 1 Then
                        With myform
                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                            .MSHFlexGrid1.row = i
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
                            .MSHFlexGrid1.row = i
                            .MSHFlexGrid1.col = 4
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(tramt), "########0.00"))
                            .MSHFlexGrid1.row = i
                            .MSHFlexGrid1.col = 5
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(tvamt), "########0.00"))

                        End With
                    End If
                    ' For the first section prgcnt is 0, so i keeps 1: Rows drops from 3 to 2, i
                    ' becomes 2, Rows becomes 3, and the heading lands in row 2 with row 1 left
                    ' empty. For a later section, i takes the current row count R, row R stays
                    ' blank as a spacer, and the heading goes into row R+1.
                    If Val(prgcnt) > 0 Then
                        i = myform.MSHFlexGrid1.Rows
                    End If
                    With myform
                        .MSHFlexGrid1.Rows = i + 1
                        i = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = i + 1
                        ' The heading row carries the section name from Type1 in column 0,
                        ' highlighted yellow, and its other cells stay empty.
                        .MSHFlexGrid1.set_TextMatrix(i, 0, RsVoucher.Fields("Type1").Value)
                        .MSHFlexGrid1.Row = i
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        prgcnt = 0
                        ' mvt counts sections, and the section totals restart at zero under each
                        ' heading, while the grand totals carry on.
                        mvt = mvt + 1
                        tvamt = 0
                        tramt = 0
                    End With

                End If
                ' Str1 is updated on every row, not only at a heading, so the next row's Type1 is
                ' always compared with the one just written.
                Str1 = RsVoucher.Fields("Type1").Value
                With myform
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.set_TextMatrix(i, 0, RsVoucher.Fields("Vchno").Value)
                    .MSHFlexGrid1.set_TextMatrix(i, 1, Format(RsVoucher.Fields("Vchdate").Value, "dd/MM/yy"))
                    If RsVoucher.Fields("Chqno").Value <> "" Then
                        .MSHFlexGrid1.set_TextMatrix(i, 2, RsVoucher.Fields("Chqno").Value)
                    End If
                    If IsDBNull((RsVoucher.Fields("Chqdate").Value)) = False Then
                        .MSHFlexGrid1.set_TextMatrix(i, 3, Format(RsVoucher.Fields("Chqdate").Value, "dd/MM/yy"))
                    End If
                    ' Each amount is formatted to two decimals and read back from the cell before
                    ' it is added, so the totals add the shown values. For example, 1234.567 shows
                    ' as 1234.57 and adds 1234.57. The format has no thousands separator, so Val
                    ' can read the text back whole.
                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(RsVoucher.Fields("Dramount").Value, "########0.00"))
                    tramt = Val(tramt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 4))

                    tOBamt = Val(tOBamt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 4))

                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(RsVoucher.Fields("Cramount").Value, "########0.00"))
                    tvamt = Val(tvamt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 5))

                    vamt = Val(vamt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 5))

                    .MSHFlexGrid1.set_TextMatrix(i, 6, RsVoucher.Fields("Party").Value)
                    ' Column 7 shows the clear date. For qtype 3 it always stays blank, because
                    ' that query keeps only rows whose cleardate is Null.
                    If IsDBNull((RsVoucher.Fields("cleardate").Value)) = False Then
                        .MSHFlexGrid1.set_TextMatrix(i, 7, Format(RsVoucher.Fields("cleardate").Value, "dd/MM/yy"))
                    End If

                    If IsDBNull((RsVoucher.Fields("MOPBANK").Value)) = False Then
                        .MSHFlexGrid1.set_TextMatrix(i, 8, RsVoucher.Fields("MOPBANK").Value)
                    End If
                    ' The DEPOSITED BANK column comes from a second query per row: a party with
                    ' accounttype 17 among the detail lines of the same voucher, matched on the
                    ' same Vchno expression the main query built. Single quotes in the number are
                    ' doubled so the text stays one SQL literal.
                    If RsVoucher.Fields("TYPE2").Value = "A" Then
                        Sql4 = "SELECT party.pname, party.pcode FROM (party INNER JOIN moneydetail ON party.pcode = moneydetail.pcode)INNER JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO WHERE party.accounttype=17 and [Money].Type + '-' + [Money].Mno='" & Replace(RsVoucher.Fields("VCHNO").Value & "", "'", "''") & "'"
                    ElseIf RsVoucher.Fields("TYPE2").Value = "B" Then
                        Sql4 = "SELECT party.pname, party.pcode FROM (party INNER JOIN VOUCHERdetail ON party.pcode = VOUCHERdetail.pcode)INNER JOIN VOUCHER ON VOUCHER.MNO=voucherDETAIL.MNO WHERE party.accounttype=17 and VOUCHER.Type + '-' + VOUCHER.Mno='" & Replace(RsVoucher.Fields("VCHNO").Value & "", "'", "''") & "'"
                    ElseIf RsVoucher.Fields("TYPE2").Value = "C" Then
                        Sql4 = "SELECT party.pname, party.pcode FROM (party INNER JOIN JOURNALdetail ON party.pcode = JOURNALdetail.pcode)INNER JOIN JOURNAL ON JOURNAL.MNO=journalDETAIL.MNO WHERE party.accounttype=17 and JOURNAL.Type + '-' + JOURNAL.Mno='" & Replace(RsVoucher.Fields("VCHNO").Value & "", "'", "''") & "'"
                    ElseIf RsVoucher.Fields("TYPE2").Value = "D" Then
                        ' MJournal vouchers are matched on Mno alone, mirroring the Vchno built
                        ' for section D.
                        Sql4 = "SELECT party.pname, party.pcode FROM (party INNER JOIN MJOURNALdetail ON party.pcode = MJOURNALdetail.pcode)INNER JOIN MJOURNAL ON MJOURNAL.MNO=mjournalDETAIL.MNO WHERE party.accounttype=17 and MJOURNAL.Mno='" & Replace(RsVoucher.Fields("VCHNO").Value & "", "'", "''") & "'"
                    End If
                    RsMaster = Nothing
                    RsMaster = New ADODB.Recordset
                    RsMaster.Open(Sql4, con1, ADODB.CursorTypeEnum.adOpenStatic)
                    ' With no matching party the column stays blank; with several, the first row
                    ' returned is shown.
                    If RsMaster.RecordCount > 0 Then
                        RsMaster.MoveFirst()
                        .MSHFlexGrid1.set_TextMatrix(i, 9, RsMaster.Fields("Pname").Value)
                    End If
                    If Not IsNothing(RsMaster) Then
                        If (RsMaster.State = ADODB.ObjectStateEnum.adStateOpen) Then
                            RsMaster.Close()
                        End If
                        RsMaster = Nothing
                    End If
                    ' MOP DATE repeats the Mopdate value that is already shown as CHQ DATE in
                    ' column 3.
                    If IsDBNull((RsVoucher.Fields("Chqdate").Value)) = False Then
                        .MSHFlexGrid1.set_TextMatrix(i, 10, Format(RsVoucher.Fields("Chqdate").Value, "dd/MM/yy"))
                    End If
                End With

                prgcnt = prgcnt + 1
                RsVoucher.MoveNext()
            Loop

            ' After the loop, the last section still needs its TOTAL row, under the same
            ' at-least-two-rows rule as inside the loop.
            If Val(prgcnt) > 1 Then
                With myform
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0

                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
                    .MSHFlexGrid1.row = i
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(tramt), "########0.00"))
                    .MSHFlexGrid1.row = i
                    .MSHFlexGrid1.col = 5
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(tvamt), "########0.00"))
                End With
            End If
            ' The grand total appears only when more than one section was written. It is a blank
            ' row followed by a row with yellow cells in columns 0, 4 and 5, using tOBamt and
            ' vamt, which are never reset between sections. For example, sections with debits of
            ' 100.00 and 50.00 give a grand debit of 150.00.
            If Val(mvt) > 1 Then
                With myform
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(i, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.row = i
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(i, 4, Format(Val(tOBamt), "########0.00"))
                    .MSHFlexGrid1.row = i
                    .MSHFlexGrid1.col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Val(vamt), "########0.00"))
                End With

            End If
        End If
        ' The main recordset is closed whether or not it returned rows.
        If (Not (RsVoucher Is Nothing)) Then
            If (RsVoucher.State = ADODB.ObjectStateEnum.adStateOpen) Then
                RsVoucher.Close()
            End If
            RsVoucher = Nothing
        End If
        ' A trailing empty row follows the data, the header stays as the single fixed row, and the
        ' cell cursor is placed at row 1, column 1.
        With myform
            i = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = i + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1
        End With
        ' Both the empty-range path and this path log the caption and at most 200 characters of
        ' the label under LoginOperator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)


        ' r is still 0 here when the recordset was empty and no progress window was opened.
        Call pmsCloseProcess(r)
        con1.Close()
        RsMaster = Nothing
        RsVoucher = Nothing
        ' The connection is closed and the recordset references are dropped before a full garbage
        ' collection is requested.
        System.GC.Collect()

    End Sub

End Class
