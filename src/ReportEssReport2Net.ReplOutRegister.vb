Imports NorneNor.SK_ModGlobal
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with one row per replaceout record whose invdate falls between
    ''' p_Dt1 and p_Dt2 and whose pcode is in P_TCOM. It then adds a highlighted totals row and
    ''' writes a user log entry. p_Dt1 and p_Dt2 go straight into the query between # signs, so they
    ''' must be in a date form the database reads; the caller passes them as MM/dd/yyyy. cdt1 and
    ''' cdt2 only feed the window title and the progress caption.
    ''' </summary>
    Public Sub ReplOutRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal P_RT As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Errors do not stop the method: a failing statement is skipped and the next one runs. A
        ' running-total line that fails leaves that total as it was rather than ending the report.
        On Error Resume Next
        Dim fso
        Dim fs1
        Dim mynetcon
        Dim mysql As String
        Dim myadors As New ADODB.Recordset
        Dim i As Integer
        Dim j As Integer
        Dim totqty As Double
        Dim totrate As Double
        Dim exc As New clsPmsErrorLog
        Dim rowsinGrid As Integer
        Dim fsorow As Integer
        Dim aa As Integer
        Dim bb As Integer
        Dim cc As Integer
        Dim mpcode As String
        Dim rectotal As Double
        Dim qtytotal As Double
        Dim cashdiscount As Double
        Dim frieght As Double
        Dim roundedoff As Double
        Dim gross As Double
        Dim otheradjustment As Double
        Dim constt As New ADODB.Connection

        Dim ReportSession As String
        Dim PreviewComments As String
        Dim PrintComments As String
        Dim RptHeader As String
        Dim RptTitle As String
        Dim rptsize As String
        Dim RptName As String
        Dim newauthorised As Integer
        Dim multiplier As Integer
        Dim csize As String
        Dim constring1 As String
        Dim formHandle As Object
        Dim Processid As Integer
        Dim Myloopcntr As Integer
        Dim Myreccntr As Integer

        ' This connection is closed at either the cancel exit inside the loop or the end of the
        ' method.
        constt.Open(constring)
        Dim temp As Double
        Dim ctemp As String
        Dim mform As String
        Dim mstr As String
        Dim totalcnt As String
        Dim kcnt As String
        Dim reccount As Double
        Dim amt1 As Double
        Dim mcomm As Integer
        Dim snop As String
        Dim montemp As String
        Dim dattemp As String
        Dim ydattemp As String
        Dim rtacnt As String
        Dim tacnt As String
        Dim tempdate As String
        Dim snopcount As Integer
        Dim sb As Integer
        Dim kmtr As String
        Dim Kfmtr As String
        Dim speed As String
        Dim nextcm As String
        Dim currentkm As String
        Dim perticular As String
        Dim lc_qty1 As String
        Dim usermessage As String
        Dim mtitle As String
        Dim skpercent As String
        Dim itemcount As String
        Dim remailqty As String
        Dim totDebitBal As Object
        Dim totCreditBal As Object
        Dim minvdate As Date
        Dim mypartyacs As String
        Dim mypartycity As String
        Dim mypartycity1 As String
        Dim totDebitAmt As Double
        Dim totCreditAMt As Double
        Dim FLXGNAME As String
        Dim iss As String
        Dim itm As String
        Dim cashcrammt As String
        Dim Qrysta As Boolean
        Dim myacname As String, myadd1 As String, myadd2 As String
        Dim mycity As String, mystfs As String, myplace As String
        Dim myvatinno As String, mylst As String
        Dim gdnname As String
        Dim msg As String
        Dim totpqty As Double
        Dim totsqty As Double
        Dim lfd As String
        Dim agfdnext As String
        Dim agfnext As String
        Dim agfver As String
        Dim agfhnext As String
        Dim agfdate As String
        Dim agftpono As String
        Dim agftdate As String
        Dim mypname, mycomm As String
        Dim myicno As String
        Dim mydelv As String
        Dim CGSTPER As String
        Dim SGSTPER As String
        Dim IGSTPER As String
        Dim pf As String
        Dim esic As String
        Dim ugrp As String
        Dim templead As String
        Dim rent As String
        Dim nextname As Integer
        Dim ituindno As String
        Dim oldacname As String
        Dim allpurchase As Double
        Dim allsales As Double
        Dim totalqty As String
        Dim recqty As String
        Dim salqty As String
        Dim strqty As String
        Dim totalamt As Single
        Dim tot As Integer
        Dim discqty As Integer
        Dim pcode1 As String
        Dim purqty As Single
        Dim purtot As Single
        Dim puramt As String
        Dim salamt As String
        Dim saltot As Single
        Dim salqty1 As Single
        Dim avgrate As Single
        Dim vatper As Integer
        Dim trate As String
        Dim days As Integer
        Dim days1 As Integer
        Dim qtydays As Integer
        Dim qtydays1 As Integer
        Dim nextcity As Integer
        Dim msec As String
        Dim mthr As String
        Dim newmsg As String
        Dim mcount As Long
        Dim msplit As Integer
        Dim VATAMT As Double
        Dim ctr As Integer
        Dim simcode As Object
        Dim shscode As Object
        Dim spur As Object
        Dim ssale As Object
        Dim scode As Object
        Dim pentamt As String
        Dim sentamt As String
        Dim mainvno As String
        Dim EKM As String
        Dim EDATE As String
        Dim orcode As String, mysman As String
        Dim calcval As Double
        Dim myreplout As String
        Dim ser As Double
        Dim disc11 As Double
        Dim alcost As Double
        Dim stock As Double
        Dim alno As String
        Dim alvchno As Date
        Dim netdisc As String
        Dim rcvdate As Date
        Dim alicode As String
        Dim asc As String
        Dim adate As Date
        Dim pcode As String
        Dim mgrp As String
        Dim myvat As Double
        Dim myid As String
        Dim myinvno As String
        Dim appworkdate As Date
        Dim default_cdate As Date
        Dim octroi As Double
        Dim ext(), resp(), otherc(), halting(), permit(), expen(), package() As Double
        Dim altotal As Double
        Dim myamt As String
        Dim list1 As Object
        Dim vchamt As String
        Dim mgrpname As String
        Dim returnqtytot As Double
        Dim grpname As String, serres As String
        Dim klist As String
        Dim tablegrp As String
        Dim ctstr As String, misc As String
        Dim cashdisc As String
        Dim crdays As String, cramt1 As String
        Dim crdays1 As String
        Dim gno As String
        Dim gst As String
        Dim Goods_Desc As String
        Dim hsn_Code As String
        Dim Rte As String
        Dim itm_Qty As String
        Dim itm_upqty As String

        Dim Dictal As String
        Dim pnameis As String
        Dim i1 As Integer
        Dim nprev As Integer
        Dim myfdate As String
        Dim mydispatchdate As Object
        Dim mydispatchplace As Object
        Dim mycarno As Object
        Dim myfscheme As String
        Dim myengineno As String
        Dim mychasseno As String
        Dim mydoj As String
        Dim lc_lineamt As Double
        Dim marr() As String
        Dim amk As String
        Dim spbatchno As String
        Dim spexpirydate As Date
        Dim CType1 As String
        Dim uperror As Boolean
        Dim uperrdesc As String

        formHandle = myform

        ' LetterFormat 0 shows the form and drives a progress window. Any other value hides the
        ' form and runs without the progress window or its cancel check.
        If LetterFormat = 0 Then
            myform.show()
        Else
            myform.hide()
        End If

        ' The LEFT JOIN keeps replace-out rows whose pcode has no party row; their name, address
        ' and city come back Null. P_TCOM is pasted into IN(...) as it stands, so it must already
        ' be a comma-separated list in SQL form. VAL(invno) sorts numbers within a day
        ' numerically, so "9" comes before "10", where text order would put "10" first.
        mysql = "SELECT replaceout.*,party.pname AS PNAME,party.city AS CITY, party.address1 AS ADDRESS1 FROM " & _
          "(replaceout LEFT JOIN party ON party.pcode=replaceout.pcode)" & _
          "WHERE replaceout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
          " AND replaceout.pcode IN(" & P_TCOM & ") ORDER BY invdate, VAL(invno)"

        myadors = Nothing
        myadors = New ADODB.Recordset
        ' Cursor type 3 is adOpenStatic, which gives a usable RecordCount for the empty-result
        ' checks below.
        myadors.Open(mysql, constt, 3)

        ' Row 0 holds the headings and row 1 is the first data row; the loop always keeps one
        ' empty row below the last record written.
        myform.MSHFlexGrid1.Rows = 2
        ' Thirteen columns, 0 to 12, one for each heading set below.
        myform.MSHFlexGrid1.Cols = 13
        myform.MSHFlexGrid1.FixedRows = 1

        ' MoveFirst raises an error on an empty recordset, so it runs only when a record exists.
        If myadors.RecordCount > 0 Then myadors.MoveFirst()
        myform.Text = "Replace Out Report All"
        ' Rebuilds the label's font from its own name and size, changing only the style to bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Replace Out Report All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Replace Out Report All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If

        ''start adding thic code to insert the heading....


        Dim hed(13) As String
        hed(1) = "RPL NO"
        hed(2) = "RPL DATE"
        hed(3) = "PARTY NAME"
        hed(4) = "ADDRESS"
        hed(5) = "CITY"
        hed(6) = "AMT"
        hed(7) = "DISC"
        hed(8) = "TAX"
        hed(9) = "CASH DISC"
        hed(10) = "OTHER ADJ"
        hed(11) = "ROUND OFF"
        hed(12) = "GROSS"
        hed(13) = "REMARKS"


        ' hed has no entry at index 0, so column i takes heading i + 1; RPL NO lands in column 0
        ' and REMARKS in column 12.
        For i = 0 To 12
            myform.MSHFlexGrid1.TextMatrix(0, i) = hed(i + 1)
        Next
        myform.MSHFlexGrid1.ColWidth(0) = 1000
        myform.MSHFlexGrid1.ColWidth(1) = 1100
        myform.MSHFlexGrid1.ColWidth(2) = 3000
        myform.MSHFlexGrid1.ColWidth(3) = 3000
        myform.MSHFlexGrid1.ColWidth(4) = 1500
        myform.MSHFlexGrid1.ColWidth(5) = 1500
        myform.MSHFlexGrid1.ColWidth(6) = 1500
        myform.MSHFlexGrid1.ColWidth(7) = 1500
        myform.MSHFlexGrid1.ColWidth(8) = 1500
        myform.MSHFlexGrid1.ColWidth(9) = 1500
        myform.MSHFlexGrid1.ColWidth(10) = 1500
        myform.MSHFlexGrid1.ColWidth(11) = 1500
        myform.MSHFlexGrid1.ColWidth(12) = 3000

        ' Alignment 1 is left-center and 7 is right-center. Text columns 0 to 4 and 12 lean left,
        ' and amount columns 5 to 11 lean right. The Fixed setting applies the same alignment to
        ' the heading row.
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1

        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 1

        myform.MSHFlexGrid1.ColAlignment(2) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(2) = 1

        myform.MSHFlexGrid1.ColAlignment(3) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(3) = 1

        myform.MSHFlexGrid1.ColAlignment(4) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(4) = 1

        myform.MSHFlexGrid1.ColAlignment(5) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(5) = 7

        myform.MSHFlexGrid1.ColAlignment(6) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(6) = 7

        myform.MSHFlexGrid1.ColAlignment(7) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(7) = 7

        myform.MSHFlexGrid1.ColAlignment(8) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(8) = 7


        myform.MSHFlexGrid1.ColAlignment(9) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(9) = 7

        myform.MSHFlexGrid1.ColAlignment(10) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(10) = 7

        myform.MSHFlexGrid1.ColAlignment(11) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(11) = 7

        myform.MSHFlexGrid1.ColAlignment(12) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(12) = 1


        ' Seven running totals start at zero, one for each amount column from 5 to 11. i is the
        ' grid row being written and cc counts records.
        calcval = 0
        disc11 = 0
        VATAMT = 0
        cashdiscount = 0
        otheradjustment = 0
        roundedoff = 0
        gross = 0
        i = 1
        cc = 0
        ' The same text as the title serves as the caption of the progress window.
        ReportSession = "Replace Out Report All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        If LetterFormat = 0 Then
            ' Processid is set only here, so with a non-zero LetterFormat it stays 0.
            Processid = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", ReportSession)
        End If
        If myadors.RecordCount > 0 Then myadors.MoveFirst()
        Do While Not myadors.EOF
            If LetterFormat = 0 Then
                ' When the status call returns True the report stops early. The progress window,
                ' recordset and connection are closed, and the method returns with the rows
                ' already written, no totals row and no user log entry.
                If SK_ModGlobal.pmsProcessStatus(Processid, "") = True Then
                    SK_ModGlobal.pmsCloseProcess(Processid)
                    myadors.Close()
                    constt.Close()
                    Exit Sub
                End If
            End If
            ' Spaces are trimmed from both ends of the invoice number.
            myform.MSHFlexGrid1.TextMatrix(i, 0) = LTrim(RTrim((myadors.Fields("invno").Value)))
            ' Dates show day first as dd/MM/yy, though the query bounds arrive month first.
            myform.MSHFlexGrid1.TextMatrix(i, 1) = Format((myadors.Fields("invdate").Value), "dd/MM/yy")
            mpcode = myadors.Fields("pcode").Value
            ' Party name, address and city come from the joined party row.
            myform.MSHFlexGrid1.TextMatrix(i, 2) = myadors.Fields("pname").Value
            myform.MSHFlexGrid1.TextMatrix(i, 3) = myadors.Fields("address1").Value
            myform.MSHFlexGrid1.TextMatrix(i, 4) = myadors.Fields("city").Value
            ' Amounts show two decimals with no thousands separator: 1234.5 shows as 1234.50 and
            ' 0.5 as 0.50.
            myform.MSHFlexGrid1.TextMatrix(i, 5) = Format((myadors.Fields("total").Value), "########0.00")
            ' The total adds the formatted text, which converts back to Double, so each value is
            ' rounded to two places before it is summed. For example, 1.231 and 2.112 add up as
            ' 1.23 + 2.11 = 3.34, not 3.343, which matches the sum of the cells shown.
            calcval = calcval + Format((myadors.Fields("total").Value), "########0.00")

            myform.MSHFlexGrid1.TextMatrix(i, 6) = Format((myadors.Fields("prodwisediscount").Value), "########0.00")
            disc11 = disc11 + Format((myadors.Fields("prodwisediscount").Value), "########0.00")

            myform.MSHFlexGrid1.TextMatrix(i, 7) = Format((myadors.Fields("prodwisetax").Value), "########0.00")
            VATAMT = VATAMT + Format((myadors.Fields("prodwisetax").Value), "########0.00")

            myform.MSHFlexGrid1.TextMatrix(i, 8) = Format((myadors.Fields("cashdiscount").Value), "########0.00")
            cashdiscount = cashdiscount + Format((myadors.Fields("cashdiscount").Value), "########0.00")

            ' The OTHER ADJ column and its total come from the frieght field.
            myform.MSHFlexGrid1.TextMatrix(i, 9) = Format((myadors.Fields("frieght").Value), "########0.00")
            otheradjustment = otheradjustment + Format((myadors.Fields("frieght").Value), "########0.00")

            myform.MSHFlexGrid1.TextMatrix(i, 10) = Format((myadors.Fields("roundedoff").Value), "########0.00")
            roundedoff = roundedoff + Format((myadors.Fields("roundedoff").Value), "########0.00")

            myform.MSHFlexGrid1.TextMatrix(i, 11) = Format((myadors.Fields("gross").Value), "########0.00")
            gross = gross + Format((myadors.Fields("gross").Value), "########0.00")

            ' ToString gives an empty string for a Null remark, so this cell is blank rather than
            ' failing.
            myform.MSHFlexGrid1.TextMatrix(i, 12) = myadors.Fields("remarks").Value.ToString

            ' A row is added before i moves on, so the next record's row already exists. After n
            ' records, Rows is n + 2 and i is n + 1, an empty row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            ' cc counts the records written and is the count shown on the totals line.
            cc = cc + 1
            myadors.MoveNext()
        Loop
        If IsNothing(myadors) = False Then
            ' State 1 is adStateOpen; the recordset is closed only when it is open.
            If myadors.State = 1 Then
                myadors.Close()
            End If
            myadors = Nothing
        End If
        ' Skipping one row leaves a blank line between the data and the totals. With 3 records,
        ' data fills rows 1 to 3, row 4 stays blank, the totals go on row 5, and the final added
        ' row 6 stays empty, for 7 rows in all.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        ' CellBackColor colours only the current cell, so Row and Col must be pointed at each
        ' total cell before it is set.
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Str puts a leading space before a non-negative number, so Str(12) gives " 12"; trimming
        ' makes the text "Total : 12".
        myform.MSHFlexGrid1.TextMatrix(i, 2) = "Total : " & LTrim(RTrim(Str(cc)))

        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(i, 5) = Format((calcval), "########0.00")

        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(i, 6) = Format((disc11), "########0.00")


        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(i, 7) = Format((VATAMT), "########0.00")


        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(i, 8) = Format((cashdiscount), "########0.00")

        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(i, 9) = Format((otheradjustment), "########0.00")

        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(i, 10) = Format((roundedoff), "########0.00")

        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 11
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(i, 11) = Format((gross), "########0.00")

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The log entry takes the window text and at most the first 200 characters of the title
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        SK_ModGlobal.pmsCloseProcess(Processid)
        ' myform is passed by value, so this clears only the local reference; the caller's form
        ' and its filled grid are untouched.
        myform = Nothing
        constt.Close()
        myadors = Nothing
        GC.Collect()

    End Sub

End Class
