' Fills a form's flex grid with every party account, one row per record in party-code order,
' followed by a highlighted count row. The single method opens its own ADO connection and reads
' the two tax-column captions from the parameter table. It then sets up seventeen headed columns
' and walks a static recordset of parties joined to district and sales-executive names. A progress
' window opened on the first record is polled on every later one and can end the run early, which
' skips the total row and the user-log entry. The date arguments only feed captions, because the
' party query has no date filter.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class ReportEssReport2Net
	
    ''' <summary>
    ''' myform is late bound under Option Strict Off, so it must expose Text, Show, Hide, Label3 and
    ''' MSHFlexGrid1. The arguments p_Dt1, p_Dt2, RptMenuPath and RptLegend are not read here.
    ''' </summary>
    Public Sub PartyList(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As Object)

        ' Any runtime error is skipped and execution continues with the next statement, so a
        ' failed open or a missing field leaves cells or headers unset rather than stopping the
        ' report.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog


        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim procid As Integer
        Dim k As Integer
        ' Header captions occupy xa(1) to xa(17), and the other slots stay unused.
        Dim xa(0 To 27) As String
        Dim Sts As Double
        Dim sq, xp, msg As String
        Dim TotCount As Long
        Dim it As New ADODB.Recordset
        Dim RsAtds As New ADODB.Recordset
        ' A zero letterformat shows the form, and any other value fills the grid while the form
        ' stays hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Account Master All Listing ||"
        myform.Label3.Text = "Account Master All From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

        ' k counts captions from 1 and ends at 17 after the sales-executive caption, matching the
        ' grid's column count.
        k = 1
        xa(k) = "PCODE"
        k = k + 1
        xa(k) = "A/c Group List"
        k = k + 1
        xa(k) = "ADDRESS"
        k = k + 1
        xa(k) = "CITY"
        k = k + 1
        xa(k) = "STATE"
        k = k + 1
        xa(k) = "CONTACT PERSON"
        k = k + 1
        xa(k) = "PHONE"
        k = k + 1
        xa(k) = "FAX"
        k = k + 1
        xa(k) = "E-MAIL"
        k = k + 1
        xa(k) = "TRANSPORT"
        k = k + 1
        xa(k) = "DL NO"
        k = k + 1

        sq = "select localtaxname,centraltaxname from parameter"
        it = Nothing
        it = New ADODB.Recordset
        it.Open(sq, cn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Both tax captions come from the first parameter row and land in xa(12) and xa(13), which
        ' head the bstno and cstno data columns.
        xa(k) = it.Fields("LocalTaxName").Value
        k = k + 1
        xa(k) = it.Fields("CentralTaxName").Value
        k = k + 1

        If Not IsNothing(it) Then
            If it.State = 1 Then it.Close()
            it = Nothing
        End If
        xa(k) = "CREDIT LIMIT"
        k = k + 1
        xa(k) = "CREDIT DAYS"
        k = k + 1
        xa(k) = "HQtr"
        k = k + 1


        xa(k) = "SALES EXEC(LIFE)"

        myform.MSHFlexGrid1.set_Cols(17)
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.fixedRows = 1

        ' Caption xa(Sts + 1) goes to column Sts, so with k = 17 the loop fills header columns 0
        ' to 16.
        For Sts = 0 To k - 1


            myform.MSHFlexGrid1.set_TextMatrix(0, Sts, xa(Sts + 1))

        Next Sts



        ' k is reused as a column index from 0 to 16. In the flex grid's alignment settings, 1 is
        ' left-centre and 7 is right-centre, and the fixed header row gets the same alignment as
        ' the body.
        k = 0
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 1000)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 3000)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 3000)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 2000)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 2000)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 2000)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)

        ' Columns 13 to 15, which hold credit limit, credit days and district, are right-aligned.
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)
        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColWidth(k, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(k, 7)

        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 7)
        myform.MSHFlexGrid1.set_ColWidth(k, 1200)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 7)

        k = k + 1
        myform.MSHFlexGrid1.set_ColAlignment(k, 1)
        myform.MSHFlexGrid1.set_ColWidth(k, 2200)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(k, 1)

        ' Left joins keep parties that have no district or sales executive, and their null
        ' districtname or msrname leaves that cell blank.
        sq = "select party.pcode, party.pname,party.address1,party.address2,party.city,party.state,party.contactperson,party.phone1,party.phone2,party.phone3,party.faxno,party.email,party.transport,party.dlno,party.bstno,party.cstno,party.creditlimit,party.creditdays,district.districtname,msr.msrname from (party left join district on party.partydistrict = district.districtno) left join msr on msr.msrno=party.msrno order by party.pcode"

        RsAtds = Nothing
        RsAtds = New ADODB.Recordset

        ' A static cursor supplies a real RecordCount and AbsolutePosition, and the progress logic
        ' relies on both.
        RsAtds.Open(sq, cn, ADODB.CursorTypeEnum.adOpenStatic)

        If RsAtds.RecordCount > 0 Then RsAtds.MoveFirst()

        Dim SNo As Integer
        Dim SNo_L As Long
        ' k is now the grid row being written, starting just below the single fixed header row.
        k = 1
        TotCount = RsAtds.RecordCount
        Do While RsAtds.EOF = False
            SNo = RsAtds.AbsolutePosition
            SNo_L = SNo
            xp = " List Of All Account Master From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            ' The first record opens the progress window, and each later record polls it. A True
            ' result closes the recordset, the progress window and the connection, then leaves
            ' with the grid partly filled.
            If VB.Val(SNo_L) = 1 Then
                procid = pmsSetProcess("Please Wait !!! Preparing Report.....", xp)
            Else
                If pmsProcessStatus(procid, "") Then
                    RsAtds.Close()
                    Call pmsCloseProcess(procid)
                    cn.Close()
                    Exit Sub
                End If
            End If
            msg = "Gathering Information....."
            myform.MSHFlexGrid1.set_TextMatrix(k, 0, RsAtds.Fields("pcode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(k, 1, RsAtds.Fields("pname").Value)
            If Not IsDBNull(RsAtds.Fields("address1").Value) Then
                ' Each non-empty address part gets a trailing comma, so '12 Main St' and '' give
                ' '12 Main St,'. The IsDBNull test is applied to a ToString result, so the
                ' empty-string test does the filtering.
                myform.MSHFlexGrid1.set_TextMatrix(k, 2, VB.IIf(IsDBNull(RsAtds.Fields("address1").Value.ToString) Or RsAtds.Fields("address1").Value.ToString = "", "", RsAtds.Fields("address1").Value.ToString & ",") & VB.IIf(IsDBNull(RsAtds.Fields("address2").Value.ToString) Or RsAtds.Fields("address2").Value.ToString = "", "", RsAtds.Fields("address2").Value.ToString & ","))
            End If
            If Not IsDBNull(RsAtds.Fields("city").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 3, RsAtds.Fields("city").Value)
            End If
            If Not IsDBNull(RsAtds.Fields("state").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 4, RsAtds.Fields("state").Value)
            End If
            If Not IsDBNull(RsAtds.Fields("contactperson").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 5, RsAtds.Fields("contactperson").Value)
            End If
            ' Phones are joined the same way, but phone3 gets no comma. For example, '111', '',
            ' '333' gives '111,333', while '111', '222', '' gives '111,222,'.
            myform.MSHFlexGrid1.set_TextMatrix(k, 6, VB.IIf(IsDBNull(RsAtds.Fields("phone1").Value.ToString) Or RsAtds.Fields("phone1").Value.ToString = "", "", RsAtds.Fields("phone1").Value.ToString & ",") & VB.IIf(IsDBNull(RsAtds.Fields("phone2").Value.ToString) Or RsAtds.Fields("phone2").Value.ToString = "", "", RsAtds.Fields("phone2").Value.ToString & ",") & VB.IIf(IsDBNull(RsAtds.Fields("phone3").Value.ToString) Or RsAtds.Fields("phone3").Value.ToString = "", "", RsAtds.Fields("phone3").Value.ToString))
            If Not IsDBNull(RsAtds.Fields("faxno").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 7, RsAtds.Fields("faxno").Value)
            End If
            If Not IsDBNull(RsAtds.Fields("email").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 8, RsAtds.Fields("email").Value)
            End If
            If Not IsDBNull(RsAtds.Fields("transport").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 9, RsAtds.Fields("transport").Value)
            End If
            If Not IsDBNull(RsAtds.Fields("dlno").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 10, RsAtds.Fields("dlno").Value)
            End If
            If Not IsDBNull(RsAtds.Fields("bstno").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 11, RsAtds.Fields("bstno").Value)
            End If
            If Not IsDBNull(RsAtds.Fields("cstno").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 12, RsAtds.Fields("cstno").Value)
            End If
            ' The format gives at least one integer digit and two decimals, so 1500 becomes
            ' 1500.00 and 0 becomes 0.00.
            myform.MSHFlexGrid1.set_TextMatrix(k, 13, VB.Format(RsAtds.Fields("creditlimit").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(k, 14, RsAtds.Fields("creditdays").Value)
            If Not IsDBNull(RsAtds.Fields("districtname").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 15, RsAtds.Fields("districtname").Value)
            End If
            If Not IsDBNull(RsAtds.Fields("msrname").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(k, 16, RsAtds.Fields("msrname").Value)
            End If
            ' Adding one row per record keeps an empty row ahead of k, so with n records Rows ends
            ' at n + 3.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            k = k + 1
            RsAtds.MoveNext()
        Loop


        If Not IsNothing(RsAtds) Then
            If RsAtds.State = 1 Then RsAtds.Close()
            RsAtds = Nothing
        End If

        ' With n = 5, Rows goes 8, then 7, then 8, and k becomes 5. TOTAL : 5 therefore lands on
        ' row 7, the last row, with row 6 left blank as a spacer. With no records the total reads
        ' 0 on row 2.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows - 1

        k = k - 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(k + 2, 1, "TOTAL : " & LTrim(RTrim(Str(k))))
        ' Selecting the cell through Row and Col makes CellBackColor and CellFontBold apply only
        ' to the total caption.
        myform.MSHFlexGrid1.Row = k + 2
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        ' A further empty row follows the total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        k = k + 1


        Call pmsCloseProcess(procid)

        ' The log entry stores the form title and at most the first 200 characters of the caption.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        cn.Close()

        RsAtds = Nothing
        it = Nothing
        ' Forces a garbage collection once the recordset references have been dropped.
        GC.Collect()

    End Sub


End Class
