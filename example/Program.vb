Imports AxMSHierarchicalFlexGridLib

''' <summary>
''' Does the host program's part: makes the database from the schema when the file is missing,
''' opens the report window and calls the named entry point with it, as the host would.
''' Usage: NorneNor.Example.exe database-file entry-point
''' </summary>
Module Program

    Public Class ReportWindow
        Inherits Form
        Public MSHFlexGrid1 As New AxMSHFlexGrid
        Public Label3 As New Label

        Public Sub New()
            Text = "Report"
            Width = 1000
            Height = 600
            Label3.Dock = DockStyle.Top
            MSHFlexGrid1.Dock = DockStyle.Fill
            Controls.Add(MSHFlexGrid1)
            Controls.Add(Label3)
        End Sub
    End Class

    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: NorneNor.Example.exe database-file entry-point")
            Environment.Exit(2)
        End If
        Dim dbfile As String = IO.Path.GetFullPath(args(0))
        If Not IO.File.Exists(dbfile) Then
            Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & dbfile)
                cn.Open()
                Using cmd As Mono.Data.Sqlite.SqliteCommand = cn.CreateCommand()
                    cmd.CommandText = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        Dim constring As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & dbfile
        NorneNor.SK_ModGlobal.G_con.Open(constring)
        NorneNor.Module1.AdoConnectionString = constring

        Dim window As New ReportWindow
        window.Show()
        Dim DispRecord(20, 30) As Object
        CallByName(New NorneNor.ReportEssReport2Net, args(1), CallType.Method, window, constring, False, Today, Today, 0, DispRecord, "")
        Application.Run(window)
    End Sub

End Module
