' Stands in for the Jet/ACE database engine behind ADODB and System.Data.OleDb: it opens the
' SQLite file named by the connection string (Mono.Data.Sqlite), translates the Jet SQL the report
' files write into SQLite, and registers the Jet functions that SQL calls as SQLite functions that
' hand on to Microsoft.VisualBasic.
'
' Stored forms (the schema, tests and example data follow them):
' - A date (DATETIME column) is the text 'yyyy-MM-dd HH:mm:ss', e.g. '2024-03-15 00:00:00'. Jet
'   date literals (#03/15/2024#, #03-15-2024#, month first; #15/03/2024# when the first part can't
'   be a month; a time alone is on 1899-12-30, as in Jet), Date parameters, date-like text
'   parameters and values written by Recordset.Update become that same text, so =, < and BETWEEN
'   compare correctly.
' - Yes/No is 1 or 0 (True and False in the SQL become 1 and 0); declare such columns BOOLEAN so
'   they read back as Boolean.
' What the translation changes, outside quoted text and [names]: #date# literals; & and a + next
' to quoted text (string joins) to ||; / to a division that keeps decimals as Jet's does;
' "delete * from" to "delete from"; "t.* as x" to "t.*"; "double-quoted text" to 'text';
' True/False; x <> Null to x IS NOT NULL (as Jet reads it); IsNull(, Right( and Date() (SQLite
' keywords) to the functions below; a UNION sorted by output column names is sorted from outside
' (see SortUnion); a UNION subquery beside a RIGHT JOIN is kept whole (see KeepUnionWhole). The
' rest goes to SQLite as it is. Text compares by case in SQLite: declare text columns COLLATE
' NOCASE for Jet's comparisons without case.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB

    Friend Module JetSql
        Friend Const DateForm As String = "yyyy-MM-dd HH:mm:ss"
        Private ReadOnly StoredDate As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")
        Private ReadOnly DateLikeText As New Regex("^\s*\d{1,4}[/-]\d{1,2}[/-]\d{1,4}(\s+\d{1,2}:\d\d(:\d\d)?(\s*[AaPp][Mm])?)?\s*$")
        Private ReadOnly UnionOrOrder As New Regex("\G(union|order\s+by)\b", RegexOptions.IgnoreCase)
        Private registered As Boolean

        ' Opens the file named by "Data Source=" (the Provider and the rest are ignored). A path
        ' written with "\" is read with "/", and a path that does not exist as written is looked
        ' up without regard to case (WriteUserlog lowercases it).
        Friend Function OpenDb(connectionString As String) As SqliteConnection
            If Not registered Then
                For Each t In GetType(JetSql).GetNestedTypes(Reflection.BindingFlags.NonPublic)
                    If Not t.IsAbstract AndAlso t.IsSubclassOf(GetType(SqliteFunction)) Then SqliteFunction.RegisterFunction(t)
                Next
                registered = True
            End If
            Dim m = Regex.Match(connectionString, "data source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ArgumentException("The connection string names no Data Source.")
            Dim file = m.Groups(1).Value.Trim().Trim(""""c)
            If Path.DirectorySeparatorChar = "/"c Then file = file.Replace("\"c, "/"c)
            Dim cn As New SqliteConnection("Data Source=" & FindPath(Path.GetFullPath(file)) & ";FailIfMissing=True")
            cn.Open()
            Return cn
        End Function

        Private Function FindPath(full As String) As String
            If IO.File.Exists(full) Then Return full
            Dim cur = Path.GetPathRoot(full)
            For Each part In full.Substring(cur.Length).Split(Path.DirectorySeparatorChar)
                Dim nxt = Path.Combine(cur, part)
                If Directory.Exists(cur) AndAlso Not IO.File.Exists(nxt) AndAlso Not Directory.Exists(nxt) Then
                    For Each e In Directory.GetFileSystemEntries(cur)
                        If String.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase) Then nxt = e
                    Next
                End If
                cur = nxt
            Next
            Return cur
        End Function

        ' Runs Jet SQL with values for its ? markers. A statement that returns rows gives its column
        ' names and all its rows (values as ADO gives them) and returns -1; any other gives names =
        ' Nothing and returns the number of rows it changed.
        Friend Function Run(db As SqliteConnection, sql As String, args As IEnumerable(Of Object), ByRef names As String(), ByRef rows As List(Of Object())) As Integer
            Using cmd = db.CreateCommand()
                cmd.CommandText = Translate(sql)
                If args IsNot Nothing Then
                    For Each a In args
                        cmd.Parameters.Add(New SqliteParameter With {.Value = ToDb(a)})
                    Next
                End If
                Using rd = cmd.ExecuteReader()
                    names = Nothing
                    If rd.FieldCount = 0 Then
                        Do While rd.NextResult()
                        Loop
                        Return rd.RecordsAffected
                    End If
                    ReDim names(rd.FieldCount - 1)
                    For i = 0 To names.Length - 1
                        names(i) = rd.GetName(i)
                    Next
                    rows = New List(Of Object())
                    Do While rd.Read()
                        Dim row(names.Length - 1) As Object
                        For i = 0 To row.Length - 1
                            row(i) = FromDb(rd, i)
                        Next
                        rows.Add(row)
                    Loop
                    Return -1
                End Using
            End Using
        End Function

        ' DATETIME and BOOLEAN columns come back typed by their declaration (Date, Boolean); a result
        ' column with no declared type holding the stored date text comes back as a Date; whole
        ' numbers come back as Integer (Jet's Long) when they fit.
        Private Function FromDb(rd As SqliteDataReader, i As Integer) As Object
            Dim v As Object
            Try
                v = rd.GetValue(i)
            Catch ex As FormatException
                Return DBNull.Value
            End Try
            If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
            If TypeOf v Is Single Then ' Mono.Data.Sqlite reads a REAL column as a Single: read it whole
                Try
                    Return rd.GetDouble(i)
                Catch ex As InvalidCastException
                    Return Val(rd.GetString(i)) ' text in that column, as a UNION's '0' As Amount
                End Try
            End If
            If TypeOf v Is String AndAlso StoredDate.IsMatch(CStr(v)) Then Return ToDate(v)
            Return v
        End Function

        Friend Function ToDb(v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return DateText(CDate(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is Decimal Then Return CDbl(v)
            Dim d As Date
            If TypeOf v Is String AndAlso DateLikeText.IsMatch(CStr(v)) AndAlso TryJetDate(CStr(v), d) Then Return DateText(d)
            Return v
        End Function

        Friend Function DateText(d As Date) As String
            Return d.ToString(DateForm, CultureInfo.InvariantCulture)
        End Function

        Private Function ToDate(v As Object) As Date
            If TypeOf v Is String AndAlso StoredDate.IsMatch(CStr(v)) Then Return Date.ParseExact(CStr(v), DateForm, CultureInfo.InvariantCulture)
            Return CDate(v)
        End Function

        ' Jet reads a date literal month first; when that is not a date, day first.
        Private Function TryJetDate(text As String, ByRef d As Date) As Boolean
            Dim s = text.Trim()
            If s.IndexOfAny({"/"c, "-"c}) < 0 Then
                If Not Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, d) Then Return False
                d = New Date(1899, 12, 30).Add(d.TimeOfDay)
                Return True
            End If
            s = s.Replace("-"c, "/"c)
            Return Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse
                Date.TryParse(s, CultureInfo.GetCultureInfo("en-GB"), DateTimeStyles.None, d)
        End Function

        Friend Function Translate(sql As String) As String
            Dim sb As New StringBuilder(sql.Length + 32)
            Dim i = 0
            Dim n = sql.Length
            Do While i < n
                Dim c = sql(i)
                Dim j As Integer
                If c = "'"c OrElse c = """"c OrElse c = "["c Then
                    j = i + 1
                    Do While j < n
                        If sql(j) = If(c = "["c, "]"c, c) Then
                            If c <> "["c AndAlso j + 1 < n AndAlso sql(j + 1) = c Then j += 1 Else Exit Do
                        End If
                        j += 1
                    Loop
                    j = Math.Min(j, n - 1)
                    If c = """"c Then
                        sb.Append("'").Append(sql.Substring(i + 1, j - i - 1).Replace("""""", """").Replace("'", "''")).Append("'")
                    Else
                        sb.Append(sql, i, j - i + 1)
                    End If
                    i = j + 1
                    Continue Do
                End If
                Dim d As Date
                j = If(c = "#"c, sql.IndexOf("#"c, i + 1), -1)
                If j > 0 AndAlso TryJetDate(sql.Substring(i + 1, j - i - 1), d) Then
                    sb.Append("'").Append(DateText(d)).Append("'")
                    i = j + 1
                    Continue Do
                End If
                If c = "&"c OrElse (c = "+"c AndAlso (sb.ToString().TrimEnd().EndsWith("'") OrElse NextChar(sql, i + 1) = "'"c)) Then
                    sb.Append(" || ")
                ElseIf c = "/"c Then
                    sb.Append("*1.0/")
                ElseIf c = "*"c AndAlso i > 0 AndAlso sql(i - 1) = "."c AndAlso Regex.IsMatch(sql.Substring(i), "^\*\s+as\s+\w", RegexOptions.IgnoreCase) Then
                    sb.Append(c)
                    i = Regex.Match(sql.Substring(i), "^\*\s+as\s+\w+", RegexOptions.IgnoreCase).Length + i
                    Continue Do
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    j = i
                    Do While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c)
                        j += 1
                    Loop
                    Dim word = sql.Substring(i, j - i)
                    Dim qualified = i > 0 AndAlso sql(i - 1) = "."c
                    Select Case word.ToLowerInvariant()
                        Case "true" : If Not qualified Then word = "1"
                        Case "false" : If Not qualified Then word = "0"
                        Case "isnull", "right" : If NextChar(sql, j) = "("c Then word = "Jet" & word
                        Case "date" : If NextChar(sql, j) = "("c AndAlso NextChar(sql, sql.IndexOf("("c, j) + 1) = ")"c Then word = "JetDate"
                        Case "delete"
                            If NextChar(sql, j) = "*"c Then j = sql.IndexOf("*"c, j) + 1
                        Case "group" : If j < n AndAlso sql(j) = "."c Then word = "[group]" ' the table [group] named bare
                        Case "null" ' Jet reads x <> Null as x Is Not Null
                            If sb.ToString().TrimEnd().EndsWith("<>") Then
                                sb.Length = sb.ToString().TrimEnd().Length - 2
                                word = " IS NOT NULL"
                            End If
                    End Select
                    sb.Append(word)
                    i = j
                    Continue Do
                Else
                    sb.Append(c)
                End If
                i += 1
            Loop
            ' Jet compares Val(...) or Len(...) with a quoted number as numbers; SQLite puts every number below any text.
            Dim jet = Regex.Replace(sb.ToString(), "(\b(?:Val|Len)\s*\((?>[^()']+|\((?<d>)|\)(?<-d>))*(?(d)(?!))\)\s*(<>|>=|<=|=|<|>)\s*)'(-?\d+(\.\d+)?)'", "$1$3", RegexOptions.IgnoreCase)
            ' And Format(...), text, compared with a bare number: as numbers.
            jet = Regex.Replace(jet, "\b(Format\s*\((?>[^()']+|'[^']*'|\((?<d>)|\)(?<-d>))*(?(d)(?!))\))(\s*(<>|>=|<=|=|<|>)\s*-?\d+(\.\d+)?\b)", "(0+$1)$2", RegexOptions.IgnoreCase)
            ' So too for a list of quoted numbers: Val(x) in ('1','2').
            jet = Regex.Replace(jet, "(\bVal\s*\([^()']*\)\s*in\s*\()((\s*,?\s*'-?\d+(\.\d+)?')+\s*\))", Function(m) m.Groups(1).Value & m.Groups(2).Value.Replace("'", ""), RegexOptions.IgnoreCase)
            ' Jet compares text without case, so UCase(x) = 'Text' or UCase(x) in ('Text', ...) matches too.
            jet = Regex.Replace(jet, "(\bUCase\s*\([^()]*\))(\s*(=|<>|in\b))", "$1 COLLATE NOCASE $2", RegexOptions.IgnoreCase)
            Return KeepUnionWhole(SortUnion(jet))
        End Function

        ' SQLite 3.40 flattens a (... UNION ...) subquery whose parts hold a bracketed RIGHT JOIN into
        ' its outer query and loses a part's WHERE; Jet keeps every part's rows as its WHERE gives them.
        ' LIMIT -1 OFFSET 0 (no limit) keeps SQLite from flattening such a subquery.
        Private Function KeepUnionWhole(sql As String) As String
            If Not Regex.IsMatch(sql, "\bright\s+(outer\s+)?join\b", RegexOptions.IgnoreCase) Then Return sql
            Dim unions As New Stack(Of Boolean), ends As New List(Of Integer)
            For Each i In Unquoted(sql)
                Dim c = sql(i)
                If c = "("c Then
                    unions.Push(False)
                ElseIf c = ")"c AndAlso unions.Count > 0 Then
                    If unions.Pop() Then ends.Add(i)
                ElseIf unions.Count > 0 AndAlso (i = 0 OrElse Not Char.IsLetterOrDigit(sql(i - 1))) AndAlso UnionOrOrder.Match(sql, i).Value.ToLowerInvariant() = "union" Then
                    unions.Pop()
                    unions.Push(True)
                End If
            Next
            For k = ends.Count - 1 To 0 Step -1
                sql = sql.Insert(ends(k), " LIMIT -1 OFFSET 0")
            Next
            Return sql
        End Function

        ' Jet sorts a UNION by the names of its output columns; SQLite takes a bare name there only
        ' as an alias (ORDER BY pno1 fails where pno1 is t.pno1 of a join). So a UNION whose ORDER
        ' BY names only columns is sorted from outside: SELECT * FROM (... UNION ...) ORDER BY ...
        Private Function SortUnion(sql As String) As String
            Dim depth = 0, unionAt = -1, orderAt = -1
            For Each i In Unquoted(sql)
                Dim c = sql(i)
                If c = "("c OrElse c = ")"c Then
                    depth += If(c = "("c, 1, -1)
                ElseIf depth = 0 AndAlso (i = 0 OrElse Not Char.IsLetterOrDigit(sql(i - 1))) Then
                    Dim m = UnionOrOrder.Match(sql, i)
                    If m.Success AndAlso m.Value.ToLowerInvariant() = "union" Then unionAt = i
                    If m.Success AndAlso m.Value.ToLowerInvariant() <> "union" Then orderAt = i
                End If
            Next
            If unionAt < 0 OrElse orderAt < unionAt OrElse Not Regex.IsMatch(sql.Substring(orderAt), "^order\s+by\s+\w+(\s+(asc|desc))?(\s*,\s*\w+(\s+(asc|desc))?)*\s*;?\s*$", RegexOptions.IgnoreCase) Then Return sql
            Return "SELECT * FROM (" & sql.Substring(0, orderAt) & ") " & sql.Substring(orderAt)
        End Function

        ' The positions in sql outside quoted text and [names], in order.
        Private Iterator Function Unquoted(sql As String) As IEnumerable(Of Integer)
            Dim quote = ChrW(0)
            For i = 0 To sql.Length - 1
                If quote <> ChrW(0) Then
                    If sql(i) = quote Then quote = ChrW(0)
                ElseIf sql(i) = "'"c OrElse sql(i) = "["c Then
                    quote = If(sql(i) = "["c, "]"c, sql(i))
                Else
                    Yield i
                End If
            Next
        End Function

        Private Function NextChar(s As String, i As Integer) As Char
            Do While i < s.Length AndAlso Char.IsWhiteSpace(s(i))
                i += 1
            Loop
            Return If(i < s.Length, s(i), ChrW(0))
        End Function

        ' The Jet scalar functions the report SQL calls, each registered under its Jet name by a class
        ' below and worked out here by that class's name. A Null argument gives Null, as in Jet.
        Private MustInherit Class JetScalar : Inherits SqliteFunction
            Public Overrides Function Invoke(a As Object()) As Object
                Dim name = Me.GetType().Name
                If name = "JetIsNull" Then Return If(IsDBNull(a(0)), 1, 0)
                If name = "JetDate" Then Return DateText(Today)
                If Array.Exists(a, Function(v) IsDBNull(v)) Then Return DBNull.Value
                Select Case name
                    Case "JetFormat"
                        Dim style = If(a.Length > 1, CStr(a(1)), "")
                        If Not (TypeOf a(0) Is String AndAlso StoredDate.IsMatch(CStr(a(0)))) Then Return Format(a(0), style)
                        ' Jet's date pattern letters are of any case; m is the month, n the minute.
                        Return ToDate(a(0)).ToString(style.ToLowerInvariant().Replace("m", "M").Replace("n", "m").Replace("h", "H"), CultureInfo.CurrentCulture)
                    Case "JetVal" : Return Val(a(0))
                    Case "JetStr" : Return Str(If(TypeOf a(0) Is String, CDbl(a(0)), a(0)))
                    Case "JetTrim" : Return Trim(CStr(a(0)))
                    Case "JetLTrim" : Return LTrim(CStr(a(0)))
                    Case "JetRTrim" : Return RTrim(CStr(a(0)))
                    Case "JetLen" : Return Len(CStr(a(0)))
                    Case "JetUCase" : Return UCase(CStr(a(0)))
                    Case "JetMid" : Return If(a.Length > 2, Mid(CStr(a(0)), CInt(a(1)), CInt(a(2))), Mid(CStr(a(0)), CInt(a(1))))
                    Case "JetRight" : Return Right(CStr(a(0)), CInt(a(1)))
                    Case "JetInt" : Return Int(CDbl(a(0)))
                    Case "JetMonth" : Return ToDate(a(0)).Month
                    Case "JetDay" : Return ToDate(a(0)).Day
                    Case Else : Return DateDiff(LCase(CStr(a(0))), ToDate(a(1)), ToDate(a(2)))
                End Select
            End Function
        End Class

        <SqliteFunction(Name:="Format", Arguments:=-1, FuncType:=FunctionType.Scalar)>
        Private Class JetFormat : Inherits JetScalar : End Class
        <SqliteFunction(Name:="Val", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetVal : Inherits JetScalar : End Class
        <SqliteFunction(Name:="Str", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetStr : Inherits JetScalar : End Class
        <SqliteFunction(Name:="Trim", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetTrim : Inherits JetScalar : End Class
        <SqliteFunction(Name:="LTrim", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetLTrim : Inherits JetScalar : End Class
        <SqliteFunction(Name:="RTrim", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetRTrim : Inherits JetScalar : End Class
        <SqliteFunction(Name:="Len", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetLen : Inherits JetScalar : End Class
        <SqliteFunction(Name:="UCase", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetUCase : Inherits JetScalar : End Class
        <SqliteFunction(Name:="Mid", Arguments:=-1, FuncType:=FunctionType.Scalar)>
        Private Class JetMid : Inherits JetScalar : End Class
        <SqliteFunction(Name:="JetRight", Arguments:=2, FuncType:=FunctionType.Scalar)>
        Private Class JetRight : Inherits JetScalar : End Class
        <SqliteFunction(Name:="Int", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetInt : Inherits JetScalar : End Class
        <SqliteFunction(Name:="Month", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetMonth : Inherits JetScalar : End Class
        <SqliteFunction(Name:="Day", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetDay : Inherits JetScalar : End Class
        <SqliteFunction(Name:="DateDiff", Arguments:=3, FuncType:=FunctionType.Scalar)>
        Private Class JetDateDiff : Inherits JetScalar : End Class
        <SqliteFunction(Name:="JetIsNull", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class JetIsNull : Inherits JetScalar : End Class
        <SqliteFunction(Name:="JetDate", Arguments:=0, FuncType:=FunctionType.Scalar)>
        Private Class JetDate : Inherits JetScalar : End Class

        <SqliteFunction(Name:="First", Arguments:=1, FuncType:=FunctionType.Aggregate)>
        Private Class JetFirst : Inherits SqliteFunction
            Public Overrides Sub [Step](a As Object(), stepNumber As Integer, ByRef contextData As Object)
                If stepNumber = 1 Then contextData = a(0)
            End Sub
            Public Overrides Function Final(contextData As Object) As Object
                Return If(contextData, DBNull.Value)
            End Function
        End Class

        <SqliteFunction(Name:="Last", Arguments:=1, FuncType:=FunctionType.Aggregate)>
        Private Class JetLast : Inherits SqliteFunction
            Public Overrides Sub [Step](a As Object(), stepNumber As Integer, ByRef contextData As Object)
                contextData = a(0)
            End Sub
            Public Overrides Function Final(contextData As Object) As Object
                Return If(contextData, DBNull.Value)
            End Function
        End Class
    End Module

End Namespace
