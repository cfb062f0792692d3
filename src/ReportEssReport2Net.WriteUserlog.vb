' Records user actions in a USERLOG table of an Access database, and totals how many cases and
' loose units a voucher's products come to. WriteUserlog derives a separate user-log database from
' the main connection string, opens its own OleDb connection and inserts one parameterised row.
' WriteUserlog_g16092019 writes a similar row through the class-level G_con with an ADODB
' recordset. RG_ReturnNoCase picks a detail table from the voucher prefix, sums quantity plus free
' quantity per product, passes each sum through CaseConv and adds the parts into a "cases-units"
' string.
Imports ADODB
Imports System.Data.SqlClient
Imports NorneNor.OleDb
Partial Public Class ReportEssReport2Net

    Function WriteUserlog(ByVal StrRectype As Object, ByVal StrRecno As Object, Optional ByVal constr As String = "", Optional ByVal LoginOperator As String = "")
        Dim GCONN As New OleDb.OleDbConnection
        Dim gcmd1 As New OleDbCommand

        Try
            Dim login_counterno As String = My.Computer.Name

            Dim sql1 As String

            ' The whole connection string is lowercased before the path is rewritten. For
            ' "…\app\pmsmain.accdb", the split leaves "…\app\pmsmain", so fileonly is "pmsmain"
            ' and userlogfile is "pmsurmain.accdb". The replace then points the string at
            ' "\pmsurmain.accdb". If the string holds no ".accdb", the replace matches nothing and
            ' the original string is used.
            Dim filpathex As String = constr.ToLower
            Dim newfilepath As String()
            newfilepath = Split(filpathex, ".accdb")
            Dim fileonly As String = newfilepath(0).Substring(newfilepath(0).LastIndexOf("\") + 1)
            Dim userlogfile As String = "pmsur" + fileonly.Replace("pms", "").ToString + ".accdb"
            filpathex = filpathex.Replace("\" + fileonly + ".accdb", "\" + userlogfile)

            GCONN.ConnectionString = filpathex
            GCONN.Open()

            Dim cusername As String
            cusername = ""
            ' A blank operator is logged as "NA".
            If LoginOperator.Trim = "" Then LoginOperator = "NA"

            ' Date and time are built into the SQL as Access # literals from the local clock, not
            ' passed as parameters. OleDb placeholders are positional, so the AddWithValue calls
            ' below must stay in the order Username, Rtype, Recno, Cname, ValueText.
            sql1 = "INSERT INTO USERLOG(Username , Udate , Utime , Rtype , Recno, Cname,ValueText)" _
                  & "VALUES(?,#" & Format(Date.Now, "MM\/dd\/yyyy") & "#,#" & Format(Date.Now, "hh:mm:ss tt") & "#,?,?,?,?)"

            Dim execount As Integer = 0

            gcmd1 = New OleDb.OleDbCommand(sql1, GCONN)
            gcmd1.Parameters.AddWithValue("?", LoginOperator)
            ' Concatenating with "" turns Nothing into an empty string and any other object into
            ' its text.
            gcmd1.Parameters.AddWithValue("?", "" & StrRectype)
            gcmd1.Parameters.AddWithValue("?", "" & StrRecno)
            ' Cname receives the machine name and ValueText the empty cusername.
            gcmd1.Parameters.AddWithValue("?", login_counterno)
            gcmd1.Parameters.AddWithValue("?", cusername)
            ' ExecuteNonQuery gives the number of rows inserted, and that count is returned to the
            ' caller.
            execount = gcmd1.ExecuteNonQuery

            gcmd1.Dispose()
            GCONN.Close()
            Return execount

        Catch ex As Exception
            ' Any failure while deriving the path, opening the connection or inserting returns 0,
            ' the same value as an insert that changed no rows.
            gcmd1.Dispose()
            If GCONN.State = ConnectionState.Open Then GCONN.Close()
            Return 0
        End Try


    End Function
    ''' <summary>
    ''' On Error Resume Next lets a failing step be skipped silently. LoginOperator here is the one
    ''' visible at class level, because this method has no such parameter. The date is written as
    ''' dd/MM/yyyy text, unlike the MM/dd literal above.
    ''' </summary>
    Function WriteUserlog_g16092019(ByVal StrRectype, ByVal StrRecno)

        On Error Resume Next

        Dim RecUL As New ADODB.Recordset

        ' Cursor type 3 is adOpenStatic and lock type -1 is adLockUnspecified. Field indexes 0 to
        ' 4 follow the column order of this SELECT.
        RecUL.Open("Select Username , Udate , Utime , Rtype , Recno From Userlog", G_con, 3, -1)
        RecUL.AddNew()
        RecUL.Fields(0).Value = LoginOperator
        RecUL.Fields(1).Value = Format(Now(), "dd/MM/yyyy")
        RecUL.Fields(2).Value = Format(Now(), "hh:mm:ss tt")
        RecUL.Fields(3).Value = StrRectype
        RecUL.Fields(4).Value = StrRecno
        RecUL.Update()
        RecUL.Close()

    End Function

    ''' <summary>
    ''' invno is expected as "PREFIX-number": the three-letter prefix chooses the detail table and
    ''' the text after the first hyphen is the key.
    ''' </summary>
    Function RG_ReturnNoCase(ByVal invno As String, ByVal constring As String)
        On Error Resume Next
        Dim oErrorLog As New clsPmsErrorLog
        Dim GCONN As New ADODB.Connection
        GCONN.Open(constring)

        Dim Rs As New ADODB.Recordset
        Dim SQL As String = ""
        Dim sqlvt As String = ""
        Dim arr() As String = Split(invno, "-")
        ' Single quotes are doubled so the key can sit inside a SQL string literal.
        Dim type As String = LTrim(RTrim(arr(1))).Replace("'", "''")
        Dim cases As Double
        Dim sqty As Double
        Dim i As Integer
        If Left(invno, 3) = "SAL" Then
            sqlvt = "select product.pname,product.noofcase,sum(saledetail.quantity+iif(isnull(saledetail.freequantity),0,saledetail.freequantity)) as qty from saledetail left join product on saledetail.pno1=product.pno1 where saledetail.invno='" & type & "' group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "PUR" Then
            sqlvt = "select product.pname,product.noofcase,sum(purchasedetail.qtybilled+iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree)) as qty from purchasedetail left join product on purchasedetail.pno1=product.pno1 where purchasedetail.sno='" & type & "' group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "PAC" Then
            sqlvt = "select product.pname,product.noofcase,sum(packdetail.quantity+iif(isnull(packdetail.freequantity),0,packdetail.freequantity)) as qty from packdetail left join product on packdetail.pno1=product.pno1 where packdetail.invno='" & type & "' group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "SMP" Then
            sqlvt = "select product.pname,product.noofcase,sum(sampledetail.quantity+iif(isnull(sampledetail.freequantity),0,sampledetail.freequantity)) as qty from sampledetail left join product on sampledetail.pno1=product.pno1 where sampledetail.invno='" & type & "' group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "TOU" Then
            sqlvt = "select product.pname,product.noofcase,sum(transferoutdetail.quantity+iif(isnull(transferoutdetail.freequantity),0,transferoutdetail.freequantity)) as qty from transferoutdetail left join product on transferoutdetail.pno1=product.pno1 where transferoutdetail.invno='" & type & "' group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "TIN" Then
            sqlvt = "select product.pname,product.noofcase,sum(transferindetail.qtybilled+iif(isnull(transferindetail.qtyfree),0,transferindetail.qtyfree)) as qty from transferindetail left join product on transferindetail.pno1=product.pno1 where transferindetail.sno='" & type & "' group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "CDT" Then
            sqlvt = "select product.pname,product.noofcase,sum(creditdetail.quantity+iif(isnull(creditdetail.quantityfree),0,creditdetail.quantityfree)) as qty from creditdetail left join product on creditdetail.pno1=product.pno1 where creditdetail.creditno='" & type & "' group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "DBT" Then
            sqlvt = "select product.pname,product.noofcase,sum(debitdetail.quantity+iif(isnull(debitdetail.quantityfree),0,debitdetail.quantityfree)) as qty from debitdetail left join product on debitdetail.pno1=product.pno1 where debitdetail.creditno='" & type & "' group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "CHL" Then
            sqlvt = "select product.pname,product.noofcase,sum(challandetail.qtybilled+iif(isnull(challandetail.qtyfree),0,challandetail.qtyfree)) as qty from challandetail left join product on challandetail.pno1=product.pno1 where challandetail.sno='" & type & "' group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "ROU" Then
            ' ROU and RIN compare the key numerically, so Val turns "12A" into 12 and unquoted
            ' text into 0.
            sqlvt = "select product.pname,product.noofcase,sum(replaceoutdetail.quantity+iif(isnull(replaceoutdetail.freequantity),0,replaceoutdetail.freequantity)) as qty from replaceoutdetail left join product on replaceoutdetail.pno1=product.pno1 where replaceoutdetail.invno=" & Val(type) & " group by product.pname,product.noofcase"
        ElseIf Left(invno, 3) = "RIN" Then
            sqlvt = "select product.pname,product.noofcase,sum(replaceindetail.quantity+iif(isnull(replaceindetail.quantityfree),0,replaceindetail.quantityfree)) as qty from replaceindetail left join product on replaceindetail.pno1=product.pno1 where replaceindetail.creditno=" & Val(type) & " group by product.pname,product.noofcase"
        End If
        ' An unrecognised prefix closes the connection and returns Nothing instead of a
        ' "cases-units" string.
        If sqlvt = "" Then
            If GCONN.State = ADODB.ObjectStateEnum.adStateOpen Then
                GCONN.Close()
            End If
            Return Nothing
        End If

        Rs = Nothing
        Rs = New ADODB.Recordset
        Rs.Open(sqlvt, GCONN, 3, -1)
        Dim rc As Integer = 0
        rc = Rs.RecordCount
        ' sarr1(rc) has rc+1 slots, but the loop fills only 0 to rc-1. For 3 rows, slots 0 to 2
        ' are filled, and the summing loop below stops at UBound-1, which is 2.
        Dim sarr1(rc) As Object
        i = 0
        While Not Rs.EOF
            ' Each CaseConv result is split on "-" below, with the first part added to cases and
            ' the second to units.
            sarr1(i) = CaseConv(Val(Rs.Fields("noofcase").Value), Val(Rs.Fields("qty").Value), 0)
            i = i + 1
            Rs.MoveNext()
        End While
        If Not IsNothing(Rs) Then
            If Rs.State = 1 Then
                Rs.Close()
            End If
            Rs = Nothing
        End If
        Dim sarr2() As String
        For i = 0 To UBound(sarr1) - 1
            sarr2 = Split(sarr1(i), "-")
            ' A row with non-zero cases adds both parts, while a zero-cases row adds only its
            ' units. For example, "2-5" and "0-3" give cases 2 and sqty 8. Units are summed as
            ' they are and are not carried into cases.
            If sarr2(0) <> 0 Then
                If UBound(sarr2) <> 0 Then
                    cases = cases + Val(sarr2(0))
                    sqty = sqty + Val(sarr2(1))
                End If
            Else
                If UBound(sarr2) <> 0 Then
                    If sarr2(1) <> 0 Then
                        sqty = sqty + Val(sarr2(1))
                    End If
                End If
            End If
        Next

        ' The result is "cases-units", for example "2-8".
        SQL = cases & "-" & sqty

        If GCONN.State = 1 Then
            GCONN.Close()
        End If
        Return SQL
    End Function
End Class
