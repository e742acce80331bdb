' Part of the SQL Server stand-in: runs a T-SQL batch on SQLite. Each construct that this program
' sends and SQLite lacks is rewritten once; anything else is handed to SQLite as it is, and SQLite's
' error comes back as a SQL error.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' One statement's outcome: rows with their columns, or a count of rows affected (-1: none).
''' </summary>
Public Class StatementResult
    Public Columns As List(Of ResultColumn)
    Public ReadOnly Rows As New List(Of Object())
    Public Count As Long = -1
End Class

Public Class Engine
    Private Const OPTIONS As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Private ReadOnly m_scnDb As SqliteConnection
    ''' <summary>
    ''' Tables whose identity does not start at 1: the column, its seed and its step. A bulk load
    ''' numbers these itself, e.g. #Source's [__RecordIndex__] from 0 in upload order.
    ''' </summary>
    Private ReadOnly m_dicIdentities As New Dictionary(Of String, Tuple(Of String, Long, Long))(StringComparer.OrdinalIgnoreCase)
    Private m_dicParams As Dictionary(Of String, Object)

    Public Sub New(scnDb As SqliteConnection)
        m_scnDb = scnDb
    End Sub

    ''' <summary>
    ''' Runs the statements of a batch (separated by ";") with its parameters. With blnRaw the text
    ''' goes to SQLite untranslated.
    ''' </summary>
    Public Function Execute(strSql As String, dicParams As Dictionary(Of String, Object), Optional blnRaw As Boolean = False) As List(Of StatementResult)
        m_dicParams = If(dicParams, New Dictionary(Of String, Object))
        Dim lstResults As New List(Of StatementResult)
        If blnRaw Then
            NonQuery(strSql)
            Return lstResults
        End If
        Dim lstTableVariables As New List(Of String)
        Try
            For Each strStatement In SplitStatements(strSql)
                lstResults.Add(ExecuteStatement(strStatement, lstTableVariables))
            Next
        Finally
            For Each strVariable In lstTableVariables
                NonQuery("DROP TABLE IF EXISTS temp.[" & strVariable & "]")
            Next
        End Try
        Return lstResults
    End Function

    Private Function ExecuteStatement(strStatement As String, lstTableVariables As List(Of String)) As StatementResult
        Dim mtDeclare As Match = Regex.Match(strStatement, "^DECLARE\s+(@\w+)\s+TABLE\s*\((.*)\)$", OPTIONS)
        If mtDeclare.Success Then
            lstTableVariables.Add(mtDeclare.Groups(1).Value)
            NonQuery("DROP TABLE IF EXISTS temp.[" & mtDeclare.Groups(1).Value & "]")
            NonQuery("CREATE TEMP TABLE [" & mtDeclare.Groups(1).Value & "] (" & Translate(mtDeclare.Groups(2).Value, lstTableVariables) & ")")
            Return New StatementResult
        End If

        Dim strSql As String = Translate(strStatement, lstTableVariables)
        ' A statement starting with WITH falls through to NonQuery, so a common table expression
        ' ending in SELECT returns no rows here, while SQL Server returns its result set.
        Dim strKeyword As String = Regex.Match(strSql, "^\w+").Value.ToUpperInvariant()
        Select Case strKeyword
            Case "SELECT" : Return Query(strSql)
            Case "MERGE" : Return Merge(strSql)
            Case "CREATE" : strSql = CreateTable(strSql)
            Case "ALTER" : strSql = Regex.Replace(strSql, "^ALTER\s+TABLE\s+(\S+)\s+ADD\s+(?!COLUMN\b)", "ALTER TABLE $1 ADD COLUMN ", OPTIONS)
            Case "INSERT"
                Dim mtOutput As Match = Regex.Match(strSql, "^INSERT\s+INTO\s+(\S+)\s*\((.*?)\)\s*OUTPUT\s+INSERTED\.(\S+)\s+INTO\s+(\S+)\s*VALUES\s*\((.*)\)$", OPTIONS)
                If mtOutput.Success Then
                    ' Only the last row inserted is written to the OUTPUT table, and Count is
                    ' fixed at 1, whereas SQL Server outputs and counts every row of a multi-row
                    ' VALUES list.
                    NonQuery("INSERT INTO " & mtOutput.Groups(1).Value & " (" & mtOutput.Groups(2).Value & ") VALUES (" & mtOutput.Groups(5).Value & ")")
                    NonQuery("INSERT INTO " & mtOutput.Groups(4).Value & " SELECT " & mtOutput.Groups(3).Value & " FROM " & mtOutput.Groups(1).Value & " WHERE rowid = last_insert_rowid()")
                    Return New StatementResult With {.Count = 1}
                End If
                Return New StatementResult With {.Count = NonQuery(strSql)}
            Case "DELETE"
                Dim mtJoin As Match = Regex.Match(strSql, "^DELETE\s+(\w+)\s+FROM\s+(\S+)\s+(?:AS\s+)?(\w+)\s+((?:INNER\s+)?JOIN\s.*)$", OPTIONS)
                If mtJoin.Success Then
                    strSql = "DELETE FROM " & mtJoin.Groups(2).Value & " WHERE rowid IN (SELECT " & mtJoin.Groups(3).Value & ".rowid FROM " &
                             mtJoin.Groups(2).Value & " AS " & mtJoin.Groups(3).Value & " " & mtJoin.Groups(4).Value & ")"
                End If
                Return New StatementResult With {.Count = NonQuery(strSql)}
            Case "UPDATE" : Return New StatementResult With {.Count = NonQuery(strSql)}
        End Select
        NonQuery(strSql)
        Return New StatementResult
    End Function

    ''' <summary>
    ''' Rewrites the T-SQL forms that SQLite spells otherwise: N'' literals, #temp names, ISNULL,
    ''' SUBSTRING, the date part of DATEADD/DATEDIFF, + on strings, TOP, (MAX), table variables and
    ''' INFORMATION_SCHEMA.COLUMNS. String literals are left as they are.
    ''' </summary>
    Private Function Translate(strSql As String, lstTableVariables As List(Of String)) As String
        Dim lstLiterals As New List(Of String)
        Dim strText As String = Regex.Replace(strSql, "(?<![\w\]])N?('(?:[^']|'')*')", Function(m)
                                                                                     lstLiterals.Add(m.Groups(1).Value)
                                                                                     Return ChrW(1) & (lstLiterals.Count - 1) & ChrW(1)
                                                                                 End Function)
        strText = Regex.Replace(strText, "(?<![\w\[])#(\w+)", "[#$1]")
        strText = Regex.Replace(strText, "\bISNULL\s*\(", "IFNULL(", OPTIONS)
        strText = Regex.Replace(strText, "\bSUBSTRING\s*\(", "SUBSTR(", OPTIONS)
        strText = Regex.Replace(strText, "\b(DATEADD|DATEDIFF)\s*\(\s*(\w+)\s*,", "$1('$2',", OPTIONS)
        ' Only a + next to a string literal or CHAR(...) becomes ||. SQLite's + on two string
        ' columns adds them as numbers, where SQL Server would concatenate them.
        strText = Regex.Replace(strText, "(\x01\d+\x01|CHAR\s*\(\s*\d+\s*\))\s*\+", "$1 ||", OPTIONS)
        strText = Regex.Replace(strText, "\+\s*(\x01\d+\x01|CHAR\s*\()", "|| $1", OPTIONS)
        strText = Regex.Replace(strText, "\(\s*MAX\s*\)", "(-1)", OPTIONS)
        Dim mtTop As Match = Regex.Match(strText, "^(\s*SELECT\s+)TOP\s*\(\s*(\d+)\s*\)", OPTIONS)
        If mtTop.Success Then strText = mtTop.Groups(1).Value & strText.Substring(mtTop.Length) & " LIMIT " & mtTop.Groups(2).Value
        For Each strVariable In lstTableVariables
            strText = Regex.Replace(strText, Regex.Escape(strVariable) & "\b", "[" & strVariable & "]")
        Next
        If Regex.IsMatch(strText, "\[?INFORMATION_SCHEMA\]?\.\[?COLUMNS\]?", OPTIONS) Then
            FillInformationSchema()
            strText = Regex.Replace(strText, "\[?INFORMATION_SCHEMA\]?\.\[?COLUMNS\]?", "temp.[INFORMATION_SCHEMA_COLUMNS]", OPTIONS)
        End If
        Return Regex.Replace(strText, "\x01(\d+)\x01", Function(m) lstLiterals(Integer.Parse(m.Groups(1).Value)))
    End Function

    ''' <summary>
    ''' CREATE TABLE: a #name is a TEMP table, and an IDENTITY column becomes SQLite's INTEGER
    ''' PRIMARY KEY (AUTOINCREMENT when it counts from 1).
    ''' </summary>
    Private Function CreateTable(strSql As String) As String
        Dim mtCreate As Match = Regex.Match(strSql, "^CREATE\s+TABLE\s+(\S+)\s*\((.*)\)$", OPTIONS)
        If Not mtCreate.Success Then Return strSql
        Dim strTable As String = mtCreate.Groups(1).Value
        m_dicIdentities.Remove(Unbracket(strTable))
        Dim lstDefinitions As List(Of String) = SplitTopLevel(mtCreate.Groups(2).Value, ","c)
        Dim strIdentity As String = Nothing
        For intDefinition As Integer = 0 To lstDefinitions.Count - 1
            Dim mtIdentity As Match = Regex.Match(lstDefinitions(intDefinition), "^\s*(\S+)\s+\w+.*?IDENTITY\s*\(\s*(-?\d+)\s*,\s*(-?\d+)\s*\)", OPTIONS)
            If mtIdentity.Success Then
                strIdentity = mtIdentity.Groups(1).Value
                Dim lngSeed As Long = Long.Parse(mtIdentity.Groups(2).Value)
                Dim lngStep As Long = Long.Parse(mtIdentity.Groups(3).Value)
                ' A seed or step other than 1 is applied only by BulkInsert. An ordinary INSERT
                ' gets SQLite's next rowid (1 in an empty table), where SQL Server would start at
                ' the seed.
                lstDefinitions(intDefinition) = strIdentity & " INTEGER PRIMARY KEY" & If(lngSeed = 1 AndAlso lngStep = 1, " AUTOINCREMENT", "")
                If lngSeed <> 1 OrElse lngStep <> 1 Then m_dicIdentities(Unbracket(strTable)) = Tuple.Create(strIdentity, lngSeed, lngStep)
            End If
        Next
        If strIdentity IsNot Nothing Then
            lstDefinitions.RemoveAll(Function(d) Regex.IsMatch(d, "^\s*PRIMARY\s+KEY\s*\(\s*" & Regex.Escape(strIdentity) & "\s*\)\s*$", OPTIONS))
        End If
        Return "CREATE " & If(strTable.StartsWith("[#"), "TEMP ", "") & "TABLE " & strTable & " (" & String.Join(", ", lstDefinitions) & ")"
    End Function

    ''' <summary>
    ''' MERGE INTO target AS d USING source AS s ON (...), with WHEN NOT MATCHED [BY TARGET] THEN
    ''' INSERT, WHEN NOT MATCHED BY SOURCE [AND ...] THEN DELETE, WHEN MATCHED [AND ...] THEN UPDATE
    ''' SET, and OUTPUT ... INTO a table variable. Source rows are taken in order.
    ''' </summary>
    Private Function Merge(strSql As String) As StatementResult
        Dim mtHead As Match = Regex.Match(strSql, "^MERGE\s+INTO\s+(\S+)\s+AS\s+(\w+)\s+USING\s+(\S+)\s+AS\s+(\w+)\s+ON\s+(.*?)\s*(?=\bWHEN\b|\bOUTPUT\b|$)", OPTIONS)
        If Not mtHead.Success Then Throw New NotSupportedException("Unsupported MERGE form")
        Dim strTarget As String = mtHead.Groups(1).Value, strD As String = mtHead.Groups(2).Value
        Dim strSource As String = mtHead.Groups(3).Value, strS As String = mtHead.Groups(4).Value
        Dim strOn As String = mtHead.Groups(5).Value
        Dim mtInsert As Match = Regex.Match(strSql, "WHEN\s+NOT\s+MATCHED(?:\s+BY\s+TARGET)?\s+THEN\s+INSERT\s*\((.*?)\)\s*VALUES\s*\((.*?)\)\s*(?=\bWHEN\b|\bOUTPUT\b|$)", OPTIONS)
        Dim mtDelete As Match = Regex.Match(strSql, "WHEN\s+NOT\s+MATCHED\s+BY\s+SOURCE(?:\s+AND\s+(.*?))?\s+THEN\s+DELETE", OPTIONS)
        Dim mtUpdate As Match = Regex.Match(strSql, "WHEN\s+MATCHED(?:\s+AND\s+(.*?))?\s+THEN\s+UPDATE\s+SET\s+(.*?)\s*(?=\bWHEN\b|\bOUTPUT\b|$)", OPTIONS)
        ' OUTPUT without INTO is not matched, so the MERGE returns no rows, unlike SQL Server,
        ' which returns the OUTPUT rows as a result set.
        Dim mtOutput As Match = Regex.Match(strSql, "\bOUTPUT\s+(.*?)\s+INTO\s+(\S+)\s*$", OPTIONS)
        Dim strPair As String = " FROM " & strTarget & " AS " & strD & ", " & strSource & " AS " & strS & " WHERE "

        Dim resResult As New StatementResult With {.Count = 0}
        Dim actOutput = Sub(strAction As String, objTarget As Object, objSource As Object)
                            resResult.Count += 1
                            If Not mtOutput.Success Then Return
                            Dim strColumns As String = Regex.Replace(mtOutput.Groups(1).Value, "\$action", "'" & strAction & "'", OPTIONS)
                            If objTarget Is Nothing Then
                                strColumns = Regex.Replace(strColumns, "\b(INSERTED|" & strS & ")\.(\[[^\]]+\]|\w+)", "NULL", OPTIONS)
                                NonQuery("INSERT INTO " & mtOutput.Groups(2).Value & " SELECT " & strColumns)
                            Else
                                strColumns = Regex.Replace(strColumns, "\bINSERTED\.", "__inserted.", OPTIONS)
                                NonQuery("INSERT INTO " & mtOutput.Groups(2).Value & " SELECT " & strColumns & " FROM " & strTarget & " AS __inserted, " &
                                         strSource & " AS " & strS & " WHERE __inserted.rowid = " & CStr(objTarget) & " AND " & strS & ".rowid = " & CStr(objSource))
                            End If
                        End Sub

        Dim hsMatched As New HashSet(Of Long)
        For Each lngSource As Long In Query("SELECT rowid FROM " & strSource & " ORDER BY rowid").Rows.Select(Function(r) Convert.ToInt64(r(0))).ToList()
            Dim lstTargets As List(Of Long) = Query("SELECT " & strD & ".rowid" & strPair & strS & ".rowid = " & lngSource & " AND (" & strOn & ")").Rows.Select(Function(r) Convert.ToInt64(r(0))).ToList()
            If lstTargets.Count = 0 Then
                If mtInsert.Success Then
                    NonQuery("INSERT INTO " & strTarget & " (" & mtInsert.Groups(1).Value & ") SELECT " & mtInsert.Groups(2).Value & " FROM " & strSource & " AS " & strS & " WHERE " & strS & ".rowid = " & lngSource)
                    actOutput("INSERT", Convert.ToInt64(Query("SELECT last_insert_rowid()").Rows(0)(0)), lngSource)
                End If
                Continue For
            End If
            ' A target row matched by several source rows is updated once for each of them here,
            ' while SQL Server raises an error instead.
            For Each lngTarget In lstTargets
                hsMatched.Add(lngTarget)
                Dim strWhere As String = strD & ".rowid = " & lngTarget & " AND " & strS & ".rowid = " & lngSource
                If Not mtUpdate.Success OrElse (mtUpdate.Groups(1).Success AndAlso Query("SELECT 1" & strPair & strWhere & " AND (" & mtUpdate.Groups(1).Value & ")").Rows.Count = 0) Then Continue For
                Dim lstSets As New List(Of String)
                For Each strSet In SplitTopLevel(mtUpdate.Groups(2).Value, ","c)
                    Dim mtSet As Match = Regex.Match(strSet, "^\s*(?:\w+\.)?(\S+)\s*=\s*(.*)$", OPTIONS)
                    lstSets.Add(mtSet.Groups(1).Value & " = (SELECT " & mtSet.Groups(2).Value & strPair & strWhere & ")")
                Next
                NonQuery("UPDATE " & strTarget & " SET " & String.Join(", ", lstSets) & " WHERE rowid = " & lngTarget)
                actOutput("UPDATE", lngTarget, lngSource)
            Next
        Next
        If mtDelete.Success Then
            Dim strCondition As String = If(mtDelete.Groups(1).Success, " WHERE (" & mtDelete.Groups(1).Value & ")", "")
            For Each lngTarget In Query("SELECT " & strD & ".rowid FROM " & strTarget & " AS " & strD & strCondition).Rows.Select(Function(r) Convert.ToInt64(r(0))).ToList()
                If hsMatched.Contains(lngTarget) Then Continue For
                ' The output SELECT for a DELETE has no FROM, so it cannot refer to the removed
                ' row's DELETED columns as SQL Server allows.
                actOutput("DELETE", Nothing, Nothing)
                NonQuery("DELETE FROM " & strTarget & " WHERE rowid = " & lngTarget)
            Next
        End If
        Return resResult
    End Function

    ''' <summary>
    ''' The columns of a table, with no rows, as SqlBulkCopy asks for them; an INTEGER PRIMARY KEY is
    ''' the identity.
    ''' </summary>
    Public Function TableColumns(strTable As String) As StatementResult
        Dim strName As String = Unbracket(Translate(strTable, New List(Of String)))
        Dim resInfo As StatementResult = Query("PRAGMA table_info([" & strName & "])")
        Return New StatementResult With {.Columns = resInfo.Rows.Select(Function(r) New ResultColumn With {
            .Name = CStr(r(1)),
            .Type = If(SqlType.FromDeclared(CStr(r(2))), New SqlType(SqlType.Kinds.String)),
            .Identity = CStr(r(2)).Equals("INTEGER", StringComparison.OrdinalIgnoreCase) AndAlso Convert.ToInt64(r(5)) = 1}).ToList()}
    End Function

    ''' <summary>
    ''' Inserts the rows of a bulk load; an identity that does not count from 1 is numbered here.
    ''' </summary>
    Public Sub BulkInsert(strTable As String, lstNames As List(Of String), lstRows As List(Of Object()))
        Dim strName As String = Unbracket(Translate(strTable, New List(Of String)))
        Dim lstColumns As List(Of String) = lstNames.Select(Function(n) "[" & n & "]").ToList()
        Dim tplIdentity As Tuple(Of String, Long, Long) = Nothing
        Dim lngNext As Long
        If m_dicIdentities.TryGetValue(strName, tplIdentity) Then
            lstColumns.Add(tplIdentity.Item1)
            Dim objMax As Object = Query("SELECT MAX(" & tplIdentity.Item1 & ") FROM [" & strName & "]").Rows(0)(0)
            ' The next number comes from the column's current MAX, so numbers freed by deleting
            ' the highest rows are used again, while SQL Server's identity keeps counting from its
            ' last value.
            lngNext = If(objMax Is Nothing OrElse TypeOf objMax Is DBNull, tplIdentity.Item2, Convert.ToInt64(objMax) + tplIdentity.Item3)
        End If
        Dim strInsert As String = "INSERT INTO [" & strName & "] (" & String.Join(", ", lstColumns) & ") VALUES (" &
                                  String.Join(", ", Enumerable.Range(0, lstColumns.Count).Select(Function(i) "@__p" & i)) & ")"
        For Each aobjRow In lstRows
            Dim dicRow As New Dictionary(Of String, Object)
            For intColumn As Integer = 0 To aobjRow.Length - 1
                dicRow("@__p" & intColumn) = aobjRow(intColumn)
            Next
            If tplIdentity IsNot Nothing Then
                dicRow("@__p" & aobjRow.Length) = lngNext
                lngNext += tplIdentity.Item3
            End If
            m_dicParams = dicRow
            NonQuery(strInsert)
        Next
    End Sub

    ''' <summary>
    ''' INFORMATION_SCHEMA.COLUMNS for the database's own tables, in a temp table.
    ''' </summary>
    Private Sub FillInformationSchema()
        ' Only four columns are kept, fewer than SQL Server's view has. DATA_TYPE is the first
        ' word of the SQLite declared type, so an IDENTITY column rewritten by CreateTable shows
        ' "integer" whatever type it had in T-SQL.
        NonQuery("CREATE TEMP TABLE IF NOT EXISTS [INFORMATION_SCHEMA_COLUMNS] ([TABLE_NAME] NVARCHAR(128), [COLUMN_NAME] NVARCHAR(128), [DATA_TYPE] NVARCHAR(128), [ORDINAL_POSITION] INT)")
        NonQuery("DELETE FROM temp.[INFORMATION_SCHEMA_COLUMNS]")
        Dim dicSaved As Dictionary(Of String, Object) = m_dicParams
        For Each objTable In Query("SELECT name FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%'").Rows.Select(Function(r) r(0)).ToList()
            For Each aobjColumn In Query("PRAGMA main.table_info([" & CStr(objTable) & "])").Rows
                m_dicParams = New Dictionary(Of String, Object) From {
                    {"@t", objTable}, {"@c", aobjColumn(1)}, {"@d", Regex.Match(CStr(aobjColumn(2)), "^\w*").Value.ToLowerInvariant()}, {"@o", Convert.ToInt64(aobjColumn(0)) + 1}}
                NonQuery("INSERT INTO temp.[INFORMATION_SCHEMA_COLUMNS] VALUES (@t, @c, @d, @o)")
            Next
        Next
        m_dicParams = dicSaved
    End Sub

    Private Function Command(strSql As String) As SqliteCommand
        Dim scCommand As New SqliteCommand(strSql, m_scnDb)
        For Each kvpParam In m_dicParams
            If strSql.IndexOf(kvpParam.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then
                scCommand.Parameters.AddWithValue(kvpParam.Key, Values.ToSqlite(kvpParam.Value))
            End If
        Next
        Return scCommand
    End Function

    Private Function NonQuery(strSql As String) As Integer
        Using scCommand As SqliteCommand = Command(strSql)
            Return scCommand.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Reads all rows. A column's type is its declared column's, or else that of its first value.
    ''' </summary>
    Private Function Query(strSql As String) As StatementResult
        Dim resResult As New StatementResult
        Using scCommand As SqliteCommand = Command(strSql)
            Using sdrReader As SqliteDataReader = scCommand.ExecuteReader()
                Dim astrDeclared(sdrReader.FieldCount - 1) As String
                For intColumn As Integer = 0 To sdrReader.FieldCount - 1
                    astrDeclared(intColumn) = sdrReader.GetDataTypeName(intColumn)
                Next
                While sdrReader.Read()
                    Dim aobjRow(sdrReader.FieldCount - 1) As Object
                    For intColumn As Integer = 0 To sdrReader.FieldCount - 1
                        aobjRow(intColumn) = If(sdrReader.IsDBNull(intColumn), Nothing, sdrReader.GetValue(intColumn))
                    Next
                    resResult.Rows.Add(aobjRow)
                End While
                resResult.Columns = New List(Of ResultColumn)
                For intColumn As Integer = 0 To sdrReader.FieldCount - 1
                    Dim intIndex As Integer = intColumn
                    resResult.Columns.Add(New ResultColumn With {
                        .Name = sdrReader.GetName(intColumn),
                        .Type = If(SqlType.FromDeclared(astrDeclared(intColumn)),
                                   SqlType.FromValue(resResult.Rows.Select(Function(r) r(intIndex)).FirstOrDefault(Function(v) v IsNot Nothing)))})
                Next
            End Using
        End Using
        resResult.Count = resResult.Rows.Count
        Return resResult
    End Function

    Private Shared Function Unbracket(strName As String) As String
        Return strName.Trim().TrimStart("["c).TrimEnd("]"c)
    End Function

    ''' <summary>
    ''' Splits at the separator where it stands outside quotes, brackets and parentheses.
    ''' </summary>
    Private Shared Function SplitTopLevel(strText As String, chrSeparator As Char) As List(Of String)
        Dim lstParts As New List(Of String)
        Dim intDepth As Integer, blnQuote As Boolean, blnBracket As Boolean
        Dim intStart As Integer = 0
        For intChar As Integer = 0 To strText.Length - 1
            Dim chrNow As Char = strText(intChar)
            If blnQuote Then
                If chrNow = "'"c Then blnQuote = False
            ElseIf blnBracket Then
                If chrNow = "]"c Then blnBracket = False
            ElseIf chrNow = "'"c Then
                blnQuote = True
            ElseIf chrNow = "["c Then
                blnBracket = True
            ElseIf chrNow = "("c Then
                intDepth += 1
            ElseIf chrNow = ")"c Then
                intDepth -= 1
            ElseIf chrNow = chrSeparator AndAlso intDepth = 0 Then
                lstParts.Add(strText.Substring(intStart, intChar - intStart))
                intStart = intChar + 1
            End If
        Next
        lstParts.Add(strText.Substring(intStart))
        Return lstParts
    End Function

    Private Shared Function SplitStatements(strSql As String) As IEnumerable(Of String)
        ' Only ";" ends a statement here, so T-SQL statements that SQL Server would run one after
        ' another without semicolons reach SQLite as a single statement.
        Return SplitTopLevel(strSql, ";"c).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0)
    End Function
End Class
