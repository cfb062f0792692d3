Imports ADODB

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a query of distinct company-order numbers (sno) in a date range that have bill
    ''' details. It passes the query to Sk_ModCusparty.Sk_LoadCusparty, then reads the rows ticked
    ''' on that form's grid and refills table Temp with the matching invoice numbers.
    ''' P_Salespersonno is pasted unquoted into an IN list, so the caller supplies a ready comma
    ''' list: codes when P_CrtType is 0, quoted party names otherwise. Returns the selected snos as
    ''' a comma list.
    ''' </summary>
    Public Function Sk_SalesmanBillsToTempDAO(ByVal P_Salespersonno As Object, ByVal P_Date1 As String, ByVal P_Date2 As String, ByVal conn As ADODB.Connection, Optional ByVal P_CrtType As Long = 0) As Object
        ' With On Error Resume Next a failing statement does not stop the function; execution goes
        ' on with the next line.
        On Error Resume Next
        Dim ERRDES As New clsPmsErrorLog

        Dim SqlStr As String

        Dim SD1, sd2 As String
        ' The bounds go into # # date literals, which Jet reads month first, so both are formatted
        ' MM/dd/yyyy. The escaped slash keeps a literal "/" whatever the locale's date separator
        ' is.
        SD1 = Format(P_Date1, "MM\/dd\/yyyy")
        sd2 = Format(P_Date2, "MM\/dd\/yyyy")
        ' A blank salesperson list drops that filter and lists every order in the range. A
        ' non-zero P_CrtType joins Party so that names can be matched instead of codes.
        If LTrim(RTrim(P_Salespersonno)) <> "" Then
            If P_CrtType = 0 Then
                SqlStr = "SELECT Distinct companyorder.sno As Sno FROM companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno Where CompanyOrder.salespersonno In (" & P_Salespersonno & ") And companyorder.date Between #" & SD1 & "# And #" & sd2 & "# Order BY companyorder.sno"
            Else
                SqlStr = "SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On CompanyOrder.salespersonno = Party.Pcode Where Party.Pname In (" & P_Salespersonno & ") And companyorder.date Between #" & SD1 & "# And #" & sd2 & "# Order BY companyorder.sno"
            End If
        Else
            SqlStr = "SELECT Distinct companyorder.sno As Sno FROM companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno Where companyorder.date Between #" & SD1 & "# And #" & sd2 & "# Order BY companyorder.sno"
        End If

        Dim J As Object
        Dim SrNo As String
        Dim Temp As String = ""

        Dim Flag As Integer
        Dim BillFlag As Integer
        Dim KeyField, S1 As String

        If IsNothing(Temp) Then
            Exit Function
        End If

        KeyField = "SNO"
        S1 = "800"
        SrNo = "1"
        ' The sno query goes to the selection form with key field "SNO". The lines below read that
        ' form's reject checkbox and grid directly, so their state must still be available after
        ' this call returns.
        Sk_ModCusparty.Sk_LoadCusparty(SqlStr, 0, KeyField, S1, SrNo, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Leaving here, or at the one-row check below, returns Nothing and leaves table Temp
        ' untouched and conn open.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If

        ' Row 0 is the header, so a grid of one row has nothing to choose.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
        Flag = 0
        Temp = ""

        For J = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 1)) = 1 Then
                Flag = 5
                Exit For
            End If
        Next J

        ' A row counts as chosen when column 1 reads 1, and its column 3 holds the sno. Ticking
        ' snos 12 and 15 gives Temp = "12,15", which is pasted into the IN lists of the inserts
        ' below.
        For J = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 1)) = 1 Then
                If Temp = "" Then
                    Temp = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 3)
                Else
                    Temp = Temp & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 3)
                End If
                BillFlag = 1
            End If
        Next J


        '''''''''''''''''''Deleting Previous Records

        conn.Execute("Delete * From Temp")


        ''''''''''appending selected sales bills to temp'''''''''''''


        conn.Execute("INSERT INTO temp ( dstring,dlong ) SELECT DISTINCT Sale.invno,1 FROM Sale INNER JOIN CompanyOrderbilldetails ON Sale.invno = CompanyOrderbilldetails.Invno Where CompanyOrderbilldetails.Sno In (" & Temp & ") And CompanyOrderbilldetails.Type = 'SALE' Order By Sale.Invno")
        ' Temp was emptied, then sale invoices linked through CompanyOrderbilldetails rows of type
        ' SALE were stored with dlong 1. This statement adds transfer-outs linked as TOUT with
        ' dlong 2, so readers of Temp can tell the two kinds apart.
        conn.Execute("INSERT INTO temp ( dstring,dlong ) SELECT DISTINCT Transferout.invno,2 FROM Transferout INNER JOIN CompanyOrderbilldetails ON Transferout.invno = CompanyOrderbilldetails.Invno Where CompanyOrderbilldetails.Sno In (" & Temp & ") And CompanyOrderbilldetails.Type = 'TOUT' Order By Transferout.Invno")

        ' Only the normal path closes conn, so a caller cannot keep using that connection after a
        ' completed selection.
        Sk_SalesmanBillsToTempDAO = Temp
        conn.Close()
    End Function

    ''' <summary>
    ''' Turns the codes in column 2 of a grid into compact text. Rows whose column 1 reads 1 are
    ''' used; if no row is ticked, every data row is used. With P_RTYPE 0, runs sharing a prefix
    ''' with consecutive numeric tails collapse to "first To last", joined by commas. Any other
    ''' P_RTYPE returns the first and last used codes as "first To last", or a single code when they
    ''' are equal.
    ''' </summary>
    Public Function Sk_ListItemsAsString(ByVal P_lst As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, Optional ByVal P_RTYPE As Long = 0) As Object
        ''P_RTYPE-0:MultiPleSEleCTION,1:RangeSelection
        On Error Resume Next
        Dim ERRDES As New clsPmsErrorLog

        Dim j As Object
        Dim L As String

        Dim TmpStr As String

        Dim TmpVal As Object
        Dim NextVal As Object
        Dim Tmp1 As Integer
        Dim TmpLen As Integer
        Dim StartCode, CodeName, TmpCodeName, EndCode, TmpCode As String
        Dim codeStrtSlNo As Integer
        Dim FullCodeList As String

        ''initialize
        Tmp1 = 0

        ' Tmp1 becomes 5 when any row is ticked; in the next loop Tmp1 = 0 means every row is
        ' taken.
        For j = 1 To P_lst.Rows - 1
            If Val(P_lst.TextMatrix(j, 1)) = 1 Then
                Tmp1 = 5
                Exit For
            End If
        Next j

        For j = 1 To P_lst.Rows - 1
            If Tmp1 = 0 Or Val(P_lst.TextMatrix(j, 1)) = 1 Then

                If StartCode = "" Then StartCode = P_lst.TextMatrix(j, 2)

                ' Splitting a code into prefix and numeric tail: "AB10" becomes "AB101", reversed
                ' "101BA", and Val gives 101 (3 digits). The prefix is Left("AB101", 2) = "AB",
                ' and reversing 101 and dropping the appended digit gives "10". The extra "1"
                ' keeps trailing zeros that Val would drop from "01BA".
                If IsNumeric(P_lst.TextMatrix(j, 2)) = False Then
                    L = P_lst.TextMatrix(j, 2) & "1"
                    TmpVal = StrReverse(L)
                    TmpVal = Val(TmpVal)
                    TmpLen = Len(CStr(TmpVal))
                    TmpCodeName = Left(L, Len(L) - TmpLen)
                    TmpVal = StrReverse(TmpVal)
                    TmpVal = Left(TmpVal, TmpLen - 1)
                Else
                    ' Purely numeric codes have an empty prefix and use the whole code as the
                    ' number.
                    TmpCodeName = ""
                    TmpVal = P_lst.TextMatrix(j, 2)
                End If

                ' A new prefix closes the open run. codeStrtSlNo counts the runs started, so
                ' nothing is appended at the first row.
                If TmpCodeName <> TmpCode Then
                    If codeStrtSlNo > 0 Then
                        If FullCodeList = "" Then
                            FullCodeList = CodeName
                        Else
                            FullCodeList = FullCodeList & "," & CodeName
                        End If
                    End If
                    CodeName = P_lst.TextMatrix(j, 2)
                    NextVal = TmpVal + 1
                    TmpStr = P_lst.TextMatrix(j, 2)
                    codeStrtSlNo = codeStrtSlNo + 1
                Else

                    ' The first row reaches this branch when its prefix is empty, because TmpCode
                    ' starts as Nothing, which compares equal to "".
                    If codeStrtSlNo = 0 Then
                        CodeName = P_lst.TextMatrix(j, 2)
                        NextVal = TmpVal + 1
                        TmpStr = P_lst.TextMatrix(j, 2)
                        codeStrtSlNo = codeStrtSlNo + 1
                    Else
                        ' Example: AB1, AB2, AB3, AB5, CD7 gives "AB1 To AB3,AB5,CD7". AB2 and AB3
                        ' match NextVal and extend the run, AB5 breaks it, and CD7 changes the
                        ' prefix.
                        If Val(TmpVal) = Val(NextVal) Then
                            CodeName = TmpStr & " To " & P_lst.TextMatrix(j, 2)
                            NextVal = TmpVal + 1
                        Else
                            If FullCodeList = "" Then
                                FullCodeList = CodeName
                            Else
                                FullCodeList = FullCodeList & "," & CodeName
                            End If

                            CodeName = P_lst.TextMatrix(j, 2)
                            NextVal = TmpVal + 1
                            TmpStr = P_lst.TextMatrix(j, 2)
                        End If
                    End If
                End If
                TmpCode = TmpCodeName
                EndCode = P_lst.TextMatrix(j, 2)
            End If
        Next j
        ' The last open run is appended only here, after the loop.
        If CodeName <> "" Then
            If FullCodeList = "" Then
                FullCodeList = CodeName
            Else
                FullCodeList = FullCodeList & "," & CodeName
            End If
        End If

        ' In range mode StartCode and EndCode are the first and last used codes in grid order, not
        ' the smallest and largest.
        If P_RTYPE = 0 Then
            Return FullCodeList
        Else
            If StartCode = EndCode Then
                Return StartCode
            Else
                Return StartCode & " To " & EndCode
            End If
        End If

    End Function


End Class
