' Builds an interest statement for one invoice inside a flex grid on the passed form and returns
' its totals as text. Settlements linked to the invoice in adjustvalue are looked up in the money,
' journal or credit tables and merged into one list ordered by date. Each settlement appends a
' grid row and closes an interest period, and the next period starts at that settlement's date. A
' final period runs to cdt2, then a bold italic summary row is added. When no links exist, the
' whole span from the due date to cdt2 is charged on the grid's existing last row instead.
Imports ADODB

Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Returns "paid::balance::interest". Paid is pamt plus every settlement amount, balance is
    ''' column 5 of the summary row, and interest is the total charged. P_Amt is the principal that
    ''' interest runs on; INTEREST_TYPE 1 keeps interest out of it, while any other value adds each
    ''' period's interest to it.
    ''' </summary>
    Function RG_ShowPaymentinterest(ByVal myform As Object, ByVal invno As String, ByVal cdt2 As Date, ByVal duedate As Date, ByVal P_Amt As Double, ByVal in_rate As Double, ByVal INTEREST_TYPE As Integer, ByVal constring As String, ByVal tp As Integer, ByVal pamt As Double) As String
        ' While this is in force, a failing statement, such as a failed open or a missing field,
        ' is skipped and execution goes on with the next line. The grid can then be left partly
        ' filled instead of the call raising.
        On Error Resume Next
        Dim oLog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Keeps the principal as passed, because P_Amt itself is reduced and grown inside the
        ' loop; only the no-settlement branch shows this copy.
        Dim n2 As Double = P_Amt
        Dim tota As Double
        Dim myduedt As Date
        Dim myrw As Integer
        Dim setval As Integer
        Dim mydays As Integer
        Dim myduedays As Integer
        Dim myrecords3 As Integer
        Dim mydue As String
        Dim tpfile As String
        Dim myrcpno As String
        Dim myrq As String
        Dim myval As Double
        Dim myamt1 As Double
        Dim totpint As Double
        Dim myval2 As Double
        Dim totalduedays As Double
        Dim myrds3 As New ADODB.Recordset
        Dim myrds4 As New ADODB.Recordset
        If Not IsDBNull(duedate) Then
            mydue = Format(duedate, "MM\/dd\/yy")
        End If

        ' Fetches the link rows for this invoice and type; single quotes in the invoice number are
        ' doubled so it fits inside the quoted literal.
        tpfile = "SELECT adjustvalue.* FROM adjustvalue WHERE ucase(totype) in ('Distribution','transferout','Opening','Journal') and tono ='" & Replace(invno, "'", "''") & "' and type=" & tp & ""
        myrds3 = New ADODB.Recordset
        myrds3.Open(tpfile, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If myrds3.RecordCount > 0 Then
            myrds3.MoveFirst()
            tpfile = ""
            Do While Not myrds3.EOF
                myrcpno = Replace(myrds3.Fields("fromno").Value, "'", "''")
                myval = myrds3.Fields("amount").Value
                ' The type selects the source table: 15 is money receipts (MRT-), 20 is journals
                ' (JRL-) and 3 is credits (CDT-). Each subquery reports the amount stored on the
                ' link row, not the source row's own amount, plus a prefixed number for display
                ' and the bare number.
                If myrds3.Fields("type").Value = 15 Then
                    If myrds3.Fields("totype").Value = "Opening" Then
                        myrq = "select " & myval & " as amount ,[money].mdate as mdate, 'MRT-' + [money].mno as mno,[money].mno as mno2  from [money] where money.mno='" & myrcpno & "' "
                    Else
                        ' Apart from Opening receipts, a settlement dated before the due date is
                        ' left out; mydue is in month-first order to match the #...# date literal.
                        myrq = "select " & myval & " as amount ,[money].mdate as mdate, 'MRT-' + [money].mno as mno,[money].mno as mno2  from [money] where money.mno='" & myrcpno & "' and mdate >= #" & mydue & "#"
                    End If
                ElseIf myrds3.Fields("type").Value = 20 Then
                    myrq = "select " & myval & " as amount,journal.mdate as mdate, 'JRL-' + journal.mno as mno,journal.mno as mno2 from journal where journal.mno ='" & myrcpno & "'and mdate >= #" & mydue & "#"
                ElseIf myrds3.Fields("type").Value = 3 Then
                    myrq = "select " & myval & " as amount,credit.creditdate as mdate, 'CDT-' + credit.creditno as mno,credit.creditno as mno2 from credit where credit.creditno ='" & myrcpno & "'and creditdate >= #" & mydue & "#"
                End If
                ' The subqueries are joined with union all, so one recordset sorted by date and
                ' then number drives the loop.
                If tpfile = "" Then

                    tpfile = myrq
                Else
                    tpfile = tpfile & " union all " & myrq
                End If

                myrds3.MoveNext()
            Loop

            myrds4 = New ADODB.Recordset
            myrds4.Open(tpfile & " order by mdate,mno ", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            myrecords3 = myrds4.RecordCount
            ' myamt1 collects the total paid: pamt plus each settlement amount.
            myamt1 = pamt
            If myrds4.RecordCount > 0 Then
                Do While Not myrds4.EOF

                    If Not IsDBNull(duedate) Then
                        myduedt = duedate
                    End If

                    setval = 4
                    ' Each settlement appends a row; columns 4 to 10 receive the amount, running
                    ' balance, number, date, days, rate and interest.
                    myrw = myform.MSHFlexGrid1.Rows

                    myform.MSHFlexGrid1.Rows = myrw + 1
                    myform.MSHFlexGrid1.TextMatrix(myrw, setval) = Format(myrds4.Fields("amount").Value, "##########0.00")
                    setval = setval + 1
                    ' Running balance is the previous row's column 5 less this amount; for
                    ' example, 10000.00 above with 3000 paid gives 7000.00.
                    myform.MSHFlexGrid1.TextMatrix(myrw, setval) = Format(Val(myform.MSHFlexGrid1.TextMatrix(myrw - 1, setval)) - myrds4.Fields("amount").Value, "##########0.00")
                    setval = setval + 1
                    myform.MSHFlexGrid1.TextMatrix(myrw, setval) = myrds4.Fields("mno").Value
                    setval = setval + 1
                    myform.MSHFlexGrid1.TextMatrix(myrw, setval) = Format(myrds4.Fields("mdate").Value, "dd/MM/yy")
                    setval = setval + 1
                    ' The days column counts from the current period start, myduedt, to the
                    ' settlement date, and is not clamped, unlike myduedays below.
                    If myduedt <> CDate("12:00:00 AM") And Not IsDBNull(duedate) Then
                        myform.MSHFlexGrid1.TextMatrix(myrw, setval) = DateDiff("d", myduedt, myrds4.Fields("mdate").Value)
                        setval = setval + 1
                    Else
                        myform.MSHFlexGrid1.TextMatrix(myrw, setval) = 0
                        setval = setval + 1
                    End If
                    myform.MSHFlexGrid1.TextMatrix(myrw, setval) = in_rate & "%"
                    setval = setval + 1
                    If IsDBNull(duedate) Then
                        myduedays = 0
                    Else
                        myduedays = DateDiff("d", duedate, myrds4.Fields("mdate").Value)
                        ' A settlement dated before the period start charges no interest rather
                        ' than a negative amount.
                        If myduedays < 0 Then myduedays = 0
                    End If
                    ' Simple interest for the period on the current principal; for example, 10000
                    ' at 12 over 73 days is 10000 × 12 × 0.2 / 100 = 240.
                    tota = P_Amt * in_rate * (myduedays / 365) / 100
                    ' With type 1 the principal only falls by the payment (10000 − 3000 = 7000).
                    ' Otherwise the 240 is added first, giving 7240, so later periods charge
                    ' interest on interest.
                    If INTEREST_TYPE = 1 Then
                        P_Amt = P_Amt - myrds4.Fields("amount").Value
                    Else
                        P_Amt = P_Amt + tota - myrds4.Fields("amount").Value
                    End If


                    totpint = totpint + tota
                    myform.MSHFlexGrid1.TextMatrix(myrw, setval) = Format(tota, "######0.00")
                    setval = setval + 1
                    myamt1 = myamt1 + myrds4.Fields("amount").Value
                    ' totalduedays sums the same unclamped day counts shown in column 8.
                    If myduedt <> CDate("12:00:00 AM") And Not IsDBNull(duedate) Then
                        totalduedays = totalduedays + DateDiff("d", myduedt, myrds4.Fields("mdate").Value)
                    Else
                        totalduedays = totalduedays + 0
                    End If

                    ' The next period is counted from this payment's date, or from the due date if later.
                    If myrds4.Fields("mdate").Value > duedate Then duedate = myrds4.Fields("mdate").Value
                    myrds4.MoveNext()
                Loop
            End If
            ' The last period runs from the latest payment, or the due date, to cdt2.
            myduedays = DateDiff("d", duedate, cdt2)
            ' mydays and myval2 keep the final period's days and interest, so the Due Amt Till row
            ' and the fully paid adjustment below can use them.
            mydays = 0
            mydays = myduedays
            totalduedays = totalduedays + myduedays
            myval2 = 0
            ' The final period uses the same simple-interest formula, applied to the principal
            ' left after the last settlement.
            tota = P_Amt * in_rate * (myduedays / 365) / 100
            myval2 = tota
            If INTEREST_TYPE = 1 Then
                P_Amt = P_Amt
            Else
                P_Amt = P_Amt + tota
            End If

            totpint = totpint + tota

            If Not IsNothing(myrds4) Then
                If myrds4.State = ADODB.ObjectStateEnum.adStateOpen Then
                    myrds4.Close()
                End If
                myrds4 = Nothing
            End If
            ' From here tota holds the interest of all periods, which the summary row and the
            ' return value use.
            tota = totpint
        Else

            ' With no settlements there is one period, from the due date to cdt2.
            If Not IsDBNull(duedate) Then
                myduedays = DateDiff("d", duedate, cdt2)
            Else
                myduedays = 0
            End If
            If INTEREST_TYPE = 1 Then
                tota = tota + P_Amt * in_rate * (myduedays / 365) / 100
            Else
                ' Other types compound yearly: 10000 at 12 over 365 days gives 10000 × (1.12 − 1)
                ' = 1200, and a part year uses a fractional power.
                tota = tota + P_Amt * ((1 + (in_rate / 100)) ^ (myduedays / 365) - 1)
            End If

            ' Fills the existing last row instead of adding one; column 4 is set to 0.00, so the
            ' Due Amt Till block below is skipped for this branch.
            myrw = myform.MSHFlexGrid1.Rows - 1
            myform.MSHFlexGrid1.TextMatrix(myrw, 4) = "0.00"
            myform.MSHFlexGrid1.TextMatrix(myrw, 5) = Format(n2, "#######0.00")
            myform.MSHFlexGrid1.TextMatrix(myrw, 8) = myduedays
            myform.MSHFlexGrid1.TextMatrix(myrw, 9) = in_rate & "%"
            myform.MSHFlexGrid1.TextMatrix(myrw, 10) = Format(tota, "#######0.00")
        End If
        ' A Due Amt Till row is added only when the last row paid something and still leaves a
        ' positive balance; it shows the final period's days and interest up to cdt2.
        If Val(myform.MSHFlexGrid1.TextMatrix(myrw, 4)) > 0 Then
            If Val(myform.MSHFlexGrid1.TextMatrix(myrw, 5)) > 0 Then
                myrw = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myrw + 1
                myform.MSHFlexGrid1.TextMatrix(myrw, 2) = "Due Amt Till : " & cdt2
                myform.MSHFlexGrid1.TextMatrix(myrw, 5) = Format(Val(myform.MSHFlexGrid1.TextMatrix(myrw - 1, 5)), "########0.00")
                myform.MSHFlexGrid1.TextMatrix(myrw, 7) = cdt2
                myform.MSHFlexGrid1.TextMatrix(myrw, 8) = mydays
                myform.MSHFlexGrid1.TextMatrix(myrw, 10) = Format(myval2, "#######0.00")
            End If

        End If
        ' The summary row holds total paid, carried balance, total days and total interest, with
        ' bold italic set cell by cell through Col and Row.
        myrw = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myrw + 1
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = myrw
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        myform.MSHFlexGrid1.TextMatrix(myrw, 2) = "Intrest Amt On " & Format(cdt2, "dd/MM/yy")
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.Row = myrw
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        myform.MSHFlexGrid1.TextMatrix(myrw, 4) = Format(myamt1, "########0.00")
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.Row = myrw
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        myform.MSHFlexGrid1.TextMatrix(myrw, 5) = Format(Val(myform.MSHFlexGrid1.TextMatrix(myrw - 1, 5)), "########0.00")
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.Row = myrw
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        ' When the carried balance is not positive, the final period's days are dropped from the
        ' total.
        If Val(myform.MSHFlexGrid1.TextMatrix(myrw - 1, 5)) > 0 Then
            myform.MSHFlexGrid1.TextMatrix(myrw, 8) = totalduedays
        Else
            myform.MSHFlexGrid1.TextMatrix(myrw, 8) = totalduedays - mydays
        End If

        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.Row = myrw
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellFontItalic = True
        ' The final period's interest is dropped as well, so a fully paid invoice is charged only
        ' up to its last settlement.
        If Val(myform.MSHFlexGrid1.TextMatrix(myrw - 1, 5)) > 0 Then
            myform.MSHFlexGrid1.TextMatrix(myrw, 10) = Format(tota, "#######0.00")
        Else
            tota = tota - myval2
            myform.MSHFlexGrid1.TextMatrix(myrw, 10) = Format(tota, "#######0.00")
        End If
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cn.Close()
        End If
        ' The balance is read back from the grid, so it carries the two-decimal text written in
        ' column 5.
        RG_ShowPaymentinterest = myamt1 & "::" & Val(myform.MSHFlexGrid1.TextMatrix(myrw, 5)) & "::" & tota
        ' Logging runs after the connection is closed; the form's Label3 text is cut to its first
        ' 200 characters.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, Module1.LoginOperator)

End Function
End Class
