Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports ADODB

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Builds a party-wise due-date interest report in the form's 11-column grid for the chosen
    ''' parties and date range. One query unions sales and/or transfer-out invoices (picked by
    ''' qtype), opening balances that have a due date, and, when sw_jrl is 1, debit journal entries,
    ''' all ordered by party name, invoice date and number. For each row of a party with a positive
    ''' interest rate, it writes the invoice line, subtracts credits adjusted before the due date,
    ''' and calls RG_ShowPaymentinterest. That call returns a "::"-separated paid, balance and
    ''' interest triple, which feeds the party and grand totals. A party header is inserted when the
    ''' party name changes, and yellow total rows are inserted as each party closes and at the end;
    ''' the run is then logged.
    ''' </summary>
    Sub RG_PartyPaymentDetail_Interest(ByVal myform As System.Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal P_TPROD1 As Object, ByVal INTEREST_TYPE As Integer, ByVal sw_jrl As Integer, ByVal LoginOperator As String)
        ' Because of this, a failing query or cell write leaves that cell or total blank and the
        ' loop carries on with the next statement.
        On Error Resume Next
        Dim OBJ As Object
        Dim rs_Ledger As New ADODB.Recordset
        Dim ErrLog As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        Dim TOTALROW As Integer
        Dim PARTYNO As Integer
        Dim no As Integer
        Dim ROW As Integer
        Dim AMT1 As Double
        Dim ps As Integer
        Dim MsgString As String
        Dim pgstr As String
        Dim PrName As String
        Dim ps_counter As Integer
        Dim P_Interesttype As String
        Dim nno As Long
        Dim Sql As String
        Dim sql1 As String
        Dim sql2 As String
        Dim OLDPARTY As String
        Dim TGRS As Double
        Dim TPAID As Double
        Dim TBAL As Double
        Dim TINTTOTAL As Double
        Dim sw_tpaid As Double
        Dim sw_tgrs As Double
        Dim sw_tbal As Double
        Dim sw_tinttotal As Double
        ' Receives the parts of the string returned by RG_ShowPaymentinterest: index 0 is paid, 1
        ' is balance and 2 is interest.
        Dim Arr(10) As Object
        Dim INTA As Double
        Dim a_q As Integer
        Dim opd_DueDate As String
        Dim rs_due As New ADODB.Recordset
        Dim Invtype As String


        If OBJ = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| OutStanding Interest Calculation (Accounts Special) ||"
        myform.Label3.Text = "Party Wise Due Date Interest Amount Detail From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        ' Row 0 is the fixed header and row 1 stays blank, so the first data row is row 2 (ROW is
        ' set to 2 below).
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(11)
        myform.MSHFlexGrid1.fixedRows = 1
        no = 0
        TOTALROW = 0
        a_q = 0
        ' Headers are laid out left to right with no as the running column index. Alignment 1 is
        ' left-centre for text columns and 7 is right-centre for amount columns.
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "INV NO")
        myform.MSHFlexGrid1.set_ColWidth(no, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(no, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 1)
        no = no + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "INV DATE")
        myform.MSHFlexGrid1.set_ColWidth(no, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(no, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 1)
        no = no + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "DUE DATE / PARTY")
        myform.MSHFlexGrid1.set_ColWidth(no, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(no, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 1)
        no = no + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(no, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(no, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 7)
        no = no + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "PAID")
        myform.MSHFlexGrid1.set_ColWidth(no, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(no, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 7)
        no = no + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "BALANCE")
        myform.MSHFlexGrid1.set_ColWidth(no, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(no, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 7)
        no = no + 1
        ' This routine itself writes only columns 0 to 5, plus column 10 in the total rows.
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "NO")
        myform.MSHFlexGrid1.set_ColWidth(no, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(no, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 1)
        no = no + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "DATE")
        myform.MSHFlexGrid1.set_ColWidth(no, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(no, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 1)
        no = no + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "DUE DAYS")
        myform.MSHFlexGrid1.set_ColWidth(no, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(no, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 7)
        no = no + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "INST RATE")
        myform.MSHFlexGrid1.set_ColWidth(no, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(no, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 7)
        no = no + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, no, "INST AMT")
        myform.MSHFlexGrid1.set_ColWidth(no, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(no, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(no, 7)
        no = no + 1
        ' ROW is the grid row being written next and is kept one step ahead of the data. no is
        ' reset but is not used again.
        ROW = 2
        no = 0
        'select party for distribution
        sql1 = "SELECT  'JRL-'+journaldetail.mno as INVNO, journaldetail.mdate AS INVDATE,'' AS  DUEDATE,journaldetail.dramount AS GROSS, journaldetail.paid, party.pname, party.address1, party.city, party.interestrate AS INTRATE FROM journaldetail INNER JOIN party ON journaldetail.pcode = party.pcode Where party.pcode IN (" & P_TPROD1 & ") AND journaldetail.mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and acctype='Dr'"

        ' Journal rows get the prefix JRL- and opening balances get O-DIST-, and the loop branches
        ' on these prefixes. P_TPROD1 is pasted into IN(...), so it must already be a
        ' comma-separated list of party codes. Opening balances are not limited to the date range;
        ' only a positive debit and a due date are required.
        sql2 = "SELECT 'O-DIST-'+Openingbalance.[no1] AS Invno,openingbalance.date AS INVDATE,openingbalance.duedate AS DUEDATE,openingbalance.dramount AS GROSS,openingbalance.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (openingbalance LEFT JOIN party ON party.pcode=openingbalance.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ") and Openingbalance.dramount>0 and openingbalance.duedate<>null "

        ' qtype 1 selects sales, 2 selects transfer-outs and 3 selects both through UNION ALL.
        ' Each is filtered on due date within P_Dt1..P_Dt2 and excludes invoicetype 1. The dates
        ' sit between # marks as Jet date literals, so they must be in a form Jet reads.
        If qtype = 1 Then
            sql = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ") AND SALE.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and sale.invoicetype<>1  "
        ElseIf qtype = 2 Then
            sql = "SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and transferout.invoicetype<>1 "
        ElseIf qtype = 3 Then
            sql = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ") AND SALE.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and sale.invoicetype<>1   "
            sql = sql & " UNION ALL SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFEROUT.DUEDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# and transferout.invoicetype<>1 "
        End If

        ' ORDER BY applies to the whole union. Sorting by PNAME first is what lets the loop find
        ' party boundaries by comparing each name with the previous one.
        If sw_jrl = 1 Then
            sql = sql & " Union all " & sql2 & " Union all " & sql1 & " ORDER BY PNAME,invdate,invno"
        Else
            sql = sql & " Union all " & sql2 & " ORDER BY PNAME,invdate,invno"
        End If
        rs_Ledger = Nothing
        rs_Ledger = New ADODB.Recordset
        ' A static cursor keeps AbsolutePosition valid, so the first record reports position 1.
        rs_Ledger.Open(sql, Cn, ADODB.CursorTypeEnum.adOpenStatic)
        PARTYNO = 0
        While rs_Ledger.EOF = False
            ' The first record opens the progress window. On later records, a True from
            ' pmsProcessStatus closes the window, recordset and connection and leaves without
            ' totals or a user log.
            ps_counter = rs_Ledger.AbsolutePosition
            nno = ps_counter
            MsgString = "Outstanding Interest Calculation From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            If Val(nno) = 1 Then
                ps = pmsSetProcess("Please Wait !!! Preparing Report.....", MsgString)
            ElseIf pmsProcessStatus(ps, "") Then
                pmsCloseProcess(ps)
                rs_Ledger.Close()
                Cn.Close()
                Exit Sub
            End If
            pgstr = "Gathering Information....."
            PrName = rs_Ledger.Fields("PNAME").Value
            ' The name comparison ignores case. A party whose rate is null or zero gets no header
            ' and, further down, no lines either.
            If UCase(PrName) <> UCase(OLDPARTY) Then
                If IIf(IsDBNull(rs_Ledger.Fields("intrate").Value), 0, rs_Ledger.Fields("intrate").Value) > 0 Then
                    ' A subtotal is written only when the previous party had two or more lines; a
                    ' one-invoice party gets none. The two added rows leave one blank row before
                    ' the next header.
                    If PARTYNO > 1 Then
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.Row = ROW
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(ROW, 2, "PARTY TOTAL : " & PARTYNO)
                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.Row = ROW
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(ROW, 3, VB.Format(TGRS, "#########0.00"))
                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.Row = ROW
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(ROW, 4, VB.Format(TPAID, "#########0.00"))
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.Row = ROW
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(ROW, 5, VB.Format(TBAL, "#########0.00"))
                        myform.MSHFlexGrid1.Col = 10
                        myform.MSHFlexGrid1.Row = ROW
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(ROW, 10, VB.Format(TINTTOTAL, "#########0.00"))
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2 : ROW = ROW + 2
                    End If

                    ' The header spans three rows: the name in bold on yellow, the address in
                    ' bold, then the city. The running party totals are reset after it.
                    myform.MSHFlexGrid1.Row = ROW
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(ROW, 2, rs_Ledger.Fields("PNAME").Value)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : ROW = ROW + 1
                    myform.MSHFlexGrid1.Row = ROW
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(ROW, 2, rs_Ledger.Fields("ADDRESS1").Value)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : ROW = ROW + 1
                    myform.MSHFlexGrid1.set_TextMatrix(ROW, 2, rs_Ledger.Fields("CITY").Value)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : ROW = ROW + 1
                    TGRS = 0
                    TPAID = 0
                    TBAL = 0
                    TINTTOTAL = 0
                    PARTYNO = 0
                End If
            End If
            ' OLDPARTY is updated for every record, including skipped ones, so header detection
            ' follows the recordset order.
            OLDPARTY = rs_Ledger.Fields("PNAME").Value
            INTA = 0
            ' The rate is read on every row. Rows with a null or non-positive rate write nothing
            ' but still move to the next record.
            INTA = IIf(Not IsDBNull(rs_Ledger.Fields("intrate").Value), rs_Ledger.Fields("intrate").Value, 0)
            If INTA > 0 Then
                PARTYNO = PARTYNO + 1
                ' a_q counts every printed line for the grand total, while PARTYNO counts lines
                ' within the current party.
                a_q = a_q + 1
                myform.MSHFlexGrid1.set_TextMatrix(ROW, 0, rs_Ledger.Fields("INVNO").Value)
                myform.MSHFlexGrid1.set_TextMatrix(ROW, 1, VB.Format(CDate(rs_Ledger.Fields("INVDATE").Value), "dd/MM/yy"))
                ' The due-date cell stays empty when the value is null; journal rows carry an
                ' empty due date.
                If Not IsDBNull(rs_Ledger.Fields("DUEDATE").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(ROW, 2, VB.Format(CDate(rs_Ledger.Fields("DUEDATE").Value), "dd/MM/yy"))
                End If
                myform.MSHFlexGrid1.set_TextMatrix(ROW, 3, VB.Format(rs_Ledger.Fields("GROSS").Value, "##########0.00"))
                AMT1 = 0
                Dim OPD_FDT As String
                Dim OPD_FDT1 As String
                Dim opd_transf As Double
                opd_transf = 0
                OPD_FDT = ""
                OPD_FDT1 = ""
                ' The window runs from the report start up to the day before the due date. For a
                ' due date on the 10th, only credits dated through the 9th count as paid before
                ' due.
                OPD_FDT1 = VB.Format(cdt1, "MM\/dd\/yy")
                OPD_FDT = VB.Format((CDate(rs_Ledger.Fields("DUEDATE").Value).AddDays(-1)), "MM\/dd\/yyyy")
                If Not IsDBNull(OPD_FDT) Then
                    If OPD_FDT <> "" Then
                        ' Sums the credit money receipts of adjust type 15 that settle this
                        ' invoice number inside the window. Apostrophes in the invoice number are
                        ' doubled to keep the literal intact.
                        opd_DueDate = "SELECT sum(amount) as amt FROM adjustvalue inner join moneydetail on adjustvalue.fromno=moneydetail.mno WHERE ucase(totype) in ('Distribution','transferout') and tono ='" & Replace(rs_Ledger.Fields("INVNO").Value & "", "'", "''") & "' and adjustvalue.type=15 and moneydetail.acctype='Cr' and mdate between #" & OPD_FDT1 & "# and  #" & OPD_FDT & "#"
                        rs_due = Nothing
                        rs_due = New ADODB.Recordset
                        rs_due.Open(opd_DueDate, Cn, ADODB.CursorTypeEnum.adOpenStatic)
                        ' State 1 means the recordset opened. A null sum, which happens when no
                        ' rows match, leaves opd_transf at 0.
                        If rs_due.State = 1 Then
                            If rs_due.RecordCount > 0 Then
                                If Not IsDBNull(rs_due.Fields("amt").Value) Then
                                    opd_transf = rs_due.Fields("amt").Value

                                End If


                            End If
                            rs_due.Close()
                        End If
                    End If
                End If
                ' With an earlier payment, an extra "Paid Before Due Amt" row shows it and the
                ' reduced balance, and interest is worked on that reduced amount. Example: gross
                ' 10000 with 4000 paid before due gives AMT1 = 6000.
                If opd_transf > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(ROW, 5, VB.Format(rs_Ledger.Fields("GROSS").Value, "##########0.00"))
                    myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                    ROW = ROW + 1
                    myform.MSHFlexGrid1.set_TextMatrix(ROW, 2, "Paid Before Due Amt")
                    myform.MSHFlexGrid1.set_TextMatrix(ROW, 4, VB.Format(opd_transf, "##########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(ROW, 5, VB.Format(rs_Ledger.Fields("GROSS").Value - opd_transf, "##########0.00"))
                    AMT1 = rs_Ledger.Fields("GROSS").Value - opd_transf
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(ROW, 5, VB.Format(rs_Ledger.Fields("GROSS").Value, "##########0.00"))
                    AMT1 = rs_Ledger.Fields("GROSS").Value
                End If

                ' The prefix is stripped before the call: Mid from position 5 removes "JRL-" and
                ' from position 8 removes "O-DIST-". Journal rows pass the invoice date and code
                ' 20. Opening balances, sales and transfers pass the due date and code 15.
                If Left(rs_Ledger.Fields("INVNO").Value, 4) = "JRL-" Then
                    Invtype = ""
                    Invtype = LTrim(RTrim(Mid(rs_Ledger.Fields("INVNO").Value, 5)))
                    P_Interesttype = RG_ShowPaymentinterest(myform, Invtype, cdt2, rs_Ledger.Fields("INVDATE").Value, AMT1, INTA, INTEREST_TYPE, constring, 20, opd_transf)
                ElseIf Left(rs_Ledger.Fields("INVNO").Value, 7) = "O-DIST-" Then
                    Invtype = ""
                    Invtype = LTrim(RTrim(Mid(rs_Ledger.Fields("INVNO").Value, 8)))
                    P_Interesttype = RG_ShowPaymentinterest(myform, Invtype, cdt2, rs_Ledger.Fields("DUEDATE").Value, AMT1, INTA, INTEREST_TYPE, constring, 15, opd_transf)
                Else
                    P_Interesttype = RG_ShowPaymentinterest(myform, rs_Ledger.Fields("INVNO").Value, cdt2, rs_Ledger.Fields("DUEDATE").Value, AMT1, INTA, INTEREST_TYPE, constring, 15, opd_transf)
                End If
                ' A result with fewer than three parts, or non-numeric parts, adds 0 through Val.
                ' Gross totals use the full recordset gross, not AMT1.
                Arr = Split(P_Interesttype, "::")
                TGRS = TGRS + rs_Ledger.Fields("GROSS").Value
                sw_tgrs = sw_tgrs + rs_Ledger.Fields("GROSS").Value
                TPAID = TPAID + Val(Arr(0))
                sw_tpaid = sw_tpaid + Val(Arr(0))
                TBAL = TBAL + Val(Arr(1))
                sw_tbal = sw_tbal + Val(Arr(1))
                TINTTOTAL = TINTTOTAL + Val(Arr(2))
                sw_tinttotal = sw_tinttotal + Val(Arr(2))
                ' ROW is taken from the grid's current row count instead of being incremented, so
                ' the next line goes after every row that now exists.
                TOTALROW = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = TOTALROW + 1
                ROW = TOTALROW
            End If
            rs_Ledger.MoveNext()
        End While
        ' The last party never meets a name change inside the loop, so its subtotal is written
        ' here, again only when it has more than one line.
        If PARTYNO > 1 Then
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = ROW
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(ROW, 2, "PARTY TOTAL : " & PARTYNO)
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.Row = ROW
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(ROW, 3, VB.Format(TGRS, "#########0.00"))
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.Row = ROW
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(ROW, 4, VB.Format(TPAID, "#########0.00"))
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.Row = ROW
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(ROW, 5, VB.Format(TBAL, "#########0.00"))
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.Row = ROW
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(ROW, 10, VB.Format(TINTTOTAL, "#########0.00"))
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : ROW = ROW + 1
        End If

        ' One blank row separates the grand total, which shows the count of all printed lines and
        ' the report-wide sums.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : ROW = ROW + 1
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = ROW
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(ROW, 2, "GRAND TOTAL : " & a_q)
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.Row = ROW
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(ROW, 3, VB.Format(sw_tgrs, "#########0.00"))
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Row = ROW
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(ROW, 4, VB.Format(sw_tpaid, "#########0.00"))
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.Row = ROW
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(ROW, 5, VB.Format(sw_tbal, "#########0.00"))
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.Row = ROW
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(ROW, 10, VB.Format(sw_tinttotal, "#########0.00"))
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : ROW = ROW + 1
        ' Only the first 200 characters of the heading label are logged with the form title.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(ps)
        rs_Ledger.Close()
        ' The connection is closed only if it is still open (state 1).
        If Cn.State = 1 Then Cn.Close()
    End Sub
End Class
