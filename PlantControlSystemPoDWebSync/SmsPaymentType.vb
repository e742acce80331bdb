' Maps rows of the PaymentType table to objects and moves them between memory and SQL Server, one
' record at a time or in bulk. Single-record Save and Delete run parameterised INSERT, UPDATE or
' DELETE commands, and the flags m_blnIsNew and m_blnIsDirty decide which one runs. Bulk Save,
' Sync and Delete first copy the records into a session temp table named #Source with SqlBulkCopy.
' They then run one MERGE or joined DELETE against it and drop it in a Finally, so #Source must
' not already exist on the connection. Rows returned by the MERGE copy generated IDs back onto the
' records and count the inserts, updates and deletes. Each public operation has an Async twin that
' follows the same steps.
Option Strict On

Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Data
Imports System.Collections.Generic

''' <summary>
''' Holds one PaymentType row plus two state flags. A record built with New() counts as new, while a
''' record built from a reader counts as neither new nor dirty, so calling Save on it does nothing
''' until PaymentName changes.
''' </summary>
Public Class SmsPaymentType

    Implements INotifyPropertyChanged

    ''' <summary>
    ''' CommandTimeout is measured in seconds, so every command here may run for 30 s before it
    ''' times out.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30
    ''' <summary>
    ''' The same column name is used in the DataTable built by CreateBulkMergeTable, in the literal
    ''' CREATE TABLE text for #Source, and in the MERGE update condition. All three must agree for
    ''' the bulk copy mapping and the WHEN MATCHED test to work.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    Private m_intPaymentTypeID As Integer
    Private m_strPaymentName As String
    ''' <summary>
    ''' True from the public constructor until a Save or bulk merge succeeds. While it is true, Save
    ''' inserts instead of updating and Delete does nothing.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set only by the PaymentName setter. Changing PaymentTypeID raises PropertyChanged but leaves
    ''' this flag alone, so an ID change by itself is not written by Save.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' Bracket-quoted column names, in the same order that CreateSelect lists them.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() =
    {
        "[PaymentTypeID]", "[PaymentName]"
    }

    Public Event PropertyChanged(
        ByVal sender As Object,
        ByVal e As PropertyChangedEventArgs
    ) Implements INotifyPropertyChanged.PropertyChanged

    Public Property PaymentTypeID() As Integer
        Get
            Return m_intPaymentTypeID
        End Get
        Set(ByVal value As Integer)
            ' Object.Equals boxes both integers and compares their values, so assigning the
            ' current ID raises no event.
            If Object.Equals(m_intPaymentTypeID, value) Then Return
            m_intPaymentTypeID = value
            RaisePropertyChanged("PaymentTypeID")
        End Set
    End Property

    Public Property PaymentName() As String
        Get
            Return m_strPaymentName
        End Get
        Set(ByVal value As String)
            ' Object.Equals handles Nothing on either side. Assigning the same text, or Nothing
            ' over Nothing, returns early and leaves the dirty flag unchanged.
            If Object.Equals(m_strPaymentName, value) Then Return
            m_strPaymentName = value
            m_blnIsDirty = True
            RaisePropertyChanged("PaymentName")
        End Set
    End Property

    ''' <summary>
    ''' Only this constructor marks the record as new. Its ID stays 0 until Save or a bulk merge
    ''' assigns the ID the database generates.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by fixed position: ordinal 0 must be PaymentTypeID and ordinal 1 must be PaymentName.
    ''' That is the column order CreateSelect emits, and LoadFromCommand and LoadFromCommandList
    ''' rely on it.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        m_intPaymentTypeID = CInt(drReader.Item(0))
        m_strPaymentName = CStr(drReader.Item(1))
    End Sub

    ''' <summary>
    ''' Reads by the ordinals worked out once per result set, so callers with other column orders or
    ''' prefixed names can reuse this. An ordinal of -1 means the column is absent, and the field
    ''' then keeps its default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        If oOrdinals.FieldPaymentTypeID > -1 Then m_intPaymentTypeID = CInt(drReader.Item(oOrdinals.FieldPaymentTypeID))
        If oOrdinals.FieldPaymentName > -1 Then m_strPaymentName = CStr(drReader.Item(oOrdinals.FieldPaymentName))
    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strPaymentName
    End Sub

    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intPaymentTypeID
        scCommand.Parameters(1).Value = m_strPaymentName
    End Sub

    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intPaymentTypeID
    End Sub

    ''' <summary>
    ''' Columns 0 to 2 follow CreateBulkMergeTable: ID, name and the modified flag. New records
    ''' upload ID 0, and the dirty flag becomes __MODIFIED__, which decides whether a matched row is
    ''' updated.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = m_intPaymentTypeID
        drRow(1) = m_strPaymentName
        drRow(2) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Only the key is needed, since CreateBulkDelete joins on PaymentTypeID alone.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_intPaymentTypeID
    End Sub

    ''' <summary>
    ''' Counts every row, because no WHERE clauses or parameters are passed to CreateCount.
    ''' </summary>
    Public Shared Function GetCount(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Integer

        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            ' COUNT(*) returns an int scalar, so CInt only unboxes it.
            Return CInt(LoadFromScalar(scCommand))
        End Using
    End Function

    Public Shared Function LoadAll(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As List(Of SmsPaymentType)

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has the ID, because LoadFromCommand creates a record only if
    ''' Read succeeds. The ID is sent as a typed Int parameter and is not pasted into the SQL text.
    ''' </summary>
    Public Shared Function LoadByID(
        ByVal intPaymentTypeID As Integer,
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As SmsPaymentType

        Using scCommand As SqlCommand = CreateSelect(New String() {"[PaymentTypeID] = @PaymentTypeID"}, New SqlParameter() _
        {
            CreateParam("@PaymentTypeID", SqlDbType.Int, intPaymentTypeID)
        }, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    Public Sub Save(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    )

        ' New records are inserted. Existing records are updated only when dirty, so a clean
        ' loaded record costs no round trip.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                ' ExecuteScalar returns the first column of the first row, which here is the
                ' single identity value that the insert SQL selects from @Output. Setting it
                ' through the property raises PropertyChanged for the new ID.
                PaymentTypeID = CInt(scCommand.ExecuteScalar())
                ' The flags are cleared only after the command succeeds. If it throws, the record
                ' stays new or dirty and a later Save retries the same operation.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                ' Clearing m_blnIsNew here changes nothing, because this branch runs only when it
                ' is already False. Together with the next line it leaves the record clean.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    Public Sub Delete(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    )

        ' A new record has no row yet, so there is nothing to delete. The flags are not touched
        ' afterwards, and Save on a deleted record that is still dirty would issue an UPDATE that
        ' matches no row.
        If m_blnIsNew Then Return
        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
            SetParamsDelete(scCommand)
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Sends only new or dirty records, with insert and update on and delete off. Rows in the table
    ''' that are missing from the list are left alone. An empty list still creates, merges and drops
    ''' #Source, and returns all-zero Changes.
    ''' </summary>
    Public Shared Function Save(
        ByVal lstRecords As List(Of SmsPaymentType),
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Changes

        'Get new or changed records
        Dim lstMerge As New LinkedList(Of SmsPaymentType)
        For Each oRecord As SmsPaymentType In lstRecords
            ' The flags are read directly across instances, which private access within the class
            ' allows. The order of the input is kept, and that order fixes each record's
            ' __RecordIndex__.
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then lstMerge.AddLast(oRecord)
        Next
        Return BulkMerge(lstMerge.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Sends every record with delete turned on. No partition fields are given, so every
    ''' PaymentType row missing from the list is deleted. Passing an empty list therefore removes
    ''' all rows in the table.
    ''' </summary>
    Public Shared Function Sync(
        ByVal lstRecords As List(Of SmsPaymentType),
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Changes

        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Returns the number of rows the joined DELETE affected. This can be less than the list size
    ''' when some IDs, such as 0 on unsaved records, match no row.
    ''' </summary>
    Public Shared Function Delete(
        ByVal lstRecords As List(Of SmsPaymentType),
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Integer

        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Runs the steps in a fixed order: create #Source, upload, run the MERGE, then drop #Source in
    ''' Finally so the name is free for the next call on the same session. The create comes before
    ''' Try, so if creation fails no drop is attempted.
    ''' </summary>
    Private Shared Function BulkMerge(
        ByVal atRecords As SmsPaymentType(),
        ByVal blnInsert As Boolean,
        ByVal blnUpdate As Boolean,
        ByVal blnDelete As Boolean,
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As Changes

        Dim chgResult As Changes

        'Create Source table
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            'Upload to Source table
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            'Merge from Source
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgResult = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            'Drop Source table
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Runs only when the merge succeeded. Every record passed in is marked clean, including
        ' matched rows that were not dirty and produced no output row. After an exception the
        ' flags keep their earlier values.
        For Each oRecord As SmsPaymentType In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next
        Return chgResult
    End Function

    ''' <summary>
    ''' Follows the same create, upload, act, drop sequence as BulkMerge, but #Source holds only the
    ''' key column.
    ''' </summary>
    Private Shared Function BulkDelete(
        ByVal atRecords As SmsPaymentType(),
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As Integer

        'Create Source table
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            'Upload to Source table
            Using dt As DataTable = CreateBulkDeleteTable()
                For Each oRecord As SmsPaymentType In atRecords
                    Dim drRow As DataRow = dt.NewRow()
                    oRecord.SetRowDelete(drRow)
                    dt.Rows.Add(drRow)
                Next

                Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbc.DestinationTableName = "#Source"
                    ' Columns are mapped by name, which keeps the upload independent of column
                    ' position in the temp table.
                    For Each dcColumn As DataColumn In dt.Columns
                        sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    sbc.WriteToServer(dt)
                End Using
            End Using
            'Delete from primary table using Source
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' Returning from inside Try still runs the Finally, so #Source is dropped before
                ' the count reaches the caller.
                Return scDelete.ExecuteNonQuery()
            End Using
        Finally
            'Drop Source table
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Each output row holds the resulting ID, the MERGE $action text and the source row index. For
    ''' an insert or update the index points back into atRecords.
    ''' </summary>
    Private Shared Function ProcessMerge(
        ByVal atRecords As SmsPaymentType(),
        ByVal scMerge As SqlCommand,
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As Changes

        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drReader.Read()
                    ' A delete caused by NOT MATCHED BY SOURCE has no source row, so its index is
                    ' NULL and no record is touched. Example: the third uploaded record has index
                    ' 2, and if it was inserted with new ID 17, then atRecords(2).PaymentTypeID
                    ' becomes 17.
                    If Not drReader.IsDBNull(2) Then atRecords(CInt(drReader.Item(2))).PaymentTypeID = CInt(drReader.Item(0))
                    ' $action returns INSERT, UPDATE or DELETE in upper case. ToLower makes the
                    ' match independent of case, and any other text is not counted.
                    Select Case CStr(drReader.Item(1)).ToLower()
                        Case "insert" : intInserted += 1
                        Case "update" : intUpdated += 1
                        Case "delete" : intDeleted += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Rows are added in array order. The identity column in #Source starts at 0 and is not in the
    ''' DataTable, so the server fills it. ProcessMerge relies on the first uploaded row getting 0,
    ''' the second 1, and so on.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(
        ByVal atRecords As SmsPaymentType(),
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    )

        Using dt As DataTable = CreateBulkMergeTable()
            For Each oRecord As SmsPaymentType In atRecords
                Dim drRow As DataRow = dt.NewRow()
                oRecord.SetRowMerge(drRow)
                dt.Rows.Add(drRow)
            Next

            Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbc.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dt.Columns
                    sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                sbc.WriteToServer(dt)
            End Using
        End Using
    End Sub

    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' PaymentTypeID is nullable here, and the merge condition matches NULL to NULL.
        ' __RecordIndex__ is an identity starting at 0, and __MODIFIED__ must be supplied for
        ' every row, which SetRowMerge does.
        Const SQL As String = "CREATE TABLE [#Source] ([PaymentTypeID] INT, [PaymentName] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCreate As New SqlCommand(SQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' Holds only the key column that CreateBulkDelete joins on.
        Const SQL As String = "CREATE TABLE [#Source] ([PaymentTypeID] INT)"
        Using scCreate As New SqlCommand(SQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' A local temp table lasts for the whole session. Without this drop, the next CREATE TABLE
        ' [#Source] on the same connection would fail because the name is still in use.
        Const SQL As String = "DROP TABLE [#Source]"
        Using scCreate As New SqlCommand(SQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names and order must match SetRowMerge's indexes 0 to 2 and the #Source column names,
    ''' because SqlBulkCopy maps them by name.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTable As New DataTable("PaymentType")
        With dtTable.Columns
            .Add("PaymentTypeID", GetType(Integer))
            .Add("PaymentName", GetType(String))
            .Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        End With
        Return dtTable
    End Function

    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("PaymentType")
        With dtTable.Columns
            .Add("PaymentTypeID", GetType(Integer))
        End With
        Return dtTable
    End Function

    ''' <summary>
    ''' Returns the raw scalar. Callers convert it, and that conversion would fail on Nothing or
    ''' DBNull.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Reads at most one row. Any further rows in the result are ignored, and an empty result
    ''' returns Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As SmsPaymentType
        Dim oRecord As SmsPaymentType = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then oRecord = New SmsPaymentType(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return oRecord
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when the query yields no rows.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of SmsPaymentType)
        Dim lstRecords As New List(Of SmsPaymentType)
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstRecords.Add(New SmsPaymentType(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Builds a typed parameter with its value already set, for use in the WHERE fragments given to
    ''' CreateCount and CreateSelect.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' The WHERE fragments are pasted in as raw SQL. Any values must come through aspParams with
    ''' names that match the placeholders used in the fragments.
    ''' </summary>
    Protected Shared Function CreateCount(
        ByVal astrWhere As String(),
        ByVal aspParams As SqlParameter(),
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        Dim strSQL As String = "SELECT COUNT(*)" & vbNewLine &
            "FROM [PaymentType]"
        ' Each fragment is wrapped in brackets and the fragments are joined with AND. For example,
        ' {"a = 1", "b = 2"} becomes WHERE (a = 1) then a newline and AND (b = 2). An empty or
        ' missing array adds no WHERE.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then _
            strSQL &= vbNewLine &
                "WHERE (" & String.Join(")" & vbNewLine &
                "AND (", astrWhere) & ")"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    Protected Shared Function CreateSelect(
        ByVal astrWhere As String(),
        ByVal aspParams As SqlParameter(),
        ByVal astrSort As String(),
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        ' The limit -1 means no TOP clause, so every matching row is returned.
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    Protected Shared Function CreateSelect(
        ByVal astrWhere As String(),
        ByVal aspParams As SqlParameter(),
        ByVal astrSort As String(),
        ByVal intLimit As Integer,
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        Dim strSQL As String
        ' Any negative limit leaves out TOP. A limit of 0 gives TOP (0), which returns no rows. A
        ' limit of 5 gives SELECT TOP (5).
        If intLimit < 0 Then
            strSQL = "SELECT "
        Else
            strSQL = "SELECT TOP (" & intLimit & ") "
        End If
        ' This column order is the contract for the constructor that reads ordinals 0 and 1.
        strSQL &= "[PaymentTypeID], [PaymentName]" & vbNewLine &
            "FROM [PaymentType]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then _
            strSQL &= vbNewLine &
                      "WHERE (" & String.Join(")" & vbNewLine &
                      "AND (", astrWhere) & ")"
        ' Sort terms are raw SQL joined with commas. For example, {"[PaymentName] DESC",
        ' "[PaymentTypeID]"} becomes ORDER BY [PaymentName] DESC, [PaymentTypeID].
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then _
            strSQL &= vbNewLine &
                      "ORDER BY " & String.Join(", ", astrSort)

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    Private Shared Function CreateInsert(
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        ' The generated ID goes through OUTPUT INTO a table variable and is then selected. The
        ' caller receives it as the first column of a single-row result, which is exactly what
        ' ExecuteScalar reads.
        Const SQL As String = "DECLARE @Output TABLE([PaymentTypeID] INT);" & vbNewLine &
            "INSERT INTO [PaymentType] ([PaymentName])" & vbNewLine &
            "OUTPUT INSERTED.[PaymentTypeID] INTO @Output" & vbNewLine &
            "VALUES (@PaymentName);" & vbNewLine &
            "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' The parameter is created without a value. SetParamsInsert fills it by position before
        ' the command runs.
        scCommand.Parameters.Add("@PaymentName", SqlDbType.VarChar)
        Return scCommand
    End Function

    Private Shared Function CreateUpdate(
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        Const SQL As String = "UPDATE [PaymentType]" & vbNewLine &
            "SET [PaymentName] = @PaymentName" & vbNewLine &
            "WHERE ([PaymentTypeID] = @PaymentTypeID)"

        ' Both parameters start without values. SetParamsUpdate fills them by index, so the order
        ' of the two Add calls matters.
        Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@PaymentTypeID", SqlDbType.Int)
        scCommand.Parameters.Add("@PaymentName", SqlDbType.VarChar)
        Return scCommand
    End Function

    Private Shared Function CreateDelete(
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        Const SQL As String = "DELETE FROM [PaymentType]" & vbNewLine &
            "WHERE [PaymentTypeID] = @PaymentTypeID"

        Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@PaymentTypeID", SqlDbType.Int)
        Return scCommand
    End Function

    Private Shared Function CreateBulkMerge(
        ByVal blnInsert As Boolean,
        ByVal blnUpdate As Boolean,
        ByVal blnDelete As Boolean,
        ByVal astrPartitionFields As String(),
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        ' The ON clause treats two NULL IDs as equal, while a non-NULL ID matches only the same
        ' value. An uploaded new record carries ID 0, so it matches only a target row whose ID is
        ' also 0, and otherwise it is inserted.
        Dim strSQL As String = "DECLARE @Output TABLE([PaymentTypeID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
            "MERGE INTO [PaymentType] AS d" & vbNewLine &
            "USING [#Source] AS s" & vbNewLine &
            "ON (((d.[PaymentTypeID] IS NOT NULL AND s.[PaymentTypeID] IS NOT NULL AND d.[PaymentTypeID] = s.[PaymentTypeID]) OR (d.[PaymentTypeID] IS NULL AND s.[PaymentTypeID] IS NULL)))" & vbNewLine
        ' Partition fields extend the match condition with equality tests on escaped column names.
        ' The callers in this class pass Nothing, so this branch does not run for them.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine
        If blnInsert Then
            ' Only PaymentName is inserted, and the database supplies the ID, which OUTPUT
            ' INSERTED returns.
            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine &
                      "    THEN INSERT ([PaymentName])" & vbNewLine &
                      "    VALUES (s.[PaymentName])" & vbNewLine
        End If
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' With partition fields, deletes are limited to target rows whose fields equal
                ' parameters named @field. Whoever passes partition fields must add those
                ' parameters to the returned command, since none are added here.
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strSQL &= "    THEN DELETE" & vbNewLine
        End If
        If blnUpdate Then
            ' Only rows uploaded with __MODIFIED__ set to 1, meaning the record was dirty, are
            ' updated. A matched row that is not dirty produces no action and no output row.
            strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine &
            "    THEN UPDATE SET d.[PaymentName] = s.[PaymentName]" & vbNewLine
        End If
        ' For a DELETE action, INSERTED values are NULL and so is the source index. ProcessMerge
        ' depends on that NULL to skip assigning an ID.
        strSQL &= "OUTPUT INSERTED.[PaymentTypeID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine &
            "SELECT * FROM @Output"

        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    Private Shared Function CreateBulkDelete(
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        ' Uses the same NULL-safe key match as the MERGE, so each #Source ID removes the
        ' PaymentType row with that ID.
        Dim strSQL As String = "DELETE d" & vbNewLine &
                "FROM [PaymentType] d" & vbNewLine &
                "INNER JOIN [#Source] s ON (((d.[PaymentTypeID] IS NOT NULL AND s.[PaymentTypeID] IS NOT NULL AND d.[PaymentTypeID] = s.[PaymentTypeID]) OR (d.[PaymentTypeID] IS NULL AND s.[PaymentTypeID] IS NULL)))"
        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Wraps the name in square brackets and doubles any closing bracket inside it. For example,
    ''' a]b becomes [a]]b].
    ''' </summary>
    Private Shared Function EscapeSqlName(ByVal strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Finds column positions by name once per result set, so each row can be read without another
    ''' lookup.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldPaymentTypeID As Integer
        Public FieldPaymentName As Integer

        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
            Dim lstNames As New List(Of String)
            For intOrdinal As Integer = 0 To drReader.FieldCount - 1
                ' The reader's names are lowercased before matching. A name such as PaymentName
                ' therefore matches the lowercase key.
                lstNames.Add(drReader.GetName(intOrdinal).ToLower())
            Next
            ' IndexOf returns -1 when the column is missing, which the Ordinals constructor of
            ' SmsPaymentType treats as "skip this field". The prefix is placed in front exactly as
            ' given.
            FieldPaymentTypeID = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "paymenttypeid"))
            FieldPaymentName = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "paymentname"))
        End Sub
    End Class

    ''' <summary>
    ''' Holds the counts parsed from the MERGE output.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            ' Total is the sum of the three counts. For example, 2 inserted, 1 updated and 0
            ' deleted give a Total of 3.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure

    ''' <summary>
    ''' Does the same work as GetCount but awaits the scalar.
    ''' </summary>
    Public Shared Async Function GetCountAsync(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Task(Of Integer)

        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Task(Of List(Of SmsPaymentType))

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(
        ByVal intPaymentTypeID As Integer,
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Task(Of SmsPaymentType)

        Using scCommand As SqlCommand = CreateSelect(New String() {"[PaymentTypeID] = @PaymentTypeID"}, New SqlParameter() _
        {
            CreateParam("@PaymentTypeID", SqlDbType.Int, intPaymentTypeID)
        }, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Follows the same insert-or-update choice and flag handling as Save. The flags are cleared
    ''' only after the awaited command completes.
    ''' </summary>
    Public Async Function SaveAsync(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Task

        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                PaymentTypeID = CInt(Await scCommand.ExecuteScalarAsync())
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    Public Async Function DeleteAsync(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Task

        ' Skips new records for the same reason as Delete, and does not change any flags.
        If m_blnIsNew Then Return
        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
            SetParamsDelete(scCommand)
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Uses the same filter as the synchronous Save: only new or dirty records are merged, and
    ''' delete stays off.
    ''' </summary>
    Public Shared Async Function SaveAsync(
        ByVal lstRecords As List(Of SmsPaymentType),
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Task(Of Changes)

        'Get new or changed records
        Dim lstMerge As New LinkedList(Of SmsPaymentType)
        For Each oRecord As SmsPaymentType In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then lstMerge.AddLast(oRecord)
        Next
        Return Await BulkMergeAsync(lstMerge.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Like Sync, this deletes every table row that is absent from the list, all of them if the
    ''' list is empty.
    ''' </summary>
    Public Shared Async Function SyncAsync(
        ByVal lstRecords As List(Of SmsPaymentType),
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Task(Of Changes)

        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(
        ByVal lstRecords As List(Of SmsPaymentType),
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As Task(Of Integer)

        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Runs the same sequence as BulkMerge, with each step awaited except the final drop. The drop
    ''' calls the synchronous DropSourceTempTable inside Finally.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(
        ByVal atRecords As SmsPaymentType(),
        ByVal blnInsert As Boolean,
        ByVal blnUpdate As Boolean,
        ByVal blnDelete As Boolean,
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As Task(Of Changes)

        Dim chgResult As Changes

        'Create Source table
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            'Upload to Source table
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            'Merge from Source
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgResult = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            'Drop Source table
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Reached only after the merge succeeds. It then marks every passed record clean, just as
        ' BulkMerge does.
        For Each oRecord As SmsPaymentType In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next
        Return chgResult
    End Function

    ''' <summary>
    ''' Mirrors BulkDelete. The count is kept in a local so it can be returned after the Finally has
    ''' dropped #Source. The bulk copy here uses the synchronous WriteToServer.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(
        ByVal atRecords As SmsPaymentType(),
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As Task(Of Integer)

        Dim intDeleted As Integer

        'Create Source table
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            'Upload to Source table
            Using dt As DataTable = CreateBulkDeleteTable()
                For Each oRecord As SmsPaymentType In atRecords
                    Dim drRow As DataRow = dt.NewRow()
                    oRecord.SetRowDelete(drRow)
                    dt.Rows.Add(drRow)
                Next

                Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbc.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dt.Columns
                        sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    sbc.WriteToServer(dt)
                End Using
            End Using
            'Delete from primary table using Source
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intDeleted = Await scDelete.ExecuteNonQueryAsync()
            End Using
        Finally
            'Drop Source table
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        Return intDeleted
    End Function

    Private Shared Async Function ProcessMergeAsync(
        ByVal atRecords As SmsPaymentType(),
        ByVal scMerge As SqlCommand,
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As Task(Of Changes)

        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    ' Uses the same index mapping as ProcessMerge. A NULL source index marks a
                    ' delete, and no record is changed for it.
                    If Not drReader.IsDBNull(2) Then atRecords(CInt(drReader.Item(2))).PaymentTypeID = CInt(drReader.Item(0))
                    Select Case CStr(drReader.Item(1)).ToLower()
                        Case "insert" : intInserted += 1
                        Case "update" : intUpdated += 1
                        Case "delete" : intDeleted += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Builds the same DataTable as UploadMergeRecordsToTemp, in array order, so __RecordIndex__
    ''' values line up with atRecords positions. Only the write to the server is awaited.
    ''' </summary>
    Private Shared Async Function UploadMergeRecordsToTempAsync(
        ByVal atRecords As SmsPaymentType(),
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As Task

        Using dt As DataTable = CreateBulkMergeTable()
            For Each oRecord As SmsPaymentType In atRecords
                Dim drRow As DataRow = dt.NewRow()
                oRecord.SetRowMerge(drRow)
                dt.Rows.Add(drRow)
            Next

            Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbc.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dt.Columns
                    sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                Await sbc.WriteToServerAsync(dt)
            End Using
        End Using
    End Function

    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        ' The table definition must stay identical to the one in CreateMergeSourceTempTable,
        ' because both the bulk copy and the MERGE expect these columns.
        Const SQL As String = "CREATE TABLE [#Source] ([PaymentTypeID] INT, [PaymentName] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCreate As New SqlCommand(SQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Const SQL As String = "CREATE TABLE [#Source] ([PaymentTypeID] INT)"
        Using scCreate As New SqlCommand(SQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        ' Issues the same DROP as DropSourceTempTable, but awaited.
        Const SQL As String = "DROP TABLE [#Source]"
        Using scCreate As New SqlCommand(SQL, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of SmsPaymentType)
        Dim oRecord As SmsPaymentType = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                ' Like LoadFromCommand, this returns Nothing when the result is empty and ignores
                ' any rows after the first.
                If Await drReader.ReadAsync() Then oRecord = New SmsPaymentType(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return oRecord
    End Function

    ''' <summary>
    ''' Returns an empty list when nothing is read, and builds each record through the constructor
    ''' that reads ordinals 0 and 1.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of SmsPaymentType))
        Dim lstRecords As New List(Of SmsPaymentType)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    lstRecords.Add(New SmsPaymentType(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

End Class
