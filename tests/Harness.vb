Imports System.Threading
Imports AxMSHierarchicalFlexGridLib
Imports NorneNor

''' <summary>
''' The host's report window: the entry points fill MSHFlexGrid1 and read Label3.
''' </summary>
Public Class ReportWindow
    Inherits Form
    Public MSHFlexGrid1 As New AxMSHFlexGrid
    Public Label3 As New Label

    Public Sub New()
        Text = "Report"
        Label3.Dock = DockStyle.Top
        MSHFlexGrid1.Dock = DockStyle.Fill
        Controls.Add(MSHFlexGrid1)
        Controls.Add(Label3)
    End Sub

    Public Function Cell(ByVal row As Integer, ByVal col As Integer) As String
        Return MSHFlexGrid1.TextMatrix(row, col)
    End Function

    ''' <summary>The texts of a row's first count cells (all of them when count is left out).</summary>
    Public Function RowCells(ByVal row As Integer, Optional ByVal count As Integer = -1) As String()
        If count < 0 Then count = MSHFlexGrid1.Cols
        Dim cells(count - 1) As String
        For c As Integer = 0 To count - 1
            cells(c) = Cell(row, c)
        Next
        Return cells
    End Function

    ''' <summary>The row whose cell in column col holds text, or -1.</summary>
    Public Function FindRow(ByVal col As Integer, ByVal text As String) As Integer
        For r As Integer = 0 To MSHFlexGrid1.Rows - 1
            If Trim(MSHFlexGrid1.TextMatrix(r, col)) = text Then Return r
        Next
        Return -1
    End Function
End Class

''' <summary>
''' Runs each test on one long-lived thread, as the host's UI thread would, and answers the
''' program's dialogs there as a user would: a timer finds the dialog the report opened, sets its
''' fields and presses its button.
''' </summary>
Public Module Ui
    Private ReadOnly Work As New Concurrent.BlockingCollection(Of Action)
    Private UiThread As Thread
    Private ReadOnly Answers As New Queue(Of KeyValuePair(Of Type, Action(Of Form)))
    Public Answered As Integer

    Public Sub Run(ByVal body As Action)
        If UiThread Is Nothing Then
            UiThread = New Thread(Sub()
                                      For Each a As Action In Work.GetConsumingEnumerable()
                                          a()
                                      Next
                                  End Sub)
            ' The program runs in a day-first locale: its date handling (CStr of a Date cut up with
            ' Mid, "dd/MM/yyyy" texts) expects one.
            UiThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            UiThread.IsBackground = True
            UiThread.SetApartmentState(ApartmentState.STA)
            UiThread.Start()
        End If
        Dim failure As Exception = Nothing
        Dim finished As New ManualResetEvent(False)
        Work.Add(Sub()
                     Dim timer As New Windows.Forms.Timer With {.Interval = 50}
                     AddHandler timer.Tick, AddressOf AnswerOpenDialog
                     timer.Start()
                     Try
                         body()
                     Catch ex As Exception
                         failure = ex
                     Finally
                         timer.Stop()
                         timer.Dispose()
                         Answers.Clear()
                         finished.Set()
                     End Try
                 End Sub)
        If Not finished.WaitOne(120000) Then Throw New TimeoutException("test body did not finish")
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>Queues what the user does when the next dialog of type T opens (Form: any modal dialog, e.g. a message box).</summary>
    Public Sub Answer(Of T As Form)(ByVal act As Action(Of T))
        Answers.Enqueue(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) act(DirectCast(f, T))))
    End Sub

    ''' <summary>The user picks the period in the date dialog and presses OK.</summary>
    Public Sub AnswerDates(ByVal fromDate As Date, ByVal toDate As Date)
        Answer(Of FrmDateDialog)(Sub(f)
                                     f.DTPicker1.Value = fromDate
                                     f.DTPicker2.Value = toDate
                                     f.cmdOK.PerformClick()
                                 End Sub)
    End Sub

    ''' <summary>The user ticks the given rows of the selection form's grids (grid number, row) and presses OK.</summary>
    Public Sub AnswerSelection(ByVal ParamArray ticks As Integer())
        Answer(Of FrmCusparty)(Sub(f)
                                   Dim grids() As AxMSHFlexGrid = {Nothing, f.MSHFlexGrid1, f.MSHFlexGrid2, f.MSHFlexGrid3, f.MSHFlexGrid4}
                                   For i As Integer = 0 To ticks.Length - 2 Step 2
                                       grids(ticks(i)).set_TextMatrix(ticks(i + 1), 1, "1")
                                   Next
                                   f.cmdOK.PerformClick()
                               End Sub)
    End Sub

    Private Sub AnswerOpenDialog(ByVal sender As Object, ByVal e As EventArgs)
        If Answers.Count = 0 Then Return
        For Each f As Form In Application.OpenForms
            If f.Visible AndAlso f.Modal AndAlso Answers.Peek().Key.IsInstanceOfType(f) Then
                Dim act As Action(Of Form) = Answers.Dequeue().Value
                Answered += 1
                act(f)
                Return
            End If
        Next
    End Sub
End Module

''' <summary>
''' A database file made from src/schema.sql, with rows put in by the test.
''' </summary>
Public Class TestDb
    Public ReadOnly FilePath As String
    Public ReadOnly ConnectionString As String

    Public Sub New()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "nornenor-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        FilePath = IO.Path.Combine(dir, "pmstest.accdb")
        ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & FilePath & ";Persist Security Info=False"
        Dim schema As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
        Exec(schema)
    End Sub

    Private Sub New(ByVal path As String, ByVal existing As Boolean)
        FilePath = path
        ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & FilePath & ";Persist Security Info=False"
    End Sub

    ''' <summary>An existing database file.</summary>
    Public Shared Function Open(ByVal path As String) As TestDb
        Return New TestDb(path, True)
    End Function

    ''' <summary>Runs SQLite statements on the file; dates as 'yyyy-MM-dd HH:mm:ss' text.</summary>
    Public Sub Exec(ByVal sql As String)
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & FilePath)
            cn.Open()
            Using cmd As Mono.Data.Sqlite.SqliteCommand = cn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Scalar(ByVal sql As String) As Object
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & FilePath)
            cn.Open()
            Using cmd As Mono.Data.Sqlite.SqliteCommand = cn.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Class
