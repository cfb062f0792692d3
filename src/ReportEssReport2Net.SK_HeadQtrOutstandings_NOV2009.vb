Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Builds an outstandings grid per HQ (district) for the district numbers in P_THQR. P_Rt1 = 1
    ''' gives one row per HQ with a change percentage; P_Rt1 = 2 gives party rows with contact
    ''' details under yellow HQ headings. Opening, debit, credit and closing amounts are written as
    ''' text with a DR or CR suffix. Once the grid is built, SK_ApplyHeadQtrOutstandingsFilter keeps
    ''' rows according to stype. LetterFormat only decides whether the form is shown; RptMenuPath
    ''' and RptLegend are not read.
    ''' </summary>
    Public Sub SK_HeadQtrOutstandings_NOV2009(myform As Object, constring As String, p_Dt1 As String, p_Dt2 As String, cdt1 As Date, cdt2 As Date, P_THQR As String, P_Rt1 As Integer, LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional LetterFormat As Integer = 0, Optional stype As Integer = 0)
        ' Every runtime error is passed over and the next statement runs; no step below checks
        ' whether the connection, the query or a grid call failed.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim counter As Integer, TotalCount As Integer, Rptrno As Integer, pT2Rno As Integer, Rcount As Integer
        Dim HQcount As Integer, HQpos As Integer, ptcount As Integer, PRcount As Integer
        Dim hq As String, hqr As String, ptn As String, ckpt As String, dqry As String
        Dim Str1 As String, QRYDOT As String, qrytransfer As String, QRYPT As String, qrytransferout As String, QRYPCREDIT As String, QRYPDEBIT As String
        Dim qrypmoney As String, QRYpvoucher As String, QRYpjournal As String, QRYpmjournal As String
        Dim QRYDOTD As String, qryptransferd As String, QRYPTD As String, qrytransferoutd As String, QRYPCREDITD As String, QRYPDEBITD As String
        Dim qrypmoneyd As String, qrypvoucherd As String, qrypjournald As String, qrypmjournald As String
        ' In each accumulator pair, the name without the final C holds credits and the name ending
        ' in C holds debits: TOTQR/TOTQRC and TOTHQ/TOTHQC, TOTER/TOTERC and TOTPT/TOTPTC. For the
        ' report-wide figures, hqdramount and SHQCrAmount hold credits, and hqcramount and
        ' SHQDrAmount hold debits.
        Dim TOTQR As Double, TOTQRC As Double, TOTER As Double, TOTERC As Double
        Dim TOTHQ As Double, TOTHQC As Double, TOTPT As Double, TOTPTC As Double
        Dim hqdramount As Double, hqcramount As Double, SHQCrAmount As Double, SHQDrAmount As Double
        Dim ptcredits As Double, ptdebits As Double, PERTOTAL As Double, PERTOTALD As Double
        Dim shqtr As Double, shqtd As Double, tqr As Double, te As Double, tfirstper As Double, tdiff As Double
        Dim cltotr As Double, cltotd As Double, RecordCount1 As Double
        Dim PERTOTALC As String, PERTOTALDC As String, totsForm As String, p As String
        Dim Rsdrno As Long

        Dim dr As New ADODB.Recordset
        Dim Rs1 As New ADODB.Recordset

        ' LetterFormat 0 shows the form; any other value builds the grid on a hidden form.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' Both report types share the window title, and only the heading label tells Summary from
        ' Detail.
        If Val(P_Rt1) = 1 Then myform.Text = "|| HQtr Outstandings [Detail/Summary] (Special Report) ||"
        If Val(P_Rt1) = 1 Then myform.Label3.Text = "HQtr Outstandings Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        If Val(P_Rt1) = 2 Then myform.Text = "|| HQtr Outstandings [Detail/Summary] (Special Report) ||"
        If Val(P_Rt1) = 2 Then myform.Label3.Text = "HQtr Outstandings Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim RowHd As String
        Dim Rowno As Integer
        Rowno = 1
        If Val(P_Rt1) = 1 Then
            RowHd = "HQtr Outstandings Summary From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        If Val(P_Rt1) = 2 Then
            RowHd = "HQtr Outstandings Detail From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        counter = 0
        ' Type '0' rows make up the opening side. Str1 takes each party's stored opening debit and
        ' credit from Party itself, with no date test and no GROUP BY. So every party of the
        ' chosen districts appears at least once, even with no transactions.
        Str1 = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
               "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
               "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
               "Party.dropening As Dramount,Party.cropening As Cramount " & _
               "FROM Party Left Join district On Party.Partydistrict = district.districtno " & _
               "Where District.districtno In (" & P_THQR & ") "
        ' The next ten queries sum each source for dates strictly before p_Dt1, so earlier
        ' activity folds into the opening balance. Purchases, transfers in and credit notes add
        ' credits; sales, transfers out and debit notes add debits. p_Dt1 is placed between #
        ' signs as a date literal, so it must arrive in a form the database reads as a date.
        QRYDOT = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                 "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                 "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                 "'0' As Dramount,Sum(purchase.gross) As Cramount " & _
                 "FROM (purchase INNER JOIN party ON purchase.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                 "Where Purchase.Sdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                 " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        qrytransfer = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                      "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                      "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                      "'0' As Dramount,Sum(Transferin.gross) As Cramount " & _
                      "FROM (Transferin INNER JOIN party ON Transferin.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                      "Where Transferin.Sdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                      " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        QRYPT = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                "Sum(sale.gross) As Dramount,'0' As Cramount " & _
                "FROM (sale INNER JOIN party ON sale.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                "Where Sale.Invdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "


        qrytransferout = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                         "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                         "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                         "Sum(TransferOut.gross) As Dramount,'0' As Cramount " & _
                         "FROM (TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                         "Where TransferOut.Invdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                         " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        QRYPCREDIT = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                     "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                     "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate," & _
                     "'0' As Dramount, Sum(credit.gross) As Cramount " & _
                     "FROM (credit INNER JOIN party ON credit.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                     "Where Credit.Creditdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                     " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        QRYPDEBIT = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                    "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                    "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                    "Sum(Debit.gross) As Dramount,'0' As Cramount " & _
                    "FROM (Debit INNER JOIN party ON Debit.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                    "Where Debit.Creditdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                    " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "


        ' The money, voucher, journal and MJournal detail lines add both sides at once. These
        ' queries reach district through an inner join while the others use a left join, but the
        ' district In test removes parties with no district in either case.
        qrypmoney = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                    "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                    "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                    "Sum(moneydetail.dramount) AS Dramount, Sum(moneydetail.cramount) AS Cramount " & _
                    "FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON moneydetail.pcode = party.pcode " & _
                    "Where [Money].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                    " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate"

        QRYpvoucher = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                      "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                      "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                      "Sum(Voucherdetail.dramount) AS Dramount, Sum(Voucherdetail.cramount) AS Cramount " & _
                      "FROM ([Voucher] INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON Voucherdetail.pcode = party.pcode " & _
                      "Where [Voucher].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                      " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        QRYpjournal = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                      "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                      "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                      "Sum(Journaldetail.dramount) AS Dramount, Sum(Journaldetail.cramount) AS Cramount " & _
                      "FROM ([Journal] INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON Journaldetail.pcode = party.pcode " & _
                      "Where [Journal].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                      " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        QRYpmjournal = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                       "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                       "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                       "Sum(MJournaldetail.dramount) AS Dramount, Sum(MJournaldetail.cramount) AS Cramount " & _
                       "FROM ([MJournal] INNER JOIN MJournaldetail ON MJournal.mno = MJournaldetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON MJournaldetail.pcode = party.pcode " & _
                       "Where [MJournal].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & _
                       " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        ' Type '1' rows repeat the same ten sources for the report period. Between includes both
        ' p_Dt1 and p_Dt2, so a document dated exactly p_Dt1 counts in the period, not in the
        ' opening.
        QRYDOTD = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                  "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                  "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                  "'0' As Dramount,Sum(purchase.gross) As Cramount " & _
                  "FROM (purchase INNER JOIN party ON purchase.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                  "Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                  " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        qryptransferd = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                        "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                        "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                        "'0' As Dramount,Sum(Transferin.gross) As Cramount " & _
                        "FROM (Transferin INNER JOIN party ON Transferin.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                        "Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                        " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        QRYPTD = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                 "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                 "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                 "Sum(sale.gross) As Dramount,'0' As Cramount " & _
                 "FROM (sale INNER JOIN party ON sale.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                 "Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                 " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "


        qrytransferoutd = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                         "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                         "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                         "Sum(TransferOut.gross) As Dramount,'0' As Cramount " & _
                         "FROM (TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                         "Where TransferOut.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                         " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        QRYPCREDITD = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                      "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                      "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate," & _
                      "'0' As Dramount, Sum(credit.gross) As Cramount " & _
                      "FROM (credit INNER JOIN party ON credit.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                      "Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                      " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        QRYPDEBITD = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                     "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                     "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                     "Sum(Debit.gross) As Dramount,'0' As Cramount " & _
                     "FROM (Debit INNER JOIN party ON Debit.pcode = party.pcode) Left Join district On Party.Partydistrict = district.districtno " & _
                     "Where Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                     " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        qrypmoneyd = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                     "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                     "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                     "Sum(moneydetail.dramount) AS Dramount, Sum(moneydetail.cramount) AS Cramount " & _
                     "FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON moneydetail.pcode = party.pcode " & _
                     "Where [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                     " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        qrypvoucherd = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                       "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                       "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                       "Sum(Voucherdetail.dramount) AS Dramount, Sum(Voucherdetail.cramount) AS Cramount " & _
                       "FROM ([Voucher] INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON Voucherdetail.pcode = party.pcode " & _
                       "Where [Voucher].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                       " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        qrypjournald = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                       "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                       "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                       "Sum(Journaldetail.dramount) AS Dramount, Sum(Journaldetail.cramount) AS Cramount " & _
                       "FROM ([Journal] INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON Journaldetail.pcode = party.pcode " & _
                       "Where [Journal].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                       " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "


        qrypmjournald = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1, party.address2 As Add2, " & _
                        "party.city As City, party.phone1 As Phone1, party.phone2 As Phone2, party.phone3 As Phone3," & _
                        "Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'dd/MM/yy') As Cdate, " & _
                        "Sum(MJournaldetail.dramount) AS Dramount, Sum(MJournaldetail.cramount) AS Cramount " & _
                        "FROM ([MJournal] INNER JOIN MJournaldetail ON MJournal.mno = MJournaldetail.mno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON MJournaldetail.pcode = party.pcode " & _
                        "Where [MJournal].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & _
                        " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city, party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "

        ' UNION ALL keeps every row, so one party can appear many times with Type '0' and Type
        ' '1'. The loop below adds all of these rows into that party's figures.
        dqry = Str1 & " UNION ALL " & QRYDOT & " UNION ALL " & qrytransfer & " UNION ALL " & QRYPT & " UNION ALL " & qrytransferout & " UNION ALL " & QRYPCREDIT & " UNION ALL " & QRYPDEBIT & " UNION ALL " & qrypmoney & " UNION ALL " & QRYpvoucher & " UNION ALL " & QRYpjournal & " UNION ALL " & QRYpmjournal & " UNION ALL " & QRYDOTD & " UNION ALL " & qryptransferd & " UNION ALL " & QRYPTD & " UNION ALL " & qrytransferoutd & " UNION ALL " & QRYPCREDITD & " UNION ALL " & QRYPDEBITD & " UNION ALL " & qrypmoneyd & " UNION ALL " & qrypvoucherd & " UNION ALL " & qrypjournald & " UNION ALL " & qrypmjournald & ""

        ' Summary has six columns: HQ name, opening, debit, credit, closing and CL%(INC/DEC). Rows
        ' = 1 means the first HQ lands on row 1, right under the header.
        If Val(P_Rt1) = 1 Then
            myform.MSHFlexGrid1.Clear()
            myform.MSHFlexGrid1.Rows = 1
            myform.MSHFlexGrid1.set_Cols(6)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr NAME")
            myform.MSHFlexGrid1.set_ColWidth(0, 2500)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "OPENING AMT")
            myform.MSHFlexGrid1.set_ColWidth(1, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, 2, "DEBIT AMT")
            myform.MSHFlexGrid1.set_ColWidth(2, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(2, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, 3, "CREDIT AMT")
            myform.MSHFlexGrid1.set_ColWidth(3, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(3, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, 4, "CLOSING AMT")
            myform.MSHFlexGrid1.set_ColWidth(4, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            myform.MSHFlexGrid1.set_TextMatrix(0, 5, "CL%(INC/DEC)")
            myform.MSHFlexGrid1.set_ColWidth(5, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        Else
            ' Detail puts contact columns around the four balance columns 7 to 10. Rows = 2 leaves
            ' row 1 blank, so the first HQ heading lands on row 2.
            myform.MSHFlexGrid1.Clear()
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(14)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY NAME")
            myform.MSHFlexGrid1.set_ColWidth(0, 3500)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "ADDRESS1")
            myform.MSHFlexGrid1.set_ColWidth(1, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 2, "ADDRESS2")
            myform.MSHFlexGrid1.set_ColWidth(2, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 3, "CITY")
            myform.MSHFlexGrid1.set_ColWidth(3, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(3, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 4, "PHONE1")
            myform.MSHFlexGrid1.set_ColWidth(4, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(4, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 5, "PHONE2")
            myform.MSHFlexGrid1.set_ColWidth(5, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(5, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 6, "PHONE3")
            myform.MSHFlexGrid1.set_ColWidth(6, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(6, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 7, "OPENING AMT")
            myform.MSHFlexGrid1.set_ColWidth(7, 2200)
            myform.MSHFlexGrid1.set_ColAlignment(7, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 8, "DEBIT AMT")
            myform.MSHFlexGrid1.set_ColWidth(8, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(8, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 9, "CREDIT AMT")
            myform.MSHFlexGrid1.set_ColWidth(9, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(9, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 10, "CLOSING AMT")
            myform.MSHFlexGrid1.set_ColWidth(10, 2200)
            myform.MSHFlexGrid1.set_ColAlignment(10, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 11, "CONTACT PERSON")
            myform.MSHFlexGrid1.set_ColWidth(11, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(11, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 12, "TRANSPORT")
            myform.MSHFlexGrid1.set_ColWidth(12, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(12, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(12, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 13, "CREATION DATE")
            myform.MSHFlexGrid1.set_ColWidth(13, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(13, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(13, 1)
        End If
        ' Rptrno is the first balance column (7 for detail, 1 for summary), so the same write code
        ' fills Rptrno to Rptrno + 4 in either layout.
        If Val(P_Rt1) = 2 Then
            Rptrno = 7
        Else
            Rptrno = 1
        End If
        ' Ordering by Hqr, then Party, then Type keeps each HQ's and each party's rows together,
        ' and the loop depends on that to spot a change. The values 3 and -1 are ADO's static
        ' cursor and unspecified lock, and a static cursor gives a usable RecordCount.
        dr.Open(dqry & " Order By Hqr,Party,Type", cn, 3, -1)
        TotalCount = dr.RecordCount
        pT2Rno = TotalCount + 5
        Rsdrno = 1
        If TotalCount > 0 Then
            While Not dr.EOF
                ' AbsolutePosition is 1 on the first record, and that opens the progress window
                ' below.
                Rcount = dr.AbsolutePosition

                Rsdrno = Rcount

                totsForm = "HQtr Outstandings Detail/Summary From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(Rsdrno) = 1 Then
                    PRcount = pmsSetProcess("Please Wait !!! Preparing Report.....", totsForm)
                Else
                    ' From the second record on, a True result from pmsProcessStatus closes the
                    ' recordset, the progress window and the connection, then leaves. The filter,
                    ' the final layout and the user log are all skipped.
                    If pmsProcessStatus(PRcount, "") Then
                        dr.Close()
                        pmsCloseProcess(PRcount)
                        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
                            cn.Close()
                        End If
                        Exit Sub
                    End If
                End If
                p = "Gathering Information....."
                hq = dr("Hqr").Value
                ' hqr starts unset, so the first record always opens an HQ. Each later change of
                ' Hqr first closes the previous HQ and then writes the new heading.
                If hq <> hqr Then
                    ' HQcount counts the previous HQ's parties and grows only in detail mode. So a
                    ' TOTAL row is written only in detail mode, and only when the HQ had two or
                    ' more parties.
                    If HQcount > 1 Then
                        HQpos = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = HQpos + 1
                        ' The filter matches this label after trimming and upper-casing ("TOTAL
                        ' :"), so the text must keep that form.
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 0, "TOTAL : ")
                        ' The TOTAL row uses the HQ-wide sums. Opening is debits minus credits:
                        ' 1000 debit and 400 credit give "600.00 DR", and equal sides give "0.00
                        ' DR".
                        If Val(TOTERC) >= Val(TOTER) Then
                            PERTOTAL = Val(TOTERC) - Val(TOTER)
                            PERTOTALC = Format(Val(PERTOTAL), "########0.00") & " DR"
                        Else
                            PERTOTAL = Val(TOTER) - Val(TOTERC)
                            PERTOTALC = Format(Val(PERTOTAL), "########0.00") & " CR"
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno, PERTOTALC)
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 1, Format(Val(TOTPTC), "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 2, Format(Val(TOTPT), "########0.00"))
                        ' The closing balance compares all debits (opening plus period) with all
                        ' credits in the same way, and the larger side gives the suffix.
                        shqtr = Val(TOTERC) + Val(TOTPTC)
                        ' Assigning the formatted text back to a Double rounds the figure to two
                        ' decimals before the comparison.
                        shqtr = Format(Val(shqtr), "########0.00")
                        shqtd = Val(TOTER) + Val(TOTPT)
                        shqtd = Format(Val(shqtd), "########0.00")
                        If Val(shqtr) >= Val(shqtd) Then
                            PERTOTALD = Val(shqtr) - Val(shqtd)
                            PERTOTALDC = Format(Val(PERTOTALD), "########0.00") & " DR"
                        Else
                            PERTOTALD = Val(shqtd) - Val(shqtr)
                            PERTOTALDC = Format(Val(PERTOTALD), "########0.00") & " CR"
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 3, PERTOTALDC)
                        If Val(P_Rt1) = 1 Then
                            tqr = Val(TOTERC) - Val(TOTER)
                            te = Val(shqtr) - Val(shqtd)
                            tfirstper = Val(te) - Val(tqr)
                            tdiff = Val(tqr) - Val(te)
                            If Val(tfirstper) > 0 Then
                                If (Val(tqr) <> 0 And Val(tfirstper) > 0) Then
                                    cltotr = Val(tfirstper) / Val(tqr) * 100
                                    If Val(cltotr) > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, Format(Val(cltotr), "########0.00"))
                                    Else
                                        cltotr = 0 - Val(cltotr)
                                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "{" & Format(Val(cltotr), "########0.00") & "}")
                                    End If
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "")
                                End If
                            Else
                                If Val(tdiff) > 0 Then
                                    If (Val(tqr) <> 0 And Val(tdiff) > 0) Then
                                        cltotd = Val(tdiff) / Val(tqr) * 100
                                        If Val(cltotd) > 0 Then
                                            myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "{" & Format(Val(cltotd), "########0.00") & "}")
                                        Else
                                            cltotd = 0 - Val(cltotd)
                                            myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, Format(Val(cltotd), "########0.00"))
                                        End If
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "")
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' In summary mode this heading row is also the HQ's data row, because HQpos is
                    ' not moved again until the next HQ. In detail mode, HQpos moves on to the
                    ' party rows.
                    HQpos = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = HQpos + 1
                    myform.MSHFlexGrid1.set_TextMatrix(HQpos, 0, dr("HQR").Value)

                    If Val(P_Rt1) = 2 Then
                        myform.MSHFlexGrid1.Row = HQpos
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If
                    ' Clearing ckpt guarantees that the first party of the new HQ gets its own
                    ' row. ptcount counts HQs for the GRAND TOTAL test.
                    TOTQR = 0
                    TOTQRC = 0
                    TOTER = 0
                    TOTERC = 0
                    ptn = ""
                    ckpt = ""
                    HQcount = 0
                    ptcount = ptcount + 1
                    TOTHQ = 0
                    TOTHQC = 0
                    TOTPT = 0
                    TOTPTC = 0
                End If
                hqr = dr("Hqr").Value

                ' Parties are told apart only by name, in the order the query returns them. A new
                ' name adds a row and resets that party's opening and period sums.
                If Val(P_Rt1) = 2 Then
                    ptn = dr("Party").Value
                    If ptn <> ckpt Then
                        HQpos = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = HQpos + 1
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 0, dr("Party").Value)
                        TOTQR = 0
                        TOTQRC = 0
                        HQcount = HQcount + 1
                        TOTHQ = 0
                        TOTHQC = 0

                    End If
                    ckpt = dr("Party").Value
                End If

                ' A Null amount counts as 0, and each amount is rounded to two decimals through
                ' Format before it is added.
                If Not IsDBNull(dr("Cramount").Value) Then
                    ptcredits = Format(Val(dr("Cramount").Value), "########0.00")
                Else
                    ptcredits = 0
                End If

                If Not IsDBNull(dr("Dramount").Value) Then
                    ptdebits = Format(Val(dr("Dramount").Value), "########0.00")
                Else
                    ptdebits = 0
                End If

                ' Type 0 rows add to the opening sums, and Type 1 rows add to the period sums.
                ' Each row goes into the current row's pair, the HQ pair and the report-wide pair
                ' alike.
                If dr("Type").Value = 0 Then
                    TOTQR = Val(TOTQR) + Val(ptcredits)
                    TOTQR = Format(Val(TOTQR), "########0.00")

                    TOTQRC = Val(TOTQRC) + Val(ptdebits)
                    TOTQRC = Format(Val(TOTQRC), "########0.00")

                    TOTER = Val(TOTER) + Val(ptcredits)
                    TOTER = Format(Val(TOTER), "########0.00")

                    TOTERC = Val(TOTERC) + Val(ptdebits)
                    TOTERC = Format(Val(TOTERC), "########0.00")
                    ' hqdramount and hqcramount are never reset, so they carry opening credits and
                    ' debits across all HQs for the GRAND TOTAL row.
                    hqdramount = Val(hqdramount) + Val(ptcredits)
                    hqdramount = Format(Val(hqdramount), "########0.00")
                    hqcramount = Val(hqcramount) + Val(ptdebits)
                    hqcramount = Format(Val(hqcramount), "########0.00")
                ElseIf dr("Type").Value = 1 Then
                    TOTHQ = Val(TOTHQ) + Val(ptcredits)
                    TOTHQ = Format(Val(TOTHQ), "########0.00")

                    TOTHQC = Val(TOTHQC) + Val(ptdebits)
                    TOTHQC = Format(Val(TOTHQC), "########0.00")

                    TOTPT = Val(TOTPT) + Val(ptcredits)
                    TOTPT = Format(Val(TOTPT), "########0.00")

                    TOTPTC = Val(TOTPTC) + Val(ptdebits)
                    TOTPTC = Format(Val(TOTPTC), "########0.00")
                    ' SHQCrAmount and SHQDrAmount likewise carry period credits and debits across
                    ' the whole report.
                    SHQCrAmount = Val(SHQCrAmount) + Val(ptcredits)
                    SHQCrAmount = Format(Val(SHQCrAmount), "########0.00")
                    SHQDrAmount = Val(SHQDrAmount) + Val(ptdebits)
                    SHQDrAmount = Format(Val(SHQDrAmount), "########0.00")
                End If

                If Val(P_Rt1) = 2 Then
                    ' Contact fields are rewritten from every record of the party, and only when
                    ' non-empty, so a blank in one source row does not clear a value written from
                    ' another.
                    If dr("Add1").Value <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 1, dr("Add1").Value)
                    End If
                    If dr("Add2").Value <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 2, dr("Add2").Value)
                    End If
                    If dr("City").Value <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 3, dr("City").Value)
                    End If

                    If dr("Phone1").Value <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 4, dr("Phone1").Value)
                    End If
                    If dr("Phone2").Value <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 5, dr("Phone2").Value)
                    End If
                    If dr("Phone3").Value <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 6, dr("Phone3").Value)
                    End If
                    If dr("Cperson").Value <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 11, dr("Cperson").Value)
                    End If
                    If dr("Transport").Value <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 12, dr("Transport").Value)
                    End If
                    If dr("Cdate").Value <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(HQpos, 13, dr("Cdate").Value)
                    End If
                End If
                ' The current row's balances are rewritten after every record, so the party's (or
                ' HQ's) last record leaves the final figures.
                If Val(TOTQRC) >= Val(TOTQR) Then
                    PERTOTAL = Val(TOTQRC) - Val(TOTQR)
                    PERTOTALC = Format(Val(PERTOTAL), "########0.00") & " DR"
                Else
                    PERTOTAL = Val(TOTQR) - Val(TOTQRC)
                    PERTOTALC = Format(Val(PERTOTAL), "########0.00") & " CR"
                End If

                ' The DEBIT AMT column shows period debits (TOTHQC) and CREDIT AMT shows period
                ' credits (TOTHQ), following the credit/debit naming noted above.
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno, PERTOTALC)
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 1, Format(Val(TOTHQC), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 2, Format(Val(TOTHQ), "########0.00"))

                ' Example: an opening of 600 DR with period debit 200 and credit 500 gives debits
                ' 800 against credits 500, so "300.00 DR".
                shqtr = Val(TOTQRC) + Val(TOTHQC)
                shqtr = Format(Val(shqtr), "########0.00")
                shqtd = Val(TOTQR) + Val(TOTHQ)
                shqtd = Format(Val(shqtd), "########0.00")

                If Val(shqtr) >= Val(shqtd) Then
                    PERTOTALD = Val(shqtr) - Val(shqtd)
                    PERTOTALDC = Format(Val(PERTOTALD), "########0.00") & " DR"
                Else
                    PERTOTALD = Val(shqtd) - Val(shqtr)
                    PERTOTALDC = Format(Val(PERTOTALD), "########0.00") & " CR"
                End If

                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 3, PERTOTALDC)
                ' In summary mode, CL% compares the net closing (te) with the net opening (tqr),
                ' taking debit as positive. For example, 600 to 900 gives 300/600×100 = "50.00",
                ' and 600 to 300 gives "{50.00}". A zero opening leaves the cell blank, and no
                ' change writes nothing.
                If Val(P_Rt1) = 1 Then

                    tqr = Val(TOTQRC) - Val(TOTQR)
                    te = Val(shqtr) - Val(shqtd)
                    tfirstper = Val(te) - Val(tqr)
                    tdiff = Val(tqr) - Val(te)
                    If Val(tfirstper) > 0 Then
                        If (Val(tqr) <> 0 And Val(tfirstper) > 0) Then
                            cltotr = Val(tfirstper) / Val(tqr) * 100
                            If Val(cltotr) > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, Format(Val(cltotr), "########0.00"))
                            Else
                                cltotr = 0 - Val(cltotr)
                                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "{" & Format(Val(cltotr), "########0.00") & "}")
                            End If
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "")
                        End If
                    Else
                        ' When the balance moved toward credit, the percentage is the drop over
                        ' the opening. With a credit opening such as -400 going to -600, the ratio
                        ' is negative, so its absolute value 50.00 is shown without braces.
                        If Val(tdiff) > 0 Then
                            If (Val(tqr) <> 0 And Val(tdiff) > 0) Then
                                cltotd = Val(tdiff) / Val(tqr) * 100
                                If Val(cltotd) > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "{" & Format(Val(cltotd), "########0.00") & "}")
                                Else
                                    cltotd = 0 - Val(cltotd)
                                    myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, Format(Val(cltotd), "########0.00"))
                                End If
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "")
                            End If
                        End If
                    End If
                End If
                p = hq
                dr.MoveNext()
            End While
            If Val(RecordCount1) > 0 Then
                dr.Close()
            End If

            ' The loop closes an HQ only when the next one starts, so the last HQ's TOTAL row is
            ' written here, under the same two-party rule.
            If HQcount > 1 Then
                HQpos = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = HQpos + 1
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, 0, "TOTAL : ")
                If Val(TOTERC) >= Val(TOTER) Then
                    PERTOTAL = Val(TOTERC) - Val(TOTER)
                    PERTOTALC = Format(Val(PERTOTAL), "########0.00") & " DR"
                Else
                    PERTOTAL = Val(TOTER) - Val(TOTERC)
                    PERTOTALC = Format(Val(PERTOTAL), "########0.00") & " CR"
                End If
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno, PERTOTALC)
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 1, Format(Val(TOTPTC), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 2, Format(Val(TOTPT), "########0.00"))
                shqtr = Val(TOTERC) + Val(TOTPTC)
                shqtr = Format(Val(shqtr), "########0.00")
                shqtd = Val(TOTER) + Val(TOTPT)
                shqtd = Format(Val(shqtd), "########0.00")
                If Val(shqtr) >= Val(shqtd) Then
                    PERTOTALD = Val(shqtr) - Val(shqtd)
                    PERTOTALDC = Format(Val(PERTOTALD), "########0.00") & " DR"
                Else
                    PERTOTALD = Val(shqtd) - Val(shqtr)
                    PERTOTALDC = Format(Val(PERTOTALD), "########0.00") & " CR"
                End If
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 3, PERTOTALDC)
                If Val(P_Rt1) = 1 Then
                    tqr = Val(TOTERC) - Val(TOTER)
                    te = Val(shqtr) - Val(shqtd)
                    tfirstper = Val(te) - Val(tqr)
                    tdiff = Val(tqr) - Val(te)
                    If Val(tfirstper) > 0 Then
                        If (Val(tqr) <> 0 And Val(tfirstper) > 0) Then
                            cltotr = Val(tfirstper) / Val(tqr) * 100
                            If Val(cltotr) > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, Format(Val(cltotr), "########0.00"))
                            Else
                                cltotr = 0 - Val(cltotr)
                                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "{" & Format(Val(cltotr), "########0.00") & "}")
                            End If
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "")
                        End If
                    Else
                        If Val(tdiff) > 0 Then
                            If (Val(tqr) <> 0 And Val(tdiff) > 0) Then
                                cltotd = Val(tdiff) / Val(tqr) * 100
                                If Val(cltotd) > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "{" & Format(Val(cltotd), "########0.00") & "}")
                                Else
                                    cltotd = 0 - Val(cltotd)
                                    myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, Format(Val(cltotd), "########0.00"))
                                End If
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "")
                            End If
                        End If
                    End If
                End If

            End If
            If Val(RecordCount1) > 0 Then
                dr.Close()
            End If
            ' GRAND TOTAL needs two or more HQs and comes after one blank row. The filter matches
            ' the label "GRAND TOTAL" exactly, so it must not gain the colon used by TOTAL rows.
            If ptcount > 1 Then
                HQpos = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = HQpos + 1
                HQpos = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = HQpos + 1
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, 0, "GRAND TOTAL")
                'Grand Total
                If Val(hqcramount) >= Val(hqdramount) Then
                    PERTOTAL = Val(hqcramount) - Val(hqdramount)
                    PERTOTALC = Format(Val(PERTOTAL), "########0.00") & " DR"
                Else
                    PERTOTAL = Val(hqdramount) - Val(hqcramount)
                    PERTOTALC = Format(Val(PERTOTAL), "########0.00") & " CR"
                End If
                ' GRAND TOTAL uses the never-reset report-wide sums, balanced in the same way as
                ' the party and HQ rows.
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno, PERTOTALC)
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 1, Format(Val(SHQDrAmount), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 2, Format(Val(SHQCrAmount), "########0.00"))
                ' The closing is all debits against all credits across the report, again rounded
                ' to two decimals through Format.
                shqtr = Val(hqcramount) + Val(SHQDrAmount)
                shqtr = Format(Val(shqtr), "########0.00")
                shqtd = Val(hqdramount) + Val(SHQCrAmount)
                shqtd = Format(Val(shqtd), "########0.00")
                If Val(shqtr) >= Val(shqtd) Then
                    PERTOTALD = Val(shqtr) - Val(shqtd)
                    PERTOTALDC = Format(Val(PERTOTALD), "########0.00") & " DR"
                Else
                    PERTOTALD = Val(shqtd) - Val(shqtr)
                    PERTOTALDC = Format(Val(PERTOTALD), "########0.00") & " CR"
                End If
                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 3, PERTOTALDC)

                If Val(P_Rt1) = 1 Then
                    tqr = Val(hqcramount) - Val(hqdramount)
                    te = Val(shqtr) - Val(shqtd)
                    tfirstper = Val(te) - Val(tqr)
                    tdiff = Val(tqr) - Val(te)
                    If Val(tfirstper) > 0 Then
                        If (Val(tqr) <> 0 And Val(tfirstper) > 0) Then
                            cltotr = Val(tfirstper) / Val(tqr) * 100
                            If Val(cltotr) > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, Format(Val(cltotr), "########0.00"))
                            Else
                                cltotr = 0 - Val(cltotr)
                                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "{" & Format(Val(cltotr), "########0.00") & "}")
                            End If
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "")
                        End If
                    Else
                        If Val(tdiff) > 0 Then
                            If (Val(tqr) <> 0 And Val(tdiff) > 0) Then
                                cltotd = Val(tdiff) / Val(tqr) * 100
                                If Val(cltotd) > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "{" & Format(Val(cltotd), "########0.00") & "}")
                                Else
                                    cltotd = 0 - Val(cltotd)
                                    myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, Format(Val(cltotd), "########0.00"))
                                End If
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(HQpos, Rptrno + 4, "")
                            End If
                        End If
                    End If
                End If
            End If
            If Val(RecordCount1) > 0 Then
                dr.Close()
            End If
        End If
        dr.Close()
        ' The filter passes the sums of the kept rows to SK_WriteHeadQtrOutstandingsTotal for each
        ' TOTAL and GRAND TOTAL row, and hides groups and totals that kept nothing. It then
        ' removes every zero-height row, so the row layout above must stay as the filter expects.
        SK_ApplyHeadQtrOutstandingsFilter(myform, P_Rt1, stype)
        ' One empty row is appended, row 0 is fixed as the header, and the current cell is put on
        ' row 1, column 0.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        ' This closes the progress window opened on the first record, then logs the window title
        ' and at most 200 characters of the heading label.
        pmsCloseProcess(PRcount)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform.MSHFlexGrid1.Redraw = True
        ' State 1 is ADO's open state, so the connection is closed only if it is still open.
        If cn.State = 1 Then
            cn.Close()
        End If
    End Sub
End Class
