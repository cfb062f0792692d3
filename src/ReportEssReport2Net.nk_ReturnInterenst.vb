' Computes the interest on an invoice's principal from its due date to a cut-off date, and returns
' the total and the interest as one "total::interest" string. It reads the payouts recorded
' against the invoice and builds a union query that dates each one from a money, journal or credit
' row on or after the due date. It then walks those dated repayments in order, accruing simple
' interest for each period and reducing the principal. With no payouts, it applies simple or
' annually compounded interest over the whole span.
Imports ADODB

Partial Public Class ReportEssReport2Net

#Region "Function"


    '------------------------------------------------
    Public Function nk_ReturnInterenst(ByVal invno As String, ByVal cdt2 As Date, ByVal duedate As Date, ByVal P_Amt As Double, ByVal in_rate As Double, ByVal INTEREST_TYPE As Object, ByVal R_amt As Object, ByVal constring As String) As Object
        On Error Resume Next
        Dim o_IntPmsError As New clsPmsErrorLog

        Dim PmsConn As ADODB.Connection : PmsConn = New ADODB.Connection

        Dim rsout As ADODB.Recordset : rsout = New ADODB.Recordset

        Dim PINTEREST As Double

        If constring <> "" Then PmsConn.Open(constring)
        Dim adoStr2, adoStr2_tr, frkey, daystart As String
        Dim I_amt, out_amt As Double
        Dim difdate, numrow As Integer
        Dim P_Amt_Old As Double

        Dim rsdas As ADODB.Recordset : rsdas = New ADODB.Recordset
        Dim Rstr As String
        ' The escaped slash keeps a literal "/" in any locale, so the value works inside the #
        ' date literals below.
        daystart = Format(duedate, "MM\/dd\/yyyy")
        ' Get the payouts made against the invoice
        adoStr2 = "SELECT adjustvalue.* FROM adjustvalue WHERE ucase(totype) in ('Distribution','transferout') and tono ='" & Replace(invno, "'", "''") & "'"
        rsout = Nothing  '//ตารางการคืนเงิน
        rsout = New ADODB.Recordset
        rsout.Open(adoStr2, PmsConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rsout.RecordCount > 0 Then
            rsout.MoveFirst()
            Dim In_ter As Double
            Rstr = ""
            Do While Not rsout.EOF
                frkey = rsout.Fields("fromno").Value
                out_amt = rsout.Fields("amount").Value
                ' The type code picks which table holds the payout's date, and fromno is that
                ' table's key. Payouts dated before the due date yield no row.
                If rsout.Fields("type").Value = 15 Then
                    ADOStr2_tr = "select " & out_amt & " as amount ,[money].mdate as mdate  from [money] where money.mno='" & Replace(frkey, "'", "''") & "' and mdate >= #" & daystart & "#"
                ElseIf rsout.Fields("type").Value = 20 Then
                    ADOStr2_tr = "select " & out_amt & " as amount,journal.mdate as mdate from journal where journal.mno ='" & Replace(frkey, "'", "''") & "'and mdate >= #" & daystart & "#"
                ElseIf rsout.Fields("type").Value = 3 Then
                    ADOStr2_tr = "select " & out_amt & " as amount,credit.creditdate as mdate from credit where credit.creditno ='" & Replace(frkey, "'", "''") & "'and creditdate >= #" & daystart & "#"
                End If

                ' Union all keeps duplicates, so two equal payouts on the same date both count.
                If Rstr = "" Then
                    Rstr = ADOStr2_tr
                Else
                    Rstr = Rstr & " union all " & ADOStr2_tr
                End If
                rsout.MoveNext()
            Loop

            rsdas = Nothing '// ตารางวันที่คืนเงินสำหรับคำนวณดอก
            rsdas = New ADODB.Recordset
            ' Ordering by date matters because each row moves duedate forward, so the periods must
            ' follow one another.
            rsdas.Open(Rstr & " order by mdate ", PmsConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            numrow = rsdas.RecordCount
            If rsdas.RecordCount > 0 Then
                Do While Not rsdas.EOF
                    difdate = DateDiff("d", CDate(duedate), rsdas.Fields("mdate").Value)
                    ' For example, 10000 at 12 for 73 days gives 10000*12*(73/365)/100 = 240.
                    PINTEREST = (P_Amt * in_rate * (difdate / 365)) / 100
                    ' With type 1, a repayment only reduces the principal; otherwise the period's
                    ' interest is added to the principal first.
                    If INTEREST_TYPE = 1 Then P_Amt = P_Amt - rsdas.Fields("amount").Value Else P_Amt = (P_Amt + PINTEREST) - rsdas.Fields("amount").Value
                    In_ter = In_ter + PINTEREST
                    ' This repayment date becomes the start of the next period.
                    duedate = rsdas.Fields("mdate").Value
                    rsdas.MoveNext()
                Loop
            End If

            ' The last period runs from the last repayment, or the due date, to the cut-off date.
            difdate = DateDiff("d", CDate(duedate), CDate(cdt2))
            PINTEREST = (P_Amt * in_rate * (difdate / 365)) / 100
            ' Saves the principal before the final period's interest, for the type 1 total.
            P_Amt_Old = P_Amt
            If INTEREST_TYPE = 1 Then P_Amt = P_Amt Else P_Amt = P_Amt + PINTEREST
            In_ter = In_ter + PINTEREST
            If Not IsNothing(rsdas) Then
                If rsdas.State = 1 Then rsdas.Close()
                rsdas = Nothing
            End If
            I_amt = In_ter
            Dim v_incal As Double : v_incal = In_ter
            ' For type 1, the total is the accrued interest plus the remaining principal;
            ' otherwise P_Amt already includes the added interest.
            If INTEREST_TYPE = 1 Then R_amt = v_incal + P_Amt_Old Else R_amt = P_Amt
        Else
            difdate = DateDiff("d", CDate(duedate), CDate(cdt2))
            If INTEREST_TYPE = 1 Then
                I_amt = I_amt + ((P_Amt * in_rate * (difdate / 365)) / 100)
            Else
                ' Compounds yearly on fractional years: 10000 at 10 for 365 days gives
                ' 10000*(1.1^1-1) = 1000.
                I_amt = I_amt + (P_Amt * ((1 + in_rate / 100) ^ (difdate / 365) - 1))
            End If
            R_amt = I_amt + P_Amt
        End If

        If PmsConn.State = 1 Then PmsConn.Close()
        ' The interest is formatted to two decimals; the total is appended unformatted.
        Return R_amt & "::" & Format(I_amt, "#######0.00")
    End Function

#End Region

 End Class
