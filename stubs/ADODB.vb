' Stands in for ADODB (Microsoft ActiveX Data Objects, a COM library that Mono can't reach) over
' SQLite: Connection, Recordset, Fields, Field, Command, Parameters, Parameter and the enums the
' report files use, with ADO's numeric values. Only the members the files call are here.
' Recordsets are static: Open reads the whole result into memory. The Jet SQL is translated by
' JetSql.vb, which also says how dates are stored.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockOptimistic = 3
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum CommandTypeEnum
        adCmdUnspecified = -1
        adCmdText = 1
    End Enum

    Public Enum DataTypeEnum
        adDouble = 5
        adDate = 7
        adVarChar = 200
        adVarWChar = 202
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Enum FilterGroupEnum
        adFilterNone = 0
    End Enum

    Public Enum ConnectOptionEnum
        adConnectUnspecified = -1
    End Enum

    Public Class Connection
        Friend Db As Mono.Data.Sqlite.SqliteConnection
        Public Property ConnectionString As String = ""

        Public ReadOnly Property State As Integer
            Get
                Return If(Db Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ' Opens the file named by "Data Source=" in the ADO connection string.
        Public Sub Open(Optional ConnectionString As String = "", Optional UserID As String = "", Optional Password As String = "", Optional Options As Integer = ConnectOptionEnum.adConnectUnspecified)
            ' UserID, Password and Options are ignored in this stub. ADO passes the user and
            ' password to the provider when it connects.
            If Db IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            Db = JetSql.OpenDb(Me.ConnectionString)
        End Sub

        Public Sub Close()
            If Db Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Db.Dispose()
            Db = Nothing
        End Sub

        ' Runs a statement; a row-returning one comes back as an open Recordset, others as a closed one.
        Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = CommandTypeEnum.adCmdUnspecified) As Recordset
            Dim rs As New Recordset
            RecordsAffected = rs.Run(CommandText, Nothing, Me)
            Return rs
        End Function
    End Class

    Public Class ConnectionClass
        Inherits Connection
    End Class

    Public Class Parameter
        Friend Type As DataTypeEnum, Value As Object
    End Class

    Public Class Parameters
        Friend ReadOnly List As New List(Of Parameter)

        Public Sub Append(Parameter As Object)
            List.Add(Parameter)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String = ""
        Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdUnspecified
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(Optional Name As String = "", Optional Type As DataTypeEnum = 0, Optional Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
            ' Name, Direction and Size are dropped in this stub, which keeps only Type and Value.
            ' ADO keeps all of them on the Parameter.
            Return New Parameter With {.Type = Type, .Value = Value}
        End Function

        ' The values bound to the ? markers, in append order, as Jet would take them.
        Friend Function Arguments() As List(Of Object)
            Dim a As New List(Of Object)
            For Each p In Parameters.List
                If p.Value Is Nothing OrElse IsDBNull(p.Value) Then
                    a.Add(DBNull.Value)
                ElseIf p.Type = DataTypeEnum.adDate Then
                    a.Add(CDate(p.Value))
                ElseIf p.Type = DataTypeEnum.adDouble Then
                    a.Add(CDbl(p.Value))
                Else
                    a.Add(p.Value)
                End If
            Next
            Return a
        End Function
    End Class

    ' One column of a Recordset; Value reads and writes the current row. Field hands its Value on
    ' (IConvertible, IFormattable, a conversion to String), so code that uses rs("x") or rs!x
    ' without .Value gets the value, e.g. CDate(rs!yearfrom), UCase(rs!pname), rs!pack1 & "x",
    ' Format(rs!mrp, "0.00").
    Public Class Field
        Implements IConvertible, IFormattable
        Private ReadOnly rs As Recordset
        Private ReadOnly ordinal As Integer

        Friend Sub New(owner As Recordset, index As Integer)
            rs = owner
            ordinal = index
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return rs.Names(ordinal)
            End Get
        End Property

        Public Property Value As Object
            Get
                Return rs.CurrentRow()(ordinal)
            End Get
            Set(v As Object)
                rs.SetValue(ordinal, v)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return CStr(Value)
        End Function

        ' For Format(rs!x, style).
        Public Overloads Function ToString(format As String, provider As IFormatProvider) As String Implements IFormattable.ToString
            Dim f = TryCast(Value, IFormattable)
            Return If(f Is Nothing, CStr(Value), f.ToString(format, provider))
        End Function

        ' For VB's late binder, which converts arguments by operators, not by IConvertible:
        ' UCase(rs!x), or rs!x passed where text is taken.
        Public Shared Widening Operator CType(f As Field) As String
            Return CStr(f.Value)
        End Operator

        ' And a number plus rs!x (Tamt = Tamt + adoaccess!AMT), which it resolves by the operands' operators.
        Public Shared Operator +(a As Double, f As Field) As Object
            Return a + f.Value
        End Operator

        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return Convert.GetTypeCode(Value)
        End Function
        Public Function ToBoolean(p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return Convert.ToBoolean(Value, p)
        End Function
        Public Function ToChar(p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Convert.ToChar(Value, p)
        End Function
        Public Function ToSByte(p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return Convert.ToSByte(Value, p)
        End Function
        Public Function ToByte(p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return Convert.ToByte(Value, p)
        End Function
        Public Function ToInt16(p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return Convert.ToInt16(Value, p)
        End Function
        Public Function ToUInt16(p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return Convert.ToUInt16(Value, p)
        End Function
        Public Function ToInt32(p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return Convert.ToInt32(Value, p)
        End Function
        Public Function ToUInt32(p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return Convert.ToUInt32(Value, p)
        End Function
        Public Function ToInt64(p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Convert.ToInt64(Value, p)
        End Function
        Public Function ToUInt64(p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return Convert.ToUInt64(Value, p)
        End Function
        Public Function ToSingle(p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Convert.ToSingle(Value, p)
        End Function
        Public Function ToDouble(p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Convert.ToDouble(Value, p)
        End Function
        Public Function ToDecimal(p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Convert.ToDecimal(Value, p)
        End Function
        Public Function ToDateTime(p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return Convert.ToDateTime(Value, p)
        End Function
        Public Function ToString1(p As IFormatProvider) As String Implements IConvertible.ToString
            Return Convert.ToString(Value, p)
        End Function
        Public Function ToType(t As Type, p As IFormatProvider) As Object Implements IConvertible.ToType
            Return Convert.ChangeType(Value, t, p)
        End Function
    End Class

    Public Class Fields
        Private ReadOnly rs As Recordset

        Friend Sub New(owner As Recordset)
            rs = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return rs.Names.Length
            End Get
        End Property

        ' By name (any case) or by ordinal.
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Return rs.FieldAt(Index)
            End Get
        End Property
    End Class

    Public Class Recordset
        Private Const NoCurrentRecord = "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record."
        Friend Names As String() = {}
        Private fieldList As Field() = {}
        Private ordinals As Dictionary(Of String, Integer)
        Private rows As List(Of Object())
        Private view As List(Of Object())
        Private pos As Integer
        Private isOpen As Boolean
        Private source As String
        Private db As Connection
        Private lock As Integer
        Private filterValue As Object = FilterGroupEnum.adFilterNone
        Private editRow As Object(), original As Object(), isNew As Boolean, changed As New List(Of Integer)

        Public ReadOnly Property Fields As Fields
        Public Property CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified
        Public Property DataSource As Object
        Public Property Index As String = ""

        Public Sub New()
            Fields = New Fields(Me)
        End Sub

        ' rs("x") and rs!x: the Field, as an Object (see Field).
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return FieldAt(Index)
            End Get
        End Property

        ' Source is SQL text or a Command; ActiveConnection a Connection or a connection string.
        Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = CommandTypeEnum.adCmdUnspecified)
            If isOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            Dim cn As Connection = TryCast(ActiveConnection, Connection)
            Dim args As List(Of Object) = Nothing
            Dim cmd As Command = TryCast(Source, Command)
            If cmd IsNot Nothing Then
                If cn Is Nothing Then cn = cmd.ActiveConnection
                args = cmd.Arguments()
                Source = cmd.CommandText
            End If
            If cn Is Nothing AndAlso TypeOf ActiveConnection Is String Then
                cn = New Connection
                cn.Open(CStr(ActiveConnection))
            End If
            ' Reopened without one, it keeps the connection it had (as ADO's ActiveConnection does after Close).
            If cn Is Nothing Then cn = db
            If cn Is Nothing Then Throw New InvalidOperationException("The connection cannot be used to perform this operation.")
            If CursorType <> CursorTypeEnum.adOpenUnspecified Then Me.CursorType = CursorType
            lock = LockType
            ' Options is ignored, so Source is always run as SQL text in this stub. In ADO,
            ' adCmdTable opens a table given by its name.
            Run(CStr(Source), args, cn)
        End Sub

        ' Runs the SQL and, when it returns rows, holds them all; returns the rows affected.
        Friend Function Run(sql As String, args As List(Of Object), cn As Connection) As Integer
            If cn.Db Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Dim names As String() = Nothing
            Dim result As List(Of Object()) = Nothing
            Dim n = JetSql.Run(cn.Db, sql, args, names, result)
            If names Is Nothing Then Return n
            Me.Names = names
            MakeFields()
            rows = result
            view = rows
            pos = 0
            source = sql
            db = cn
            isOpen = True
            Return n
        End Function

        Private Sub MakeFields()
            ordinals = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            ReDim fieldList(Names.Length - 1)
            For i = 0 To Names.Length - 1
                fieldList(i) = New Field(Me, i)
                If Not ordinals.ContainsKey(Names(i)) Then ordinals(Names(i)) = i
            Next
        End Sub

        Public ReadOnly Property State As Integer
            Get
                Return If(isOpen, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public Sub Close()
            MustBeOpen()
            isOpen = False
            rows = Nothing
            view = Nothing
            ' A pending AddNew or field edit is silently thrown away here. ADO raises an error
            ' when Close is called while an edit is in progress in immediate update mode.
            editRow = Nothing
            filterValue = FilterGroupEnum.adFilterNone
        End Sub

        Private Sub MustBeOpen()
            If Not isOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        End Sub

        Friend Function FieldAt(index As Object) As Field
            MustBeOpen()
            Dim i As Integer
            If TypeOf index Is String Then
                If Not ordinals.TryGetValue(CStr(index), i) Then i = -1
            Else
                i = CInt(index)
            End If
            If i < 0 OrElse i >= fieldList.Length Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
            Return fieldList(i)
        End Function

        Friend Function CurrentRow() As Object()
            If editRow IsNot Nothing Then Return editRow
            If BOF OrElse EOF Then Throw New InvalidOperationException(NoCurrentRecord)
            Return view(pos)
        End Function

        Public ReadOnly Property EOF As Boolean
            Get
                MustBeOpen()
                Return pos >= view.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                MustBeOpen()
                Return view.Count = 0
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                MustBeOpen()
                ' Open reads every row whatever the cursor type, so this stub always gives the
                ' real count. ADO returns -1 for a forward-only cursor, which is its default when
                ' no cursor type is given.
                Return view.Count
            End Get
        End Property

        ' 1-based; -1 when there are no rows, -3 at EOF (ADO's PositionEnum).
        Public ReadOnly Property AbsolutePosition As Integer
            Get
                MustBeOpen()
                If view.Count = 0 Then Return -1
                If pos >= view.Count Then Return -3
                Return pos + 1
            End Get
        End Property

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException(NoCurrentRecord)
            pos += 1
        End Sub

        Public Sub MoveFirst()
            If RecordCount = 0 Then Throw New InvalidOperationException(NoCurrentRecord)
            pos = 0
        End Sub

        Public Sub MoveLast()
            If RecordCount = 0 Then Throw New InvalidOperationException(NoCurrentRecord)
            pos = view.Count - 1
        End Sub

        ' An ADO filter string ("pcode=5 and name='x'": clauses joined by AND, each a field, a
        ' comparison and a number or quoted text, text compared without case) or adFilterNone.
        ' Setting it moves to the first matching row.
        Public Property Filter As Object
            Get
                Return filterValue
            End Get
            Set(value As Object)
                MustBeOpen()
                filterValue = value
                view = rows
                ' In this stub a LIKE clause throws, and an OR clause is not split but is read as
                ' part of the value before it. A #date# literal goes through Val and compares as
                ' 0. ADO's Filter accepts LIKE and OR and compares dates.
                If TypeOf value Is String AndAlso CStr(value).Trim() <> "" Then
                    Dim tests As New List(Of Match)
                    For Each part In Regex.Split(CStr(value), "\s+and\s+(?=(?:[^']*'[^']*')*[^']*$)", RegexOptions.IgnoreCase)
                        Dim m = Regex.Match(part, "^\s*\[?(\w+)\]?\s*(<>|<=|>=|=|<|>)\s*(.*?)\s*$")
                        If Not m.Success Then Throw New ArgumentException("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.")
                        FieldAt(m.Groups(1).Value)
                        tests.Add(m)
                    Next
                    view = rows.FindAll(Function(r) tests.TrueForAll(Function(t) Passes(r, t)))
                End If
                pos = 0
            End Set
        End Property

        Private Function Passes(row As Object(), t As Match) As Boolean
            Dim v = row(ordinals(t.Groups(1).Value))
            Dim lit = t.Groups(3).Value
            If IsDBNull(v) Then Return False
            Dim c As Integer
            If lit.StartsWith("'") Then
                c = String.Compare(CStr(v), lit.Substring(1, lit.Length - 2).Replace("''", "'"), StringComparison.OrdinalIgnoreCase)
            Else
                c = Val(v).CompareTo(Val(lit))
            End If
            Select Case t.Groups(2).Value
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case Else : Return c >= 0
            End Select
        End Function

        ' A second recordset over the same rows, unfiltered, at the first row.
        Public Function Clone(Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified) As Recordset
            MustBeOpen()
            ' The LockType argument is ignored, and the clone always takes the original's lock. In
            ' ADO, passing adLockReadOnly makes a read-only clone.
            Dim c As New Recordset With {.Names = Names, .rows = rows, .view = rows, .isOpen = True, .source = source, .db = db, .lock = lock, .CursorType = CursorType}
            c.MakeFields()
            Return c
        End Function

        ' adClipString: from the current row on, NumRows rows (all when -1), each value followed by
        ' ColumnDelimeter except the last, which RowDelimeter follows; Null gives NullExpr.
        Public Function GetString(Optional StringFormat As Integer = 2, Optional NumRows As Integer = -1, Optional ColumnDelimeter As String = vbTab, Optional RowDelimeter As String = vbCr, Optional NullExpr As String = "") As String
            Dim sb As New System.Text.StringBuilder
            If ColumnDelimeter = "" Then ColumnDelimeter = vbTab ' an empty delimiter is ADO's "not given"
            If RowDelimeter = "" Then RowDelimeter = vbCr
            Do While Not EOF AndAlso NumRows <> 0
                Dim r = view(pos)
                For i = 0 To r.Length - 1
                    sb.Append(If(IsDBNull(r(i)), NullExpr, CStr(r(i)))).Append(If(i < r.Length - 1, ColumnDelimeter, RowDelimeter))
                Next
                pos += 1
                NumRows -= 1
            Loop
            Return sb.ToString()
        End Function

        ' AddNew/Update need an updatable lock (pessimistic, optimistic or batch); with the
        ' default lock ADO's recordsets are read-only.
        Private Sub MustBeUpdatable()
            MustBeOpen()
            If lock < 2 Then Throw New InvalidOperationException("Current Recordset does not support updating. This may be a limitation of the provider, or of the selected locktype.")
        End Sub

        Public Sub AddNew()
            MustBeUpdatable()
            If editRow IsNot Nothing Then Update()
            editRow = Array.ConvertAll(Names, Function(n) CObj(DBNull.Value))
            isNew = True
        End Sub

        Friend Sub SetValue(ordinal As Integer, v As Object)
            MustBeUpdatable()
            If editRow Is Nothing Then
                original = CurrentRow()
                editRow = CType(original.Clone(), Object())
                isNew = False
            End If
            editRow(ordinal) = If(v, DBNull.Value)
            If Not changed.Contains(ordinal) Then changed.Add(ordinal)
        End Sub

        ' Writes the new or changed row to the table the SQL reads from.
        Public Sub Update()
            MustBeUpdatable()
            If editRow Is Nothing Then Return
            Dim table = Regex.Match(source, "\bfrom\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim cols = changed.ConvertAll(Function(i) "[" & Names(i) & "]")
            Dim args = changed.ConvertAll(Function(i) editRow(i))
            Dim sql As String
            If isNew Then
                sql = "INSERT INTO [" & table & "] (" & String.Join(",", cols) & ") VALUES (" & String.Join(",", cols.ConvertAll(Function(c) "?")) & ")"
            Else
                sql = "UPDATE [" & table & "] SET " & String.Join(",", cols.ConvertAll(Function(c) c & "=?")) & " WHERE rowid=(SELECT rowid FROM [" & table & "] WHERE " & String.Join(" AND ", Array.ConvertAll(Names, Function(n) "[" & n & "] IS ?")) & " LIMIT 1)"
                args.AddRange(original)
            End If
            If changed.Count > 0 Then JetSql.Run(db.Db, sql, args, Nothing, Nothing)
            If isNew Then
                rows.Add(editRow)
                If view IsNot rows Then view.Add(editRow)
                pos = view.Count - 1
            Else
                Array.Copy(editRow, original, editRow.Length)
            End If
            editRow = Nothing
            changed.Clear()
        End Sub
    End Class

    Public Class RecordsetClass
        Inherits Recordset
    End Class

End Namespace
