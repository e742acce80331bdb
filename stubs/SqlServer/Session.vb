' Part of the SQL Server stand-in: one client connection, from PRELOGIN and LOGIN7 to the batches,
' remote procedure calls, transactions and bulk loads that follow.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class Session
    Private Const PACKET_SIZE As Integer = 4096

    Private ReadOnly m_tcClient As TcpClient
    Private ReadOnly m_nsStream As NetworkStream
    Private m_strDatabase As String
    Private m_scnDb As SqliteConnection
    Private m_engEngine As Engine
    Private m_strBulkTable As String
    Private m_lngTransaction As Long

    Public Sub New(tcClient As TcpClient)
        m_tcClient = tcClient
        m_nsStream = tcClient.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim intType As Integer
                Dim blnReset As Boolean
                Dim abytMessage As Byte() = ReadMessage(intType, blnReset)
                If abytMessage Is Nothing Then Exit Do
                If blnReset Then ResetDatabase()
                Dim twAnswer As New TdsWriter
                If blnReset Then twAnswer.EnvChange(18, {}, {})
                Select Case intType
                    Case &H12 : SendMessage(PreLoginAnswer())
                    Case &H10 : Login(New TdsReader(abytMessage), twAnswer)
                    Case &H1 : Batch(New TdsReader(abytMessage), twAnswer)
                    Case &H3 : RemoteCall(New TdsReader(abytMessage), twAnswer)
                    Case &HE : TransactionRequest(New TdsReader(abytMessage), twAnswer)
                    Case &H7 : BulkLoad(New TdsReader(abytMessage), twAnswer)
                    ' An attention is only acknowledged with a DONE that carries the attention
                    ' flag; unlike SQL Server, nothing is cancelled, because the previous request
                    ' has already been answered in full before this message is read.
                    Case &H6 : twAnswer.Done(&HFD, &H20, 0, 0)
                    Case Else : Throw New InvalidDataException("Unknown message type " & intType)
                End Select
                If intType <> &H12 Then SendMessage(twAnswer.ToArray())
            Loop
        Catch ex As IOException
            ' The client closed the connection.
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            m_scnDb?.Dispose()
            m_tcClient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets up to the one marked end-of-message; Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByRef intType As Integer, ByRef blnReset As Boolean) As Byte()
        Dim msMessage As New MemoryStream
        Dim abytHeader(7) As Byte
        Dim blnFirst As Boolean = True
        Do
            If Not ReadFully(abytHeader, 8) Then Return Nothing
            If blnFirst Then
                intType = abytHeader(0)
                blnReset = (abytHeader(1) And &H8) <> 0
                blnFirst = False
            End If
            Dim intLength As Integer = (CInt(abytHeader(2)) << 8) Or abytHeader(3)
            Dim abytBody(intLength - 9) As Byte
            If Not ReadFully(abytBody, intLength - 8) Then Return Nothing
            msMessage.Write(abytBody, 0, abytBody.Length)
            If (abytHeader(1) And &H1) <> 0 Then Return msMessage.ToArray()
        Loop
    End Function

    Private Function ReadFully(abytBuffer As Byte(), intCount As Integer) As Boolean
        Dim intRead As Integer = 0
        While intRead < intCount
            Dim intNow As Integer = m_nsStream.Read(abytBuffer, intRead, intCount - intRead)
            If intNow = 0 Then Return False
            intRead += intNow
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a tabular result (type 4), split into packets.
    ''' </summary>
    Private Sub SendMessage(abytMessage As Byte())
        Dim intOffset As Integer = 0
        Dim intPacket As Integer = 1
        Do
            Dim intChunk As Integer = Math.Min(PACKET_SIZE - 8, abytMessage.Length - intOffset)
            Dim blnLast As Boolean = intOffset + intChunk >= abytMessage.Length
            Dim abytPacket(intChunk + 7) As Byte
            abytPacket(0) = 4
            abytPacket(1) = CByte(If(blnLast, 1, 0))
            abytPacket(2) = CByte((intChunk + 8) >> 8)
            abytPacket(3) = CByte((intChunk + 8) And &HFF)
            ' Bytes 4 and 5, the SPID, stay zero, where SQL Server puts the session's id.
            abytPacket(6) = CByte(intPacket And &HFF)
            Array.Copy(abytMessage, intOffset, abytPacket, 8, intChunk)
            m_nsStream.Write(abytPacket, 0, abytPacket.Length)
            intOffset += intChunk
            intPacket += 1
            If blnLast Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' VERSION, ENCRYPTION = not supported (so no TLS at all), INSTOPT, THREADID, MARS.
    ''' </summary>
    Private Shared Function PreLoginAnswer() As Byte()
        Dim aabytOptions As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim twAnswer As New TdsWriter
        Dim intOffset As Integer = aabytOptions.Length * 5 + 1
        For intOption As Integer = 0 To aabytOptions.Length - 1
            twAnswer.U8(intOption)
            twAnswer.U8(intOffset >> 8) : twAnswer.U8(intOffset And &HFF)
            twAnswer.U8(0) : twAnswer.U8(aabytOptions(intOption).Length)
            intOffset += aabytOptions(intOption).Length
        Next
        twAnswer.U8(&HFF)
        For Each abytOption In aabytOptions
            twAnswer.Bytes(abytOption)
        Next
        Return twAnswer.ToArray()
    End Function

    ''' <summary>
    ''' Any login is accepted; the database named in it is opened.
    ''' </summary>
    Private Sub Login(trLogin As TdsReader, twAnswer As TdsWriter)
        ' Only the database name is read from LOGIN7; the user name, password and requested TDS
        ' version are ignored.
        trLogin.Position = 68
        Dim intOffset As Integer = trLogin.U16()
        Dim intLength As Integer = trLogin.U16()
        trLogin.Position = intOffset
        m_strDatabase = trLogin.Text(intLength)
        If m_strDatabase.Length = 0 Then m_strDatabase = "master"
        ResetDatabase()

        twAnswer.EnvChangeText(1, m_strDatabase, "master")
        twAnswer.EnvChange(7, TdsWriter.Collation, {})
        Dim strProgram As String = "Microsoft SQL Server"
        twAnswer.U8(&HAD)
        twAnswer.U16(1 + 4 + 1 + 2 * strProgram.Length + 4)
        twAnswer.U8(1)
        twAnswer.Bytes({&H74, 0, 0, &H4})
        twAnswer.BVarChar(strProgram)
        twAnswer.Bytes({16, 0, 0, 0})
        twAnswer.EnvChangeText(4, PACKET_SIZE.ToString(), PACKET_SIZE.ToString())
        twAnswer.Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' A new or reset connection starts on a fresh SQLite connection: no transaction, no temp tables.
    ''' </summary>
    Private Sub ResetDatabase()
        m_scnDb?.Dispose()
        m_scnDb = Program.OpenDatabase(m_strDatabase)
        m_engEngine = New Engine(m_scnDb)
        m_lngTransaction = 0
    End Sub

    Private Sub Batch(trBatch As TdsReader, twAnswer As TdsWriter)
        trBatch.SkipAllHeaders()
        Dim strSql As String = trBatch.Text((trBatch.Remaining) \ 2)
        Dim mtBulkInfo As Match = Regex.Match(strSql, "^\s*select @@trancount; SET FMTONLY ON select \* from (.+?) SET FMTONLY OFF", RegexOptions.IgnoreCase)
        Dim mtInsertBulk As Match = Regex.Match(strSql, "^\s*insert bulk (\S+) \(", RegexOptions.IgnoreCase)
        If mtBulkInfo.Success Then
            BulkInfo(mtBulkInfo.Groups(1).Value, twAnswer)
        ElseIf mtInsertBulk.Success Then
            ' Only the table name is kept; the column list and options of insert bulk are not
            ' checked against the table as SQL Server does.
            m_strBulkTable = mtInsertBulk.Groups(1).Value
            twAnswer.Done(&HFD, 0, 0, 0)
        Else
            Answer(strSql, New Dictionary(Of String, Object), twAnswer, False)
        End If
    End Sub

    ''' <summary>
    ''' sp_executesql: the statement, the parameter declarations, then the parameters.
    ''' </summary>
    Private Sub RemoteCall(trCall As TdsReader, twAnswer As TdsWriter)
        trCall.SkipAllHeaders()
        Dim intNameLength As Integer = trCall.U16()
        ' A procedure given by id maps to sp_executesql only for id 10; every other id, such as
        ' sp_prepare's, and every named procedure is rejected below, where SQL Server would run
        ' it.
        Dim strProcedure As String = If(intNameLength = &HFFFF, If(trCall.U16() = 10, "sp_executesql", "?"), trCall.Text(intNameLength))
        trCall.U16()
        Dim lstValues As New List(Of KeyValuePair(Of String, Object))
        While Not trCall.AtEnd
            Dim strName As String = trCall.BVarChar()
            trCall.U8()
            lstValues.Add(New KeyValuePair(Of String, Object)(strName, trCall.Value(trCall.TypeInfo())))
        End While
        If Not strProcedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            twAnswer.Error("Could not find stored procedure '" & strProcedure & "'.")
            twAnswer.Done(&HFE, 2, 0, 0)
            Return
        End If
        Dim dicParams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each kvpValue In lstValues.Skip(2)
            dicParams(kvpValue.Key) = kvpValue.Value
        Next
        Answer(CStr(lstValues(0).Value), dicParams, twAnswer, True)
    End Sub

    ''' <summary>
    ''' Runs a batch and writes its results; an error ends it as a SQL error.
    ''' </summary>
    Private Sub Answer(strSql As String, dicParams As Dictionary(Of String, Object), twAnswer As TdsWriter, blnProcedure As Boolean)
        Dim intDoneToken As Integer = If(blnProcedure, &HFF, &HFD)
        Try
            For Each srResult In m_engEngine.Execute(strSql, dicParams)
                If srResult.Columns IsNot Nothing Then
                    WriteRows(srResult, twAnswer)
                    twAnswer.Done(intDoneToken, &H11, &HC1, srResult.Rows.Count)
                ElseIf srResult.Count >= 0 Then
                    twAnswer.Done(intDoneToken, &H11, 0, srResult.Count)
                End If
            Next
            If blnProcedure Then
                twAnswer.U8(&H79) : twAnswer.I32(0)
                twAnswer.Done(&HFE, 0, 0, 0)
            Else
                twAnswer.Done(&HFD, 0, 0, 0)
            End If
        Catch ex As Exception
            Console.Error.WriteLine("Error: " & ex.Message & Environment.NewLine & "in: " & strSql)
            twAnswer.Error(ex.Message)
            twAnswer.Done(If(blnProcedure, &HFE, &HFD), 2, 0, 0)
        End Try
    End Sub

    Private Shared Sub WriteRows(srResult As StatementResult, twAnswer As TdsWriter)
        twAnswer.ColMetadata(srResult.Columns)
        For Each aobjRow In srResult.Rows
            twAnswer.U8(&HD1)
            For intColumn As Integer = 0 To srResult.Columns.Count - 1
                twAnswer.Value(srResult.Columns(intColumn).Type, aobjRow(intColumn))
            Next
        Next
    End Sub

    ''' <summary>
    ''' SqlBulkCopy's first batch: the transaction count, the table's columns (no rows) and their
    ''' collations.
    ''' </summary>
    Private Sub BulkInfo(strTable As String, twAnswer As TdsWriter)
        Dim srCount As New StatementResult With {.Columns = New List(Of ResultColumn) From {New ResultColumn With {.Name = "", .Type = New SqlType(SqlType.Kinds.Int)}}}
        srCount.Rows.Add({CObj(If(m_lngTransaction <> 0, 1, 0))})
        WriteRows(srCount, twAnswer)
        twAnswer.Done(&HFD, &H11, &HC1, 1)

        Dim srColumns As StatementResult = m_engEngine.TableColumns(strTable)
        WriteRows(srColumns, twAnswer)
        twAnswer.Done(&HFD, &H11, &HC1, 0)

        Dim srCollations As New StatementResult With {.Columns = New List(Of ResultColumn) From {
            New ResultColumn With {.Name = "colid", .Type = New SqlType(SqlType.Kinds.Int)},
            New ResultColumn With {.Name = "name", .Type = New SqlType(SqlType.Kinds.String)},
            New ResultColumn With {.Name = "tds_collation", .Type = New SqlType(SqlType.Kinds.Binary)},
            New ResultColumn With {.Name = "collation_name", .Type = New SqlType(SqlType.Kinds.String)}}}
        For intColumn As Integer = 0 To srColumns.Columns.Count - 1
            ' Both collation columns are always NULL, where SQL Server reports each column's
            ' collation.
            srCollations.Rows.Add({CObj(intColumn + 1), srColumns.Columns(intColumn).Name, Nothing, Nothing})
        Next
        WriteRows(srCollations, twAnswer)
        twAnswer.Done(&HFD, &H10, &HC1, srCollations.Rows.Count)
    End Sub

    ''' <summary>
    ''' The rows of a bulk load: COLMETADATA, ROW tokens and DONE, into the table of the last
    ''' "insert bulk".
    ''' </summary>
    Private Sub BulkLoad(trLoad As TdsReader, twAnswer As TdsWriter)
        Try
            If trLoad.U8() <> &H81 Then Throw New InvalidDataException("Bulk load without column metadata")
            Dim lstNames As New List(Of String)
            Dim lstTypes As New List(Of InputType)
            Dim intColumns As Integer = trLoad.U16()
            For intColumn As Integer = 1 To intColumns
                ' The column user types and flags are skipped, so the nullability and identity
                ' that the client sends play no part in the insert.
                trLoad.I32()
                trLoad.U16()
                lstTypes.Add(trLoad.TypeInfo())
                lstNames.Add(trLoad.BVarChar())
            Next
            Dim lstRows As New List(Of Object())
            While trLoad.U8() = &HD1
                lstRows.Add(lstTypes.Select(Function(itType) trLoad.Value(itType)).ToArray())
            End While
            m_engEngine.BulkInsert(m_strBulkTable, lstNames, lstRows)
            twAnswer.Done(&HFD, &H10, 0, lstRows.Count)
        Catch ex As Exception
            Console.Error.WriteLine("Bulk load error: " & ex.Message)
            twAnswer.Error(ex.Message)
            twAnswer.Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Begin (5), commit (7) and rollback (8) of a local transaction.
    ''' </summary>
    Private Sub TransactionRequest(trRequest As TdsReader, twAnswer As TdsWriter)
        trRequest.SkipAllHeaders()
        Dim intRequest As Integer = trRequest.U16()
        Dim abytOld As Byte() = BitConverter.GetBytes(m_lngTransaction)
        Try
            Select Case intRequest
                Case 5
                    m_engEngine.Execute("BEGIN TRANSACTION", Nothing, True)
                    m_lngTransaction = Threading.Interlocked.Increment(ms_lngLastTransaction)
                    twAnswer.EnvChange(8, BitConverter.GetBytes(m_lngTransaction), {})
                Case 7, 8
                    m_engEngine.Execute(If(intRequest = 7, "COMMIT", "ROLLBACK"), Nothing, True)
                    m_lngTransaction = 0
                    twAnswer.EnvChange(If(intRequest = 7, 9, 10), {}, abytOld)
                Case Else
                    ' Only begin, commit and rollback are handled; save points and the
                    ' distributed-transaction requests that SQL Server accepts throw here.
                    Throw New NotSupportedException("Unsupported transaction request " & intRequest)
            End Select
            twAnswer.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            twAnswer.Error(ex.Message)
            twAnswer.Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Private Shared ms_lngLastTransaction As Long
End Class
