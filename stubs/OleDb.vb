' Stands in for System.Data.OleDb (whose ACE provider Mono can't reach) as the report files use
' it: WriteUserlog and the DataTable fills of pmsCheckPharmaRetail, pmsStockChangeWithStripAndTAb,
' FnProductionConversionReport_Detailsub and ProductLedgerBySalesMan_Time_Main. It reaches the same
' SQLite file and Jet SQL translation as the ADODB stand-in.
' The files name it as OleDb.X from inside namespace NorneNor, or through Imports NorneNor.OleDb.
Imports System.Collections.Generic
Imports ADODB

Namespace NorneNor.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend Db As Mono.Data.Sqlite.SqliteConnection
        Public Property ConnectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Db Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Open()
            If Db IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Db = JetSql.OpenDb(ConnectionString)
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then Db.Dispose()
            Db = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ' OleDb binds ? markers by position; the name is not used.
        Public Sub AddWithValue(parameterName As String, value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property CommandText As String = ""
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            If Connection Is Nothing OrElse Connection.Db Is Nothing Then Throw New InvalidOperationException("ExecuteNonQuery requires an open connection.")
            Return Math.Max(JetSql.Run(Connection.Db, CommandText, Parameters.Values, Nothing, Nothing), 0)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Private ReadOnly sql As String
        Private ReadOnly connection As OleDbConnection

        Public Sub New()
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            sql = selectCommandText
            connection = selectConnection
        End Sub

        ' Adds the result's rows to the table, adding the columns it lacks (matched by name without
        ' case); a closed connection is opened for the fill and closed again. Returns the row count.
        Public Function Fill(dataTable As DataTable) As Integer
            Dim wasClosed = connection.Db Is Nothing
            If wasClosed Then connection.Open()
            Try
                Dim names As String() = Nothing
                Dim rows As List(Of Object()) = Nothing
                JetSql.Run(connection.Db, sql, Nothing, names, rows)
                If names Is Nothing Then Return 0
                Dim cols(names.Length - 1) As DataColumn
                For i = 0 To names.Length - 1
                    cols(i) = dataTable.Columns(names(i))
                    If cols(i) Is Nothing Then cols(i) = dataTable.Columns.Add(names(i), GetType(Object))
                Next
                For Each r In rows
                    Dim row = dataTable.NewRow()
                    For i = 0 To r.Length - 1
                        row(cols(i)) = r(i)
                    Next
                    dataTable.Rows.Add(row)
                Next
                Return rows.Count
            Finally
                If wasClosed Then connection.Close()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
