' Stand-in for the maker's schema upgrade library (Valtatia.DatabaseUpgrade), which can't be had
' here: a small working replacement with only the members that the program calls.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Linq

Namespace DatabaseUpgrade

    ''' <summary>
    ''' The tables and columns of one database, as a schema file describes them or as the server
    ''' reports them. Names compare without regard to case, as SQL Server's do.
    ''' </summary>
    Public Class Database
        Public ReadOnly Property Tables As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
    End Class

    Public Class Table
        Public Property Name As String
        Public ReadOnly Property Columns As New List(Of Column)

        Public Function HasColumn(strName As String) As Boolean
            Return Columns.Any(Function(c) String.Equals(c.Name, strName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class Column
        Public Property Name As String
        Public Property Type As String
        Public Property Nullable As Boolean = True
        Public Property Identity As Boolean
        Public Property PrimaryKey As Boolean

        Public Function Definition(blnForAdd As Boolean) As String
            Dim strSql As String = "[" & Name & "] " & Type
            If Identity AndAlso Not blnForAdd Then strSql &= " IDENTITY(1, 1)"
            ' A column added to a table that may hold rows must allow NULL.
            strSql &= If(Nullable OrElse blnForAdd, " NULL", " NOT NULL")
            Return strSql
        End Function
    End Class

    Public NotInheritable Class Schema
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads a schema file: &lt;Database&gt;&lt;Table Name=".."&gt;&lt;Column Name=".." Type=".."
        ''' Nullable="false" Identity="true" PrimaryKey="true" /&gt;...
        ''' </summary>
        Public Shared Function LoadSchema(stmSource As Stream) As Database
            Dim dbResult As New Database
            For Each xTable In XDocument.Load(stmSource).Root.Elements("Table")
                Dim tblNew As New Table With {.Name = CStr(xTable.Attribute("Name"))}
                For Each xColumn In xTable.Elements("Column")
                    tblNew.Columns.Add(New Column With {
                        .Name = CStr(xColumn.Attribute("Name")),
                        .Type = CStr(xColumn.Attribute("Type")),
                        .Nullable = If(CType(xColumn.Attribute("Nullable"), Boolean?), True),
                        .Identity = If(CType(xColumn.Attribute("Identity"), Boolean?), False),
                        .PrimaryKey = If(CType(xColumn.Attribute("PrimaryKey"), Boolean?), False)})
                Next
                dbResult.Tables(tblNew.Name) = tblNew
            Next
            Return dbResult
        End Function

        ''' <summary>
        ''' Reads the server's tables and columns, for the tables that dbWanted names.
        ''' </summary>
        Public Shared Function GetDatabaseSchema(scConnection As SqlConnection, stTransaction As SqlTransaction, dbWanted As Database) As Database
            Dim dbResult As New Database
            Const SQL As String = "SELECT [TABLE_NAME], [COLUMN_NAME], [DATA_TYPE] FROM [INFORMATION_SCHEMA].[COLUMNS] ORDER BY [TABLE_NAME], [ORDINAL_POSITION]"
            Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
                Using drReader As SqlDataReader = scCommand.ExecuteReader()
                    While drReader.Read()
                        Dim strTable As String = CStr(drReader(0))
                        If Not dbWanted.Tables.ContainsKey(strTable) Then Continue While
                        Dim tblTable As Table = Nothing
                        If Not dbResult.Tables.TryGetValue(strTable, tblTable) Then
                            tblTable = New Table With {.Name = strTable}
                            dbResult.Tables(strTable) = tblTable
                        End If
                        tblTable.Columns.Add(New Column With {.Name = CStr(drReader(1)), .Type = CStr(drReader(2))})
                    End While
                End Using
            End Using
            Return dbResult
        End Function

        ''' <summary>
        ''' Appends to lstScripts a CREATE TABLE for each wanted table that is missing and an ALTER
        ''' TABLE ... ADD for each wanted column that is missing, and returns the list.
        ''' </summary>
        Public Shared Function GenerateUpgradeScripts(dbCurrent As Database, dbWanted As Database, lstScripts As List(Of String)) As List(Of String)
            For Each tblWanted In dbWanted.Tables.Values
                Dim tblCurrent As Table = Nothing
                If Not dbCurrent.Tables.TryGetValue(tblWanted.Name, tblCurrent) Then
                    Dim lstParts As List(Of String) = tblWanted.Columns.Select(Function(c) c.Definition(False)).ToList()
                    Dim astrKeys As String() = tblWanted.Columns.Where(Function(c) c.PrimaryKey).Select(Function(c) "[" & c.Name & "]").ToArray()
                    If astrKeys.Length > 0 Then lstParts.Add("PRIMARY KEY (" & String.Join(", ", astrKeys) & ")")
                    lstScripts.Add("CREATE TABLE [" & tblWanted.Name & "] (" & String.Join(", ", lstParts) & ")")
                Else
                    For Each colWanted In tblWanted.Columns
                        If Not tblCurrent.HasColumn(colWanted.Name) Then
                            lstScripts.Add("ALTER TABLE [" & tblWanted.Name & "] ADD " & colWanted.Definition(True))
                        End If
                    Next
                End If
            Next
            Return lstScripts
        End Function
    End Class

End Namespace
