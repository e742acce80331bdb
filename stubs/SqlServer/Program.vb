' Stand-in for SQL Server, which can't be had here: it speaks TDS on 127.0.0.1 so that the program's
' own System.Data.SqlClient code runs unchanged, and hands the work on to SQLite. The database named
' at login is the SQLite file DATAFOLDER/NAME.db, made when missing.
'
'   mono SqlServer.exe PORT DATAFOLDER [NAME=script.sql ...]
'
' A NAME=script.sql argument runs that T-SQL script (batches split by GO lines, -- comment lines
' left out), through the same translation, on a database whose file does not exist yet.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

Module Program
    Public DataFolder As String

    Sub Main(astrArgs As String())
        If astrArgs.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer.exe PORT DATAFOLDER [NAME=script.sql ...]")
            Environment.Exit(2)
        End If
        DataFolder = Path.GetFullPath(astrArgs(1))
        Directory.CreateDirectory(DataFolder)
        SqlFunctions.Register()

        For Each strArg In astrArgs.Skip(2)
            Dim intEquals As Integer = strArg.IndexOf("="c)
            Dim strName As String = strArg.Substring(0, intEquals)
            If Not File.Exists(DatabaseFile(strName)) Then
                Using scnDb As SqliteConnection = OpenDatabase(strName)
                    Dim engScript As New Engine(scnDb)
                    For Each strBatch In Text.RegularExpressions.Regex.Split(Text.RegularExpressions.Regex.Replace(File.ReadAllText(strArg.Substring(intEquals + 1)), "^\s*--.*$", "", Text.RegularExpressions.RegexOptions.Multiline), "^\s*GO\s*$",
                                                                              Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If strBatch.Trim().Length > 0 Then engScript.Execute(strBatch, New Dictionary(Of String, Object))
                    Next
                End Using
            End If
        Next

        Dim tlListener As New TcpListener(IPAddress.Loopback, Integer.Parse(astrArgs(0)))
        tlListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & astrArgs(0) & ", data in " & DataFolder)
        Do
            Dim tcClient As TcpClient = tlListener.AcceptTcpClient()
            Dim thSession As New Threading.Thread(Sub() Call New Session(tcClient).Run()) With {.IsBackground = True}
            thSession.Start()
        Loop
    End Sub

    Public Function DatabaseFile(strName As String) As String
        Return Path.Combine(DataFolder, strName & ".db")
    End Function

    Public Function OpenDatabase(strName As String) As SqliteConnection
        Dim scnDb As New SqliteConnection("Data Source=" & DatabaseFile(strName) & ";Version=3;Default Timeout=30")
        scnDb.Open()
        Return scnDb
    End Function
End Module
