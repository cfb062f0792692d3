Option Strict Off
Option Explicit On

Partial Public Class ReportEssReport2Net
	
	''' <summary>
	''' Builds a head-quarter outstandings report in myform.MSHFlexGrid1. P_Rt1 = 1 gives a summary
	''' with one row per head quarter, and P_Rt1 = 2 gives a detail listing of each party under its
	''' head quarter. One UNION ALL query collects debit and credit amounts per party: Type 0 rows
	''' cover everything before p_Dt1 and Type 1 rows cover p_Dt1 to p_Dt2. A single pass over rows
	''' sorted by head quarter, party and type keeps running party, head-quarter and grand sums,
	''' rewrites the current grid row each time, and adds TOTAL and GRAND TOTAL rows at breaks. The
	''' form is then captioned and shown or hidden.
	''' </summary>
	Public Sub SK_HeadQtrOutstandings_NOV2009_g210318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_THQR As Object, ByVal P_Rt1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
		
		' If any statement fails, it is skipped and the next one runs, so a bad connection string,
		' query or field access leaves the grid partly built instead of raising an error to the
		' caller.
		On Error Resume Next
		
		Dim cn As New ADODB.Connection
		' The connection string is stored in the class-level AdoConnectionString before this
		' method opens its own connection with it.
		AdoConnectionString = constring
		cn.Open(constring)
		
		' CHq is the current record's head-quarter name and CLHq the previous one; comparing them
		' detects a head-quarter break.
		Dim CHq As Object
		Dim CLHq As Object
		Dim SqlA As Object
		Dim SqlG As Object
		Dim SqlC As Object
		Dim SqlE As Object
		Dim SqlF As Object
		Dim SqlH As Object
		
		Dim sqlI As Object
		Dim SqlJ As Object
		Dim SqlK As Object
		Dim SqlL As Object
		
		Dim SqlM As Object
		
		Dim SqlN As Object
		Dim SqlO As Object
		
		Dim SqlP As Object
		Dim SqlQ As Object
		Dim SqlR As Object
		Dim SqlS As Object
		Dim SqlT As Object
		Dim SqlU As Object
		Dim SqlV As Object
		
		Dim SqlW As Object
		Dim SqlX As Object
		
		' Row count of the combined query; the record loop and every total row run only when it is
		' above zero.
		Dim CRecCnt As Object
		
		' Current and previous party name, used only in detail mode to detect a party break.
		Dim CPartyName As Object
		Dim CLPartyName As Object
		' CCr/CDr are the head quarter's running Type 0 (opening) sums. CCr1/CDr1 and CCr2/CDr2
		' hold the opening and period sums for the row being written: the party in detail mode,
		' the whole head quarter in summary mode.
		Dim CCr As Object
		Dim CDr As Object
		Dim CCr1 As Object
		Dim CDr1 As Object
		Dim CCr2 As Object
		Dim CDr2 As Object
		' The current record's credit and debit amounts as two-decimal text, or 0 when the field
		' is null.
		Dim CRAmt As Object
		Dim CDRAmt As Object
		
		Dim CCrSTot As Object
		
		' COpnAmt is the head quarter's period credit sum and CCurrAmt its period debit sum;
		' CTOpnAmt and CTCurrAmt hold the same across all head quarters.
		Dim COpnAmt As Object
		Dim CCurrAmt As Object
		
		Dim CTOpnAmt As Object
		Dim CTCurrAmt As Object
		
		' Grand opening credit and debit sums over every Type 0 row of every head quarter.
		Dim CGCrTot As Object
		Dim CGDrTot As Object
		
		Dim CTDrTot As Object
		
		' CTDrTot1/CTCrTot1 are the closing debit and credit sides of whichever row is being
		' written, and CTDrTot2 is their net, shown with DR or CR in CF_CTDrTot2.
		Dim CTCrTot1 As Object
		Dim CTDrTot1 As Object
		
		Dim CTDrTot2 As Object
		Dim CF_CTDrTot2 As Object
		
		' Scratch values for the percentage column: signed opening, signed closing, the change in
		' each direction, and the resulting ratios.
		Dim CBalAmt1 As Object
		Dim CBalAmt2 As Object
		
		Dim CBalAmt3 As Object
		Dim CBalAmt4 As Object
		Dim CBalPerc As Object
		Dim CBalPerc1 As Object
		
		'***********************************************
		Dim CTRecCnt As Object
		' Counts head-quarter breaks, starting from Nothing, which adds as 0; a GRAND TOTAL row is
		' added only when this exceeds one.
		Dim SuppressCnt As Object
		' First grid column of the amount block: 7 in detail mode, 1 in summary mode.
		Dim CLRecCount As Object
		' Number of parties seen under the current head quarter. Only the detail path increments
		' it, so TOTAL rows appear only in detail mode.
		Dim CRecCnt1 As Object
		Dim CCnt As Object
		Dim mRec As Object
		
		'***********************************************
		Dim SN As Object
		Dim MonthYears As Object
		
		'********** END OF DECLARATIONS **************
		
		myform.mshflexgrid1.rows = 0
		' Emptying the grid first discards rows and columns left from an earlier report before the
		' chosen layout is built.
		myform.mshflexgrid1.set_cols(0)
		
		With myform
			SN = 1
			
			Dim RsData As New ADODB.Recordset
			Dim rsMode As New ADODB.Recordset
			
			If Val(P_Rt1) = 1 Then
				MonthYears = "Head Qtr Outstandings SuMMary From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			End If
			
			If Val(P_Rt1) = 2 Then
				MonthYears = "Head Qtr Outstandings Detail From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			End If
			
			Dim mProText As String
			Dim mpro As Long
			mpro = 200
			Dim mPercent As Long
			mPercent = 1
			mProText = "Gathering Information"
			CTRecCnt = 0
			
			' SqlA returns Type 0 rows taken straight from each party's own opening fields
			' (dropening, cropening), with no date filter. It covers every party whose district
			' number is in P_THQR, which is placed into the IN list exactly as given and so must
			' be a comma-separated list of district numbers.
			SqlA = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Party.dropening As Dramount,Party.cropening As Cramount FROM Party" & " Left Join district On Party.Partydistrict = district.districtno" & " Where District.districtno In (" & P_THQR & ") "
			' Each Type 0 query sums one source per party for dates strictly before p_Dt1 and
			' fills one side, fixing the other at '0'. Purchases, transfers in and credit notes go
			' to the credit side; sales, transfers out and debit notes go to the debit side. p_Dt1
			' is pasted between # signs, so it must be date text the database's # literal accepts.
			SqlG = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " '0' As Dramount,Sum(purchase.gross) As Cramount FROM (purchase INNER JOIN party ON purchase.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Purchase.Sdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlC = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " '0' As Dramount,Sum(Transferin.gross) As Cramount FROM (Transferin INNER JOIN party ON Transferin.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Transferin.Sdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlE = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(sale.gross) As Dramount,'0' As Cramount FROM (sale INNER JOIN party ON sale.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Sale.Invdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlF = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(TransferOut.gross) As Dramount,'0' As Cramount FROM (TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where TransferOut.Invdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlH = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate,'0' As Dramount," & " Sum(credit.gross) As Cramount FROM (credit INNER JOIN party ON credit.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Credit.Creditdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			sqlI = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(Debit.gross) As Dramount,'0' As Cramount FROM (Debit INNER JOIN party ON Debit.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Debit.Creditdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			' Money, voucher, journal and MJournal detail lines carry both sides, so these queries
			' sum dramount and cramount together. They inner-join district, while the gross-based
			' queries left-join it, but the WHERE filter on district number applies in both.
			SqlJ = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(moneydetail.dramount) AS Dramount, Sum(moneydetail.cramount) AS Cramount" & " FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno)" & " INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno)" & " ON moneydetail.pcode = party.pcode" & " Where [Money].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate"
			SqlK = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(Voucherdetail.dramount) AS Dramount, Sum(Voucherdetail.cramount) AS Cramount" & " FROM ([Voucher] INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno)" & " INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno)" & " ON Voucherdetail.pcode = party.pcode" & " Where [Voucher].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlL = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(Journaldetail.dramount) AS Dramount, Sum(Journaldetail.cramount) AS Cramount" & " FROM ([Journal] INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno)" & " INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno)" & " ON Journaldetail.pcode = party.pcode" & " Where [Journal].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlM = "SELECT '0' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(MJournaldetail.dramount) AS Dramount, Sum(MJournaldetail.cramount) AS Cramount" & " FROM ([MJournal] INNER JOIN MJournaldetail ON MJournal.mno = MJournaldetail.mno)" & " INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno)" & " ON MJournaldetail.pcode = party.pcode" & " Where [MJournal].Mdate < #" & p_Dt1 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			' The Type 1 queries repeat the same ten sources for dates from p_Dt1 to p_Dt2
			' inclusive; no Type 1 branch reads the party opening fields.
			SqlN = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " '0' As Dramount,Sum(purchase.gross) As Cramount FROM (purchase INNER JOIN party ON purchase.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlO = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " '0' As Dramount,Sum(Transferin.gross) As Cramount FROM (Transferin INNER JOIN party ON Transferin.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlP = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(sale.gross) As Dramount,'0' As Cramount FROM (sale INNER JOIN party ON sale.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlQ = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(TransferOut.gross) As Dramount,'0' As Cramount FROM (TransferOut INNER JOIN party ON TransferOut.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where TransferOut.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlR = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate,'0' As Dramount," & " Sum(credit.gross) As Cramount FROM (credit INNER JOIN party ON credit.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlS = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(Debit.gross) As Dramount,'0' As Cramount FROM (Debit INNER JOIN party ON Debit.pcode = party.pcode)" & " Left Join district On Party.Partydistrict = district.districtno" & " Where Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlT = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(moneydetail.dramount) AS Dramount, Sum(moneydetail.cramount) AS Cramount" & " FROM ([money] INNER JOIN moneydetail ON [money].mno = moneydetail.mno)" & " INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno)" & " ON moneydetail.pcode = party.pcode" & " Where [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlU = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(Voucherdetail.dramount) AS Dramount, Sum(Voucherdetail.cramount) AS Cramount" & " FROM ([Voucher] INNER JOIN Voucherdetail ON Voucher.mno = Voucherdetail.mno)" & " INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno)" & " ON Voucherdetail.pcode = party.pcode" & " Where [Voucher].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlV = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(Journaldetail.dramount) AS Dramount, Sum(Journaldetail.cramount) AS Cramount" & " FROM ([Journal] INNER JOIN Journaldetail ON Journal.mno = Journaldetail.mno)" & " INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno)" & " ON Journaldetail.pcode = party.pcode" & " Where [Journal].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			SqlW = "SELECT '1' As Type,district.districtname As Hqr, party.pname As Party, party.address1 As Add1," & " party.address2 As Add2, party.city As City, party.phone1 As Phone1, party.phone2 As Phone2," & " party.phone3 As Phone3,Party.contactperson As Cperson,Party.transport As transport,Format(Party.cdate,'" & "dd/MM/yy') As Cdate," & " Sum(MJournaldetail.dramount) AS Dramount, Sum(MJournaldetail.cramount) AS Cramount" & " FROM ([MJournal] INNER JOIN MJournaldetail ON MJournal.mno = MJournaldetail.mno)" & " INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno)" & " ON MJournaldetail.pcode = party.pcode" & " Where [MJournal].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And District.districtnO In (" & P_THQR & ") " & " GROUP BY district.districtname, party.pname, party.address1, party.address2, party.city," & " party.phone1, party.phone2, party.phone3,Party.contactperson,Party.transport,Party.cdate "
			' Twenty-one SELECTs are joined with UNION ALL, so identical rows from different
			' sources are all kept and summed. Every branch must keep the same column list in the
			' same order, because the union matches columns by position.
			SqlX = "" & SqlA & " UNION ALL " & SqlG & " UNION ALL " & SqlC & " UNION ALL " & SqlE & " UNION ALL " & SqlF & " UNION ALL " & SqlH & " UNION ALL " & sqlI & " UNION ALL " & SqlJ & " UNION ALL " & SqlK & " UNION ALL " & SqlL & " UNION ALL " & SqlM & " UNION ALL " & SqlN & " UNION ALL " & SqlO & " UNION ALL " & SqlP & " UNION ALL " & SqlQ & " UNION ALL " & SqlR & " UNION ALL " & SqlS & " UNION ALL " & SqlT & " UNION ALL " & SqlU & " UNION ALL " & SqlV & " UNION ALL " & SqlW & ""
			
			
			' Summary layout has six columns: head-quarter name, opening, debit, credit, closing
			' and percentage change. Alignment 7 right-aligns amounts and 1 left-aligns text.
			If Val(P_Rt1) = 1 Then
				.MSHFlexGrid1.Clear()
				' Only the header row exists, so the first row appended by the loop becomes row 1.
				.MSHFlexGrid1.Rows = 1
				.MSHFlexGrid1.set_Cols(6)
				.MSHFlexGrid1.set_TextMatrix(0, 0, "HEAD QTR NAME")
				.MSHFlexGrid1.set_ColWidth(0, 3000)
				.MSHFlexGrid1.set_ColAlignment(0, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 1, "OPENING AMT")
				.MSHFlexGrid1.set_ColWidth(1, 2200)
				.MSHFlexGrid1.set_ColAlignment(1, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 2, "DEBIT AMT")
				.MSHFlexGrid1.set_ColWidth(2, 2000)
				.MSHFlexGrid1.set_ColAlignment(2, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 3, "CREDIT AMT")
				.MSHFlexGrid1.set_ColWidth(3, 2000)
				.MSHFlexGrid1.set_ColAlignment(3, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 4, "CLOSING AMT")
				.MSHFlexGrid1.set_ColWidth(4, 2200)
				.MSHFlexGrid1.set_ColAlignment(4, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 5, "CL%(INC/DEC)")
				.MSHFlexGrid1.set_ColWidth(5, 1500)
				.MSHFlexGrid1.set_ColAlignment(5, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
				
			Else
				.MSHFlexGrid1.Clear()
				' Detail layout has fourteen columns, with name and contact fields around the
				' amount block in columns 7 to 10. Two rows are created so a blank row sits under
				' the header before the first head quarter.
				.MSHFlexGrid1.Rows = 2
				.MSHFlexGrid1.set_Cols(14)
				.MSHFlexGrid1.set_TextMatrix(0, 0, "HEAD QTR/PARTY NAME")
				.MSHFlexGrid1.set_ColWidth(0, 3500)
				.MSHFlexGrid1.set_ColAlignment(0, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 1, "ADDRESS1")
				.MSHFlexGrid1.set_ColWidth(1, 3000)
				.MSHFlexGrid1.set_ColAlignment(1, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 2, "ADDRESS2")
				.MSHFlexGrid1.set_ColWidth(2, 3000)
				.MSHFlexGrid1.set_ColAlignment(2, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 3, "CITY")
				.MSHFlexGrid1.set_ColWidth(3, 2000)
				.MSHFlexGrid1.set_ColAlignment(3, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 4, "PHONE1")
				.MSHFlexGrid1.set_ColWidth(4, 1500)
				.MSHFlexGrid1.set_ColAlignment(4, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 5, "PHONE2")
				.MSHFlexGrid1.set_ColWidth(5, 1500)
				.MSHFlexGrid1.set_ColAlignment(5, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 6, "PHONE3")
				.MSHFlexGrid1.set_ColWidth(6, 1500)
				.MSHFlexGrid1.set_ColAlignment(6, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 7, "OPENING AMT")
				.MSHFlexGrid1.set_ColWidth(7, 2200)
				.MSHFlexGrid1.set_ColAlignment(7, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 8, "DEBIT AMT")
				.MSHFlexGrid1.set_ColWidth(8, 2000)
				.MSHFlexGrid1.set_ColAlignment(8, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 9, "CREDIT AMT")
				.MSHFlexGrid1.set_ColWidth(9, 2000)
				.MSHFlexGrid1.set_ColAlignment(9, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(9, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 10, "CLOSING AMT")
				.MSHFlexGrid1.set_ColWidth(10, 2200)
				.MSHFlexGrid1.set_ColAlignment(10, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 11, "CONTACT PERSON")
				.MSHFlexGrid1.set_ColWidth(11, 3000)
				.MSHFlexGrid1.set_ColAlignment(11, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(11, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 12, "TRANSPORT")
				.MSHFlexGrid1.set_ColWidth(12, 3000)
				.MSHFlexGrid1.set_ColAlignment(12, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(12, 1)
				.MSHFlexGrid1.set_TextMatrix(0, 13, "CREATION DATE")
				.MSHFlexGrid1.set_ColWidth(13, 2000)
				.MSHFlexGrid1.set_ColAlignment(13, 1)
				.MSHFlexGrid1.set_ColAlignmentFixed(13, 1)
				
			End If
			
			' Every amount write below is offset from this column, so the same code fills columns
			' 7 to 10 in detail mode and 1 to 5 in summary mode.
			If Val(P_Rt1) = 2 Then
				CLRecCount = 7
			Else
				CLRecCount = 1
			End If
			
			' The control breaks below depend on sorting by Hqr, then Party, then Type: each head
			' quarter's rows, and within it each party's rows, arrive together, with Type 0 before
			' Type 1. A static cursor makes RecordCount return the real row count.
			RsData.Open("" & SqlX & " Order By Hqr,Party,Type", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			CRecCnt = RsData.RecordCount
			
			mpro = CRecCnt + 5
			mPercent = 1
			
			If CRecCnt > 0 Then
				
				' Each record adds its amounts to the party, head-quarter and grand sums, then
				' rewrites the current grid row with the sums so far. The last record of a group
				' therefore leaves that row holding the group's full totals.
				Do While RsData.EOF = False
					
					CHq = RsData.Fields("Hqr").Value
					' CLHq starts as Nothing, which late binding compares as an empty string, so
					' the first record opens a group unless its head-quarter name is empty.
					If CHq <> CLHq Then
						' A TOTAL row for the head quarter just finished is written only when it
						' had more than one party; with one party, that party's row already shows
						' the same figures.
						If CRecCnt1 > 1 Then
							' The TOTAL row is appended before the next heading row, so it sits
							' directly under the finished head quarter's parties.
							CCnt = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = CCnt + 1
							.MSHFlexGrid1.set_TextMatrix(CCnt, 0, "TOTAL")
							' The opening column nets the head quarter's Type 0 sums and shows a
							' positive figure, marked DR when debits are at least credits and CR
							' otherwise. For example, CDr 1500 and CCr 400 give 1100.00 DR, and
							' equal sums give 0.00 DR.
							If Val(CDr) >= Val(CCr) Then
								CCrSTot = Val(CDr) - Val(CCr)
								CTDrTot = Format(Val(CCrSTot), "########0.00") & " DR"
							Else
								CCrSTot = Val(CCr) - Val(CDr)
								CTDrTot = Format(Val(CCrSTot), "########0.00") & " CR"
							End If
							.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount, CTDrTot)
							' The period debit column takes CCurrAmt and the credit column takes
							' COpnAmt.
							.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 1, Format(Val(CCurrAmt), "########0.00"))
							.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 2, Format(Val(COpnAmt), "########0.00"))
							
							' Closing adds opening and period amounts on each side before netting.
							' For example, opening debits 1500 and credits 400 with period debit
							' 500 and credit 200 give 2000 against 600, shown as 1400.00 DR.
							CTDrTot1 = Val(CDr) + Val(CCurrAmt)
							CTDrTot1 = Format(Val(CTDrTot1), "########0.00")
							CTCrTot1 = Val(CCr) + Val(COpnAmt)
							CTCrTot1 = Format(Val(CTCrTot1), "########0.00")
							
							If Val(CTDrTot1) >= Val(CTCrTot1) Then
								CTDrTot2 = Val(CTDrTot1) - Val(CTCrTot1)
								CF_CTDrTot2 = Format(Val(CTDrTot2), "########0.00") & " DR"
							Else
								CTDrTot2 = Val(CTCrTot1) - Val(CTDrTot1)
								CF_CTDrTot2 = Format(Val(CTDrTot2), "########0.00") & " CR"
							End If
							.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 3, CF_CTDrTot2)
							
							'*************************************************************
							If Val(P_Rt1) = 1 Then
								' Same percentage rule as the per-row block further down, applied
								' to the head-quarter sums.
								CBalAmt1 = Val(CDr) - Val(CCr)
								CBalAmt2 = Val(CTDrTot1) - Val(CTCrTot1)
								
								CBalAmt3 = Val(CBalAmt2) - Val(CBalAmt1)
								CBalAmt4 = Val(CBalAmt1) - Val(CBalAmt2)
								
								If Val(CBalAmt3) > 0 Then
									If Val(CBalAmt1) <> 0 And Val(CBalAmt3) > 0 Then
										CBalPerc = (Val(CBalAmt3) / Val(CBalAmt1)) * 100
										If Val(CBalPerc) > 0 Then
											.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, Format(Val(CBalPerc), "########0.00"))
										Else
											CBalPerc = 0 - Val(CBalPerc)
											.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "{" & Format(Val(CBalPerc), "########0.00") & "}")
										End If
									Else
										.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "")
									End If
								Else
									If Val(CBalAmt4) > 0 Then
										If Val(CBalAmt1) <> 0 And Val(CBalAmt4) > 0 Then
											CBalPerc1 = (Val(CBalAmt4) / Val(CBalAmt1)) * 100
											If Val(CBalPerc1) > 0 Then
												.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "{" & Format(Val(CBalPerc1), "########0.00") & "}")
											Else
												CBalPerc1 = 0 - Val(CBalPerc1)
												.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, Format(Val(CBalPerc1), "########0.00"))
											End If
										Else
											.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "")
										End If
									End If
								End If
							End If
							'***************************************************************
						End If
						
						' Appends the new head quarter's heading row. In summary mode this same
						' row is rewritten with the head quarter's amounts; in detail mode party
						' rows follow below it.
						CCnt = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = CCnt + 1
						.MSHFlexGrid1.set_TextMatrix(CCnt, 0, RsData.Fields("HQR").Value)
						
						'**************************************
						If Val(P_Rt1) = 2 Then
							' Only detail mode moves the current row to the heading, so the yellow
							' back colour lands on that heading cell; summary mode colours column
							' 0 of whichever row is current.
							.MSHFlexGrid1.Row = CCnt
						End If
						
						.MSHFlexGrid1.Col = 0
						.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						
						' All head-quarter and row sums restart here. In summary mode this is the
						' only reset, so CCr1/CDr1 and CCr2/CDr2 accumulate across all parties of
						' the head quarter.
						CCr1 = 0
						CDr1 = 0
						CCr = 0
						CDr = 0
						CPartyName = ""
						CLPartyName = ""
						CRecCnt1 = 0
						
						SuppressCnt = SuppressCnt + 1
						CCr2 = 0
						CDr2 = 0
						COpnAmt = 0
						CCurrAmt = 0
					End If
					
					' Recorded after the break check, so the next record compares against this
					' one.
					CLHq = RsData.Fields("Hqr").Value
					
					
					If Val(P_Rt1) = 2 Then
						CPartyName = RsData.Fields("Party").Value
						' A party change appends a new row and restarts the party sums. CCnt now
						' points at the party row, so the amount and contact writes below go there
						' rather than to the heading.
						If CPartyName <> CLPartyName Then
							
							CCnt = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = CCnt + 1
							.MSHFlexGrid1.set_TextMatrix(CCnt, 0, RsData.Fields("Party").Value)
							
							CCr1 = 0
							CDr1 = 0
							' Counts parties in this head quarter for the TOTAL-row rule.
							CRecCnt1 = CRecCnt1 + 1
							
							CCr2 = 0
							CDr2 = 0
						End If
						CLPartyName = RsData.Fields("Party").Value
					End If
					
					' Null amounts, such as an empty opening field on a party, count as 0; other
					' values are turned into two-decimal text before being added.
					If Not IsDBNull(RsData.Fields("Cramount").Value) Then
						CRAmt = Format(Val(RsData.Fields("Cramount").Value), "########0.00")
					Else : CRAmt = 0
					End If
					
					If Not IsDBNull(RsData.Fields("Dramount").Value) Then
						CDRAmt = Format(Val(RsData.Fields("Dramount").Value), "########0.00")
					Else : CDRAmt = 0
					End If
					
					' Type arrives as the text '0' or '1', and late binding compares it with the
					' number numerically. Type 0 rows feed the opening sums at row, head-quarter
					' and grand level; Type 1 rows feed the period sums.
					If RsData.Fields("Type").Value = 0 Then
						CCr1 = Val(CCr1) + Val(CRAmt)
						' Each running sum is stored back as two-decimal text, so every later
						' addition starts from the rounded value.
						CCr1 = Format(Val(CCr1), "########0.00")
						
						CDr1 = Val(CDr1) + Val(CDRAmt)
						CDr1 = Format(Val(CDr1), "########0.00")
						
						CCr = Val(CCr) + Val(CRAmt)
						CCr = Format(Val(CCr), "########0.00")
						
						CDr = Val(CDr) + Val(CDRAmt)
						CDr = Format(Val(CDr), "########0.00")
						
						CGCrTot = Val(CGCrTot) + Val(CRAmt)
						CGCrTot = Format(Val(CGCrTot), "########0.00")
						
						CGDrTot = Val(CGDrTot) + Val(CDRAmt)
						CGDrTot = Format(Val(CGDrTot), "########0.00")
					Else
						If RsData.Fields("Type").Value = 1 Then
							CCr2 = Val(CCr2) + Val(CRAmt)
							CCr2 = Format(Val(CCr2), "########0.00")
							
							CDr2 = Val(CDr2) + Val(CDRAmt)
							CDr2 = Format(Val(CDr2), "########0.00")
							
							' COpnAmt and CTOpnAmt collect the period credit; CCurrAmt and
							' CTCurrAmt collect the period debit.
							COpnAmt = Val(COpnAmt) + Val(CRAmt)
							COpnAmt = Format(Val(COpnAmt), "########0.00")
							
							CCurrAmt = Val(CCurrAmt) + Val(CDRAmt)
							CCurrAmt = Format(Val(CCurrAmt), "########0.00")
							
							CTOpnAmt = Val(CTOpnAmt) + Val(CRAmt)
							CTOpnAmt = Format(Val(CTOpnAmt), "########0.00")
							
							CTCurrAmt = Val(CTCurrAmt) + Val(CDRAmt)
							CTCurrAmt = Format(Val(CTCurrAmt), "########0.00")
						End If
					End If
					
					
					If Val(P_Rt1) = 2 Then
						' Contact fields are copied onto the party row only when non-empty; every
						' record of the party rewrites them.
						If RsData.Fields("Add1").Value <> "" Then
							.MSHFlexGrid1.set_TextMatrix(CCnt, 1, RsData.Fields("Add1").Value)
						End If
						If RsData.Fields("Add2").Value <> "" Then
							.MSHFlexGrid1.set_TextMatrix(CCnt, 2, RsData.Fields("Add2").Value)
						End If
						If RsData.Fields("City").Value <> "" Then
							.MSHFlexGrid1.set_TextMatrix(CCnt, 3, RsData.Fields("City").Value)
						End If
						If RsData.Fields("Phone1").Value <> "" Then
							.MSHFlexGrid1.set_TextMatrix(CCnt, 4, RsData.Fields("Phone1").Value)
						End If
						If RsData.Fields("Phone2").Value <> "" Then
							.MSHFlexGrid1.set_TextMatrix(CCnt, 5, RsData.Fields("Phone2").Value)
						End If
						If RsData.Fields("Phone3").Value <> "" Then
							.MSHFlexGrid1.set_TextMatrix(CCnt, 6, RsData.Fields("Phone3").Value)
						End If
						If RsData.Fields("Cperson").Value <> "" Then
							.MSHFlexGrid1.set_TextMatrix(CCnt, 11, RsData.Fields("Cperson").Value)
						End If
						If RsData.Fields("Transport").Value <> "" Then
							.MSHFlexGrid1.set_TextMatrix(CCnt, 12, RsData.Fields("Transport").Value)
						End If
						' Cdate already comes from the query as dd/MM/yy text.
						If RsData.Fields("Cdate").Value <> "" Then
							.MSHFlexGrid1.set_TextMatrix(CCnt, 13, RsData.Fields("Cdate").Value)
						End If
					End If
					
					
					' The current row's opening cell nets CDr1 against CCr1 with the same DR/CR
					' rule as the TOTAL rows.
					If Val(CDr1) >= Val(CCr1) Then
						CCrSTot = Val(CDr1) - Val(CCr1)
						CTDrTot = Format(Val(CCrSTot), "########0.00") & " DR"
					Else
						CCrSTot = Val(CCr1) - Val(CDr1)
						CTDrTot = Format(Val(CCrSTot), "########0.00") & " CR"
					End If
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount, CTDrTot)
					' The debit and credit columns show the period sums CDr2 and CCr2.
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 1, Format(Val(CDr2), "########0.00"))
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 2, Format(Val(CCr2), "########0.00"))
					
					' For example, CDr1 300, CCr1 0, CDr2 100 and CCr2 250 give closing sides of
					' 400 and 250, shown as 150.00 DR.
					CTDrTot1 = Val(CDr1) + Val(CDr2)
					CTDrTot1 = Format(Val(CTDrTot1), "########0.00")
					CTCrTot1 = Val(CCr1) + Val(CCr2)
					CTCrTot1 = Format(Val(CTCrTot1), "########0.00")
					
					If Val(CTDrTot1) >= Val(CTCrTot1) Then
						CTDrTot2 = Val(CTDrTot1) - Val(CTCrTot1)
						CF_CTDrTot2 = Format(Val(CTDrTot2), "########0.00") & " DR"
					Else
						CTDrTot2 = Val(CTCrTot1) - Val(CTDrTot1)
						CF_CTDrTot2 = Format(Val(CTDrTot2), "########0.00") & " CR"
					End If
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 3, CF_CTDrTot2)
					
					'*************************************************************
					If Val(P_Rt1) = 1 Then
						' CBalAmt1 is the signed opening (debit minus credit) and CBalAmt2 the
						' signed closing. When closing exceeds opening, the change divided by the
						' opening, times 100, is shown; a negative ratio is shown without its sign
						' inside braces. For example, opening 1000 and closing 1300 give 30.00,
						' while opening -1000 and closing -700 give {30.00}.
						CBalAmt1 = Val(CDr1) - Val(CCr1)
						CBalAmt2 = Val(CTDrTot1) - Val(CTCrTot1)
						
						CBalAmt3 = Val(CBalAmt2) - Val(CBalAmt1)
						CBalAmt4 = Val(CBalAmt1) - Val(CBalAmt2)
						
						If Val(CBalAmt3) > 0 Then
							If Val(CBalAmt1) <> 0 And Val(CBalAmt3) > 0 Then
								CBalPerc = (Val(CBalAmt3) / Val(CBalAmt1)) * 100
								If Val(CBalPerc) > 0 Then
									.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, Format(Val(CBalPerc), "########0.00"))
								Else
									CBalPerc = 0 - Val(CBalPerc)
									.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "{" & Format(Val(CBalPerc), "########0.00") & "}")
								End If
							Else
								.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "")
							End If
						Else
							' When opening exceeds closing, the change is taken the other way and
							' braces go on a positive ratio. For example, opening 1000 and closing
							' 800 give {20.00}, while opening -1000 and closing -1200 give 20.00.
							' A zero opening writes a blank, and equal opening and closing write
							' nothing, leaving the cell as it was.
							If Val(CBalAmt4) > 0 Then
								If Val(CBalAmt1) <> 0 And Val(CBalAmt4) > 0 Then
									CBalPerc1 = (Val(CBalAmt4) / Val(CBalAmt1)) * 100
									If Val(CBalPerc1) > 0 Then
										.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "{" & Format(Val(CBalPerc1), "########0.00") & "}")
									Else
										CBalPerc1 = 0 - Val(CBalPerc1)
										.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, Format(Val(CBalPerc1), "########0.00"))
									End If
								Else
									.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "")
								End If
							End If
						End If
					End If
					'***************************************************************
					
					mProText = CHq
					' MoveNext must stay last in the loop so the break checks on the next pass
					' compare against this record's names.
					RsData.MoveNext()
				Loop 
				
				If Val(mRec) > 0 Then
					RsData.Close()
				End If
				
				' The last head quarter never reaches a break, so the same TOTAL block runs here
				' for it after the loop.
				If CRecCnt1 > 1 Then
					CCnt = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = CCnt + 1
					.MSHFlexGrid1.set_TextMatrix(CCnt, 0, "TOTAL")
					If Val(CDr) >= Val(CCr) Then
						CCrSTot = Val(CDr) - Val(CCr)
						CTDrTot = Format(Val(CCrSTot), "########0.00") & " DR"
					Else
						CCrSTot = Val(CCr) - Val(CDr)
						CTDrTot = Format(Val(CCrSTot), "########0.00") & " CR"
					End If
					
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount, CTDrTot)
					' As in the in-loop TOTAL row, CCurrAmt fills the debit column and COpnAmt the
					' credit column.
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 1, Format(Val(CCurrAmt), "########0.00"))
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 2, Format(Val(COpnAmt), "########0.00"))
					
					CTDrTot1 = Val(CDr) + Val(CCurrAmt)
					CTDrTot1 = Format(Val(CTDrTot1), "########0.00")
					CTCrTot1 = Val(CCr) + Val(COpnAmt)
					CTCrTot1 = Format(Val(CTCrTot1), "########0.00")
					
					If Val(CTDrTot1) >= Val(CTCrTot1) Then
						CTDrTot2 = Val(CTDrTot1) - Val(CTCrTot1)
						CF_CTDrTot2 = Format(Val(CTDrTot2), "########0.00") & " DR"
					Else
						CTDrTot2 = Val(CTCrTot1) - Val(CTDrTot1)
						CF_CTDrTot2 = Format(Val(CTDrTot2), "########0.00") & " CR"
					End If
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 3, CF_CTDrTot2)
					
					'*************************************************************
					If Val(P_Rt1) = 1 Then
						CBalAmt1 = Val(CDr) - Val(CCr)
						CBalAmt2 = Val(CTDrTot1) - Val(CTCrTot1)
						
						CBalAmt3 = Val(CBalAmt2) - Val(CBalAmt1)
						CBalAmt4 = Val(CBalAmt1) - Val(CBalAmt2)
						
						If Val(CBalAmt3) > 0 Then
							If Val(CBalAmt1) <> 0 And Val(CBalAmt3) > 0 Then
								CBalPerc = (Val(CBalAmt3) / Val(CBalAmt1)) * 100
								If Val(CBalPerc) > 0 Then
									.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, Format(Val(CBalPerc), "########0.00"))
								Else
									CBalPerc = 0 - Val(CBalPerc)
									.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "{" & Format(Val(CBalPerc), "########0.00") & "}")
								End If
							Else
								.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "")
							End If
						Else
							If Val(CBalAmt4) > 0 Then
								If Val(CBalAmt1) <> 0 And Val(CBalAmt4) > 0 Then
									CBalPerc1 = (Val(CBalAmt4) / Val(CBalAmt1)) * 100
									If Val(CBalPerc1) > 0 Then
										.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "{" & Format(Val(CBalPerc1), "########0.00") & "}")
									Else
										CBalPerc1 = 0 - Val(CBalPerc1)
										.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, Format(Val(CBalPerc1), "########0.00"))
									End If
								Else
									.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "")
								End If
							End If
						End If
					End If
					'***************************************************************
				End If
				
				If Val(mRec) > 0 Then
					RsData.Close()
				End If
				
				
				' A GRAND TOTAL row is added only when more than one head quarter was listed. A
				' blank spacer row comes first, then the total row built from the grand opening
				' sums and the all-head-quarter period sums.
				If SuppressCnt > 1 Then
					CCnt = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = CCnt + 1
					CCnt = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = CCnt + 1
					.MSHFlexGrid1.set_TextMatrix(CCnt, 0, "GRAND TOTAL")
					' For example, grand opening debits 5000 and credits 1200 show 3800.00 DR.
					If Val(CGDrTot) >= Val(CGCrTot) Then
						CCrSTot = Val(CGDrTot) - Val(CGCrTot)
						CTDrTot = Format(Val(CCrSTot), "########0.00") & " DR"
					Else
						CCrSTot = Val(CGCrTot) - Val(CGDrTot)
						CTDrTot = Format(Val(CCrSTot), "########0.00") & " CR"
					End If
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount, CTDrTot)
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 1, Format(Val(CTCurrAmt), "########0.00"))
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 2, Format(Val(CTOpnAmt), "########0.00"))
					
					' Continuing the example, period debit 900 and credit 700 give 5900 against
					' 1900, a closing of 4000.00 DR.
					CTDrTot1 = Val(CGDrTot) + Val(CTCurrAmt)
					CTDrTot1 = Format(Val(CTDrTot1), "########0.00")
					CTCrTot1 = Val(CGCrTot) + Val(CTOpnAmt)
					CTCrTot1 = Format(Val(CTCrTot1), "########0.00")
					
					If Val(CTDrTot1) >= Val(CTCrTot1) Then
						CTDrTot2 = Val(CTDrTot1) - Val(CTCrTot1)
						CF_CTDrTot2 = Format(Val(CTDrTot2), "########0.00") & " DR"
					Else
						CTDrTot2 = Val(CTCrTot1) - Val(CTDrTot1)
						CF_CTDrTot2 = Format(Val(CTDrTot2), "########0.00") & " CR"
					End If
					.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 3, CF_CTDrTot2)
					
					'*************************************************************
					If Val(P_Rt1) = 1 Then
						' Same percentage rule on the grand figures: opening 3800 and closing 4000
						' give a change of 200, and 200 / 3800 * 100 shows 5.26.
						CBalAmt1 = Val(CGDrTot) - Val(CGCrTot)
						CBalAmt2 = Val(CTDrTot1) - Val(CTCrTot1)
						
						CBalAmt3 = Val(CBalAmt2) - Val(CBalAmt1)
						CBalAmt4 = Val(CBalAmt1) - Val(CBalAmt2)
						
						If Val(CBalAmt3) > 0 Then
							If Val(CBalAmt1) <> 0 And Val(CBalAmt3) > 0 Then
								CBalPerc = (Val(CBalAmt3) / Val(CBalAmt1)) * 100
								If Val(CBalPerc) > 0 Then
									.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, Format(Val(CBalPerc), "########0.00"))
								Else
									CBalPerc = 0 - Val(CBalPerc)
									.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "{" & Format(Val(CBalPerc), "########0.00") & "}")
								End If
							Else
								.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "")
							End If
						Else
							If Val(CBalAmt4) > 0 Then
								If Val(CBalAmt1) <> 0 And Val(CBalAmt4) > 0 Then
									CBalPerc1 = (Val(CBalAmt4) / Val(CBalAmt1)) * 100
									If Val(CBalPerc1) > 0 Then
										.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "{" & Format(Val(CBalPerc1), "########0.00") & "}")
									Else
										CBalPerc1 = 0 - Val(CBalPerc1)
										.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, Format(Val(CBalPerc1), "########0.00"))
									End If
								Else
									.MSHFlexGrid1.set_TextMatrix(CCnt, CLRecCount + 4, "")
								End If
							End If
						End If
					End If
					'***************************************************************
				End If
				
				If Val(mRec) > 0 Then
					RsData.Close()
				End If
			End If
			
			' Closes the recordset whether or not it held rows.
			RsData.Close()
			' A trailing row guarantees at least one row below the header even when nothing was
			' found, so FixedRows = 1 and Row = 1 refer to an existing row.
			.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
			.MSHFlexGrid1.FixedRows = 1
			.MSHFlexGrid1.Row = 1
			.MSHFlexGrid1.Col = 0
			
			If Val(P_Rt1) = 1 Then
				' The caption and Label3 show the period from cdt1 and cdt2 in dd/MM/yy, but the
				' query filters on p_Dt1 and p_Dt2, so both pairs must describe the same range for
				' the caption to match the data.
				.Text = "Head Qtr Outstandings SuMMary"
				.Label3.Text = "Head Qtr Outstandings SuMMary From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			End If
			If Val(P_Rt1) = 2 Then
				.Text = "Head Qtr Outstandings Detail"
				.Label3.Text = "Head Qtr Outstandings Detail From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			End If
			
			' LetterFormat 0 shows the form; any other value builds the grid but keeps the form
			' hidden.
			If LetterFormat = 0 Then
				myform.Show()
			Else
				myform.Hide()
			End If
			
			' The connection opened at the start is closed only if it actually reached the open
			' state.
			If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
				cn.Close()
			End If
		End With
		
	End Sub
	
End Class
