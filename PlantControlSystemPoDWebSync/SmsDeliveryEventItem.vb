' Maps rows of the DeliveryEventItems table to change-tracked objects and moves them between the
' objects and SQL Server, one row at a time or in bulk. Reads build a SELECT or COUNT command, run
' it, and turn each reader row into an object. Single-row writes choose INSERT, UPDATE or nothing
' from the new and dirty flags. Bulk writes copy the records into a session temp table #Source
' with SqlBulkCopy, run one MERGE or DELETE join against it, copy generated keys back by record
' index, and drop the table, so every step must use the same connection. Each async method follows
' the same steps as its synchronous twin.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading.Tasks

''' <summary>
''' Each instance starts either as new, from the parameterless constructor, or as stored, from a
''' reader constructor. The pair m_blnIsNew and m_blnIsDirty decides what Save, SaveAsync and the
''' bulk Save send to the server.
''' </summary>
Public Class SmsDeliveryEventItem
  Implements INotifyPropertyChanged

#Region "Private variables"

  ''' <summary>
  ''' Primary key. It stays 0 until an insert or a merge writes back the value the server generated.
  ''' </summary>
  Private m_intDeliveryEventItemID As Integer
  Private m_intDeliveryEventID As Integer
  Private m_strItemIdentifier As String
  ''' <summary>
  ''' Set only by the parameterless constructor. Save, SaveAsync and the bulk merges clear it after
  ''' success, and Delete sends nothing while it is set.
  ''' </summary>
  Private m_blnIsNew As Boolean
  ''' <summary>
  ''' Set by the DeliveryEventID and ItemIdentifier setters when the value really changes. It
  ''' travels to the server as the __MODIFIED__ bit, which decides whether a bulk merge updates the
  ''' matched row.
  ''' </summary>
  Private m_blnIsDirty As Boolean
#End Region

#Region "Public properties"

  Public Property DeliveryEventItemID As Integer
    Get
      Return m_intDeliveryEventItemID
    End Get
    Set(ByVal intVal As Integer)
      ' Object.Equals compares the boxed values, so assigning the current value raises no event.
      ' The key is never in an UPDATE's SET list, so this setter leaves the dirty flag alone.
      If Not Object.Equals(m_intDeliveryEventItemID, intVal) Then
        m_intDeliveryEventItemID = intVal
        RaisePropertyChanged("DeliveryEventItemID")
      End If
    End Set
  End Property

  Public Property DeliveryEventID As Integer
    Get
      Return m_intDeliveryEventID
    End Get
    Set(ByVal intVal As Integer)
      ' A real change marks the record dirty before the event fires, so a handler that calls Save
      ' from the event will update the row.
      If Not Object.Equals(m_intDeliveryEventID, intVal) Then
        m_intDeliveryEventID = intVal
        m_blnIsDirty = True
        RaisePropertyChanged("DeliveryEventID")
      End If
    End Set
  End Property

  Public Property ItemIdentifier As String
    Get
      Return m_strItemIdentifier
    End Get
    Set(ByVal strVal As String)
      ' For strings Object.Equals compares content and treats two Nothing values as equal, so only
      ' an actual change marks the record dirty.
      If Not Object.Equals(m_strItemIdentifier, strVal) Then
        m_strItemIdentifier = strVal
        m_blnIsDirty = True
        RaisePropertyChanged("ItemIdentifier")
      End If
    End Set
  End Property

#End Region

#Region "Public constructors"

  ''' <summary>
  ''' Only this constructor marks the object as new, so its first Save inserts it no matter what its
  ''' key holds.
  ''' </summary>
  Public Sub New()
    m_blnIsNew = True
  End Sub

#End Region

#Region "Protected constructors"

  ''' <summary>
  ''' Reads by position, so the reader's first three columns must be the key, DeliveryEventID and
  ''' ItemIdentifier in that order, as CreateSelect emits them. Both flags stay False, so the object
  ''' counts as stored and clean.
  ''' </summary>
  Protected Sub New(ByVal drReader As SqlDataReader)
    m_intDeliveryEventItemID = drReader(0)
    m_intDeliveryEventID = drReader(1)
    m_strItemIdentifier = drReader(2)
  End Sub

  ''' <summary>
  ''' Serves readers whose columns come in another order or carry a prefix. A field whose ordinal is
  ''' -1 was not found and keeps its default of 0 or Nothing. The object counts as stored and clean.
  ''' </summary>
  Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As SmsDeliveryEventItem.Ordinals)
    If oOrdinals.FieldDeliveryEventItemID > -1 Then
      m_intDeliveryEventItemID = drReader(oOrdinals.FieldDeliveryEventItemID)
    End If
    If oOrdinals.FieldDeliveryEventID > -1 Then
      m_intDeliveryEventID = drReader(oOrdinals.FieldDeliveryEventID)
    End If
    If oOrdinals.FieldItemIdentifier > -1 Then
      m_strItemIdentifier = drReader(oOrdinals.FieldItemIdentifier)
    End If
  End Sub

#End Region

#Region "Change tracking"

  Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) _
      Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Each setter calls this only after storing the new value, so a handler that reads the property
  ''' sees the changed value.
  ''' </summary>
  Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
  End Sub

#End Region

#Region "Protected fields & methods"

  ''' <summary>
  ''' CommandTimeout is measured in seconds, so each command here may run for up to 30 s.
  ''' </summary>
  Public Const SQLTIMEOUT As Integer = 30
  ''' <summary>
  ''' Name of the bit that tells the MERGE which source rows were edited. It must match the
  ''' [__MODIFIED__] column in the temp-table scripts and is added as the last column by
  ''' CreateBulkMergeTable.
  ''' </summary>
  Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

  ''' <summary>
  ''' Bracketed column names in the same order as CreateSelect's column list and the positions read
  ''' by the reader constructor.
  ''' </summary>
  Public Shared ReadOnly EscapedSelectFields As String() = {"[DeliveryEventItemID]", "[DeliveryEventID]", "[ItemIdentifier]"}

  Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_intDeliveryEventID
    scCommand.Parameters(1).Value = m_strItemIdentifier
  End Sub

  ''' <summary>
  ''' Index 0 is the key used in the WHERE clause, followed by the two data fields, matching the Add
  ''' order in CreateUpdate.
  ''' </summary>
  Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_intDeliveryEventItemID
    scCommand.Parameters(1).Value = m_intDeliveryEventID
    scCommand.Parameters(2).Value = m_strItemIdentifier
  End Sub

  Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_intDeliveryEventItemID
  End Sub

  ''' <summary>
  ''' Fills a row made by CreateBulkMergeTable, again by position. Index 3 is the __MODIFIED__ flag,
  ''' so a clean record is still uploaded but its row is not updated.
  ''' </summary>
  Protected Sub SetRowMerge(ByVal drRow As DataRow)
    drRow(0) = m_intDeliveryEventItemID
    drRow(1) = m_intDeliveryEventID
    drRow(2) = m_strItemIdentifier
    drRow(3) = m_blnIsDirty
  End Sub

  ''' <summary>
  ''' The bulk delete table has only the key column, so nothing else is copied.
  ''' </summary>
  Protected Sub SetRowDelete(ByVal drRow As DataRow)
    drRow(0) = m_intDeliveryEventItemID
  End Sub

#End Region

#Region "Shared synchronous methods"

  ''' <summary>
  ''' The scalar comes back as Object and is converted to Integer on return. COUNT(*) gives 0 for an
  ''' empty table.
  ''' </summary>
  Public Shared Function GetCount(ByVal scConnection As SqlConnection,
                                  Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
    Using scCommand As SqlCommand = SmsDeliveryEventItem.CreateCount(Nothing, Nothing, scConnection, stTransaction)
      Return LoadFromScalar(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' No WHERE, ORDER BY or TOP is given, so all rows come back in whatever order the server
  ''' chooses.
  ''' </summary>
  Public Shared Function LoadAll(ByVal scConnection As SqlConnection,
                                 Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of SmsDeliveryEventItem)
    Using scCommand As SqlCommand = SmsDeliveryEventItem.CreateSelect(Nothing, Nothing, Nothing, scConnection,
                                                                      stTransaction)
      Return LoadFromCommandList(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Returns Nothing when no row has this key. If several rows matched, only the first one read
  ''' would be kept.
  ''' </summary>
  Public Shared Function LoadByID(ByVal intDeliveryEventItemID As Integer,
                                  ByVal scConnection As SqlConnection,
                                  Optional ByVal stTransaction As SqlTransaction = Nothing) As SmsDeliveryEventItem
    ' The key is passed as a typed parameter rather than pasted into the WHERE text.
    Using scCommand As SqlCommand = SmsDeliveryEventItem.CreateSelect(New String() {"[DeliveryEventItemID] = @DeliveryEventItemID"},
                                                                      New SqlParameter() {
                                                                        CreateParam("@DeliveryEventItemID", SqlDbType.Int,
                                                                                    intDeliveryEventItemID)},
                                                                      Nothing, scConnection, stTransaction)
      Return LoadFromCommand(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Chooses the statement from the flags. A new record is inserted and takes the generated key
  ''' from the scalar result, a stored dirty record is updated, and a stored clean record sends
  ''' nothing. The flags are cleared only after the command returns, so a failed command leaves the
  ''' record pending.
  ''' </summary>
  Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
    If m_blnIsNew Then
      Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        ' Assigning through the property raises PropertyChanged for the new key without marking
        ' the record dirty.
        Me.DeliveryEventItemID = scCommand.ExecuteScalar()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(scCommand)
        scCommand.ExecuteNonQuery()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If
  End Sub

  ''' <summary>
  ''' A record that was never stored has no row, so nothing is sent. The flags are not changed after
  ''' a delete.
  ''' </summary>
  Public Sub Delete(ByVal scConnection As SqlConnection,
                    Optional ByVal stTransaction As SqlTransaction = Nothing)
    If Not m_blnIsNew Then
      Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(scCommand)
        scCommand.ExecuteNonQuery()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Sends only new or dirty records to a merge with insert and update on and delete off, so table
  ''' rows absent from the list stay untouched. Example: among five records with one new and one
  ''' edited, two rows reach #Source and the result can read Inserted 1, Updated 1, Total 2.
  ''' </summary>
  Public Shared Function Save(ByVal lstRecords As List(Of SmsDeliveryEventItem), ByVal scConnection As SqlConnection,
                              Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
    Dim llstModified As New LinkedList(Of SmsDeliveryEventItem)

    For Each uRecord As SmsDeliveryEventItem In lstRecords
      If uRecord.m_blnIsNew OrElse uRecord.m_blnIsDirty Then
        llstModified.AddLast(uRecord)
      End If
    Next

    ' Every record in the list gets clean flags afterwards, because the filtered array is what
    ' BulkMerge resets.
    Return BulkMerge(llstModified.ToArray(), True, True, False, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Passes every record and enables delete with no partition fields, so any table row whose key is
  ''' absent from the list is removed. Clean records are sent too so their rows survive, and their
  ''' zero modified bit keeps them from being updated. An empty list deletes every row.
  ''' </summary>
  Public Shared Function Sync(ByVal lstRecords As List(Of SmsDeliveryEventItem), ByVal scConnection As SqlConnection,
                              Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
    Return SmsDeliveryEventItem.BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Removes rows by key only. Other fields are ignored and the objects' flags are left as they
  ''' are.
  ''' </summary>
  Public Shared Function Delete(ByVal lstRecords As List(Of SmsDeliveryEventItem), ByVal scConnection As SqlConnection,
                                Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
    Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
  End Function

#End Region

#Region "Protected synchronous methods"

  ''' <summary>
  ''' Order matters: the temp table must exist before the upload, the MERGE reads it, and the
  ''' Finally drops it on the same connection so the next bulk call can create #Source again.
  ''' Creation sits outside the Try, so a failed CREATE never runs a DROP against a missing table.
  ''' </summary>
  Private Shared Function BulkMerge(ByVal atRecords As SmsDeliveryEventItem(), ByVal blnInsert As Boolean,
                                    ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection,
                                    ByVal stTransaction As SqlTransaction) As Changes
    Dim uChanges As Changes
    Dim uRecord As SmsDeliveryEventItem

    CreateMergeSourceTempTable(scConnection, stTransaction)

    Try
      ' Records are uploaded in array order, which is how __RecordIndex__ values line up with
      ' array positions.
      UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

      Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        uChanges = SmsDeliveryEventItem.ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
      End Using

    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    ' Reached only when the merge succeeded. Every record passed in, including ones the merge left
    ' unchanged, is now treated as stored and clean. After a failure the flags stay set, so a
    ' retry sees the records as pending.
    For Each uRecord In atRecords
      uRecord.m_blnIsNew = False
      uRecord.m_blnIsDirty = False
    Next

    Return uChanges
  End Function

  ''' <summary>
  ''' Follows the same create, fill, run and drop sequence as BulkMerge, but #Source has one column
  ''' holding the keys to delete. Returns the server's affected-row count, which includes only keys
  ''' that matched a row.
  ''' </summary>
  Private Shared Function BulkDelete(ByVal atRecords As SmsDeliveryEventItem(), ByVal scConnection As SqlConnection,
                                     ByVal stTransaction As SqlTransaction) As Integer
    Dim intChanged As Integer

    CreateDeleteSourceTempTable(scConnection, stTransaction)

    Try
      ' The DataTable is disposed in the inner Finally, while #Source is dropped in the outer one
      ' even if the copy or the delete fails.
      Dim dtDelete As DataTable = CreateBulkDeleteTable()
      Try
        For Each uRecord As SmsDeliveryEventItem In atRecords
          Dim drRow As DataRow = dtDelete.NewRow()
          uRecord.SetRowDelete(drRow)
          dtDelete.Rows.Add(drRow)
        Next

        ' Columns are mapped by name, so each DataTable column reaches the same-named #Source
        ' column regardless of position.
        Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          sbc.DestinationTableName = "#Source"
          For Each dcColumn As DataColumn In dtDelete.Columns
            sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
          Next

          sbc.WriteToServer(dtDelete)
        End Using

      Finally
        dtDelete.Dispose()
      End Try

      ' Runs only after the whole key set has been copied, so one statement removes every matching
      ' row.
      Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        intChanged = scDelete.ExecuteNonQuery()
      End Using

    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    Return intChanged
  End Function

  Private Shared Function ProcessMerge(ByVal atRecords As SmsDeliveryEventItem(), ByVal scMerge As SqlCommand,
                                       ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer

    Using drReader = scMerge.ExecuteReader()
      Try
        While drReader.Read()
          ' A delete has no source row, so its index is NULL and no record is touched. For inserts
          ' and updates the index is the record's position in atRecords. Example: index 2 with key
          ' 57 sets atRecords(2).DeliveryEventItemID to 57. The IDENTITY(0, 1) values must follow
          ' the upload order for this to hold.
          If Not drReader.IsDBNull(2) Then atRecords(drReader(2)).DeliveryEventItemID = drReader(0)
          ' $action yields upper-case words, and lowering them lets the cases match. Any other
          ' text is not counted.
          Select Case CStr(drReader(1)).ToLower
            Case "insert"
              intInserted += 1
            Case "update"
              intUpdated += 1
            Case "delete"
              intDeleted += 1
          End Select
        End While

      Finally
        drReader.Close()
      End Try
    End Using

    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

  ''' <summary>
  ''' Builds an in-memory table in the order of atRecords and bulk-copies it into #Source. The
  ''' server numbers each row through the __RecordIndex__ identity, which has no DataTable column.
  ''' </summary>
  Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As SmsDeliveryEventItem(),
                                              ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
    ' The DataTable is disposed in the Finally whether or not the bulk copy succeeds.
    Dim dtMerge As DataTable = SmsDeliveryEventItem.CreateBulkMergeTable()
    Try
      For Each uRecord As SmsDeliveryEventItem In atRecords
        Dim drRow As DataRow = dtMerge.NewRow()
        uRecord.SetRowMerge(drRow)
        dtMerge.Rows.Add(drRow)
      Next

      Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
        sbc.DestinationTableName = "#Source"
        For Each dcColumn As DataColumn In dtMerge.Columns
          sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
        Next

        sbc.WriteToServer(dtMerge)
      End Using

    Finally
      dtMerge.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' __RecordIndex__ starts at 0 and steps by 1 so it can act as an index into atRecords.
  ''' __MODIFIED__ is NOT NULL, so every uploaded row must carry the flag.
  ''' </summary>
  Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection,
                                                  ByVal stTransaction As SqlTransaction)
    ' ItemIdentifier is VARCHAR(MAX) here so that any string value fits on upload.
    Dim strCommand As String = "CREATE TABLE [#Source] " &
                               "(" &
                               "[DeliveryEventItemID] INT" &
                               ", [DeliveryEventID] INT" &
                               ", [ItemIdentifier] VARCHAR(MAX)" &
                               ", [__RecordIndex__] BIGINT IDENTITY(0, 1)" &
                               ", [__MODIFIED__] BIT NOT NULL" &
                               ")"

    Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Holds only keys, matching the single column from CreateBulkDeleteTable.
  ''' </summary>
  Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection,
                                                   ByVal stTransaction As SqlTransaction)
    Dim strCommand As String = "CREATE TABLE [#Source] (" &
                               "[DeliveryEventItemID] INT" &
                               ")"

    Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Used by both bulk paths. #Source is a local temp table tied to the connection's session, so it
  ''' must be dropped before another bulk call on that connection creates it again.
  ''' </summary>
  Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection,
                                           ByVal stTransaction As SqlTransaction)
    Dim strCommand As String = "DROP TABLE [#Source]"

    Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Column names must equal the #Source columns because the bulk copy maps by name. The column
  ''' order must match the indexes used in SetRowMerge.
  ''' </summary>
  Private Shared Function CreateBulkMergeTable() As DataTable
    Dim dtTable As New DataTable("DeliveryEventItems")
    dtTable.Columns.Add("DeliveryEventItemID", GetType(Integer))
    dtTable.Columns.Add("DeliveryEventID", GetType(Integer))
    dtTable.Columns.Add("ItemIdentifier", GetType(String))
    dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

    Return dtTable
  End Function

  Private Shared Function CreateBulkDeleteTable() As DataTable
    Dim dtTable As New DataTable("DeliveryEventItems")
    dtTable.Columns.Add("DeliveryEventItemID", GetType(Integer))
    Return dtTable
  End Function

  ''' <summary>
  ''' Returns the first column of the first row, or Nothing when the command yields no rows.
  ''' </summary>
  Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
    Return scCommand.ExecuteScalar()
  End Function

  ''' <summary>
  ''' Reads at most one row, and Nothing tells the caller that the query matched nothing.
  ''' </summary>
  Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As SmsDeliveryEventItem
    Dim uRecord As SmsDeliveryEventItem = Nothing

    Using drReader = scCommand.ExecuteReader()
      Try
        ' Only the first row is turned into an object, and any further rows are discarded when the
        ' reader closes.
        If drReader.Read() Then uRecord = New SmsDeliveryEventItem(drReader)

      Finally
        drReader.Close()
      End Try
    End Using

    Return uRecord
  End Function

  ''' <summary>
  ''' Every row becomes an object through the positional constructor, so the command must select
  ''' columns in CreateSelect's order.
  ''' </summary>
  Protected Shared Function LoadFromCommandList(
      ByVal scCommand As SqlCommand) As List(Of SmsDeliveryEventItem)
    Dim lstRecords As New List(Of SmsDeliveryEventItem)

    Using drReader = scCommand.ExecuteReader()
      Try
        While drReader.Read()
          lstRecords.Add(New SmsDeliveryEventItem(drReader))
        End While

      Finally
        drReader.Close()
      End Try
    End Using

    Return lstRecords
  End Function

  ''' <summary>
  ''' Binds a value to a typed parameter so that WHERE text can hold placeholders instead of literal
  ''' values.
  ''' </summary>
  Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType,
                                        ByVal objValue As Object) As SqlParameter
    Return New SqlParameter(strName, sdtType) With {.Value = objValue}
  End Function

  ''' <summary>
  ''' Each WHERE string is wrapped in parentheses and joined with AND. Example: {"a = 1", "b = 2"}
  ''' gives WHERE (a = 1) AND (b = 2) across two lines. A Nothing or empty array adds no clause and
  ''' no parameters.
  ''' </summary>
  Protected Shared Function CreateCount(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(),
                                        ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Dim strCommand As String = "SELECT COUNT(*)" & vbCrLf &
                               "FROM [DeliveryEventItems]"

    ' The parentheses keep an OR inside one condition from leaking into the others.
    If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then strCommand &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"

    Dim scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT

    If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

    Return scCommand
  End Function

  ''' <summary>
  ''' Passes a limit of -1, which means no TOP clause.
  ''' </summary>
  Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(),
                                         ByVal astrSort As String(), ByVal scConnection As SqlConnection,
                                         ByVal stTransaction As SqlTransaction) As SqlCommand
    Return SmsDeliveryEventItem.CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
  End Function

  Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(),
                                         ByVal astrSort As String(), ByVal intLimit As Integer,
                                         ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    ' Any negative limit leaves out TOP, while 0 or more adds TOP (n), so a limit of 0 returns no
    ' rows.
    Dim strCommand As String = If(intLimit < 0, "SELECT ", "SELECT TOP (" & intLimit & ") ")

    strCommand &= "[DeliveryEventItemID], [DeliveryEventID], [ItemIdentifier]" & vbCrLf &
                  "FROM [DeliveryEventItems]"

    If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then strCommand &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
    ' Sort strings are inserted as given and joined with commas, for example {"[DeliveryEventID]
    ' DESC", "[DeliveryEventItemID]"}.
    If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then strCommand &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)

    Dim scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT

    If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

    Return scCommand
  End Function

  ''' <summary>
  ''' OUTPUT sends the generated key into a table variable, and the final SELECT returns it as the
  ''' first column of the first row, which Save reads with ExecuteScalar.
  ''' </summary>
  Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Dim strCommand As String = "DECLARE @Output TABLE([DeliveryEventItemID] INT);" & vbCrLf &
                               "INSERT INTO [DeliveryEventItems] ([DeliveryEventID], [ItemIdentifier])" & vbCrLf &
                               "OUTPUT INSERTED.[DeliveryEventItemID] INTO @Output" & vbCrLf &
                               "VALUES (@DeliveryEventID, @ItemIdentifier);" & vbCrLf &
                               "SELECT * FROM @Output"
    Dim scCommand As New SqlCommand(strCommand, scConnection, stTransaction) With
        {
            .CommandTimeout = SQLTIMEOUT
        }
    ' Parameters are added without values. SetParamsInsert fills them by index, so this order is
    ' part of the contract.
    scCommand.Parameters.Add("@DeliveryEventID", SqlDbType.Int)
    scCommand.Parameters.Add("@ItemIdentifier", SqlDbType.VarChar)

    Return scCommand
  End Function

  ''' <summary>
  ''' Writes both data fields for the given key. A key that matches no row updates nothing and
  ''' raises no error.
  ''' </summary>
  Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Dim strCommand As String = "UPDATE [DeliveryEventItems]" & vbCrLf &
                               "SET [DeliveryEventID] = @DeliveryEventID, [ItemIdentifier] = @ItemIdentifier" &
                               vbCrLf &
                               "WHERE ([DeliveryEventItemID] = @DeliveryEventItemID)"
    Dim scCommand As New SqlCommand(strCommand, scConnection, stTransaction) With {
        .CommandTimeout = SQLTIMEOUT
    }
    scCommand.Parameters.Add("@DeliveryEventItemID", SqlDbType.Int)
    scCommand.Parameters.Add("@DeliveryEventID", SqlDbType.Int)
    scCommand.Parameters.Add("@ItemIdentifier", SqlDbType.VarChar)

    Return scCommand
  End Function

  ''' <summary>
  ''' Removes one row by key, and SetParamsDelete fills the single parameter.
  ''' </summary>
  Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Dim strCommand As String = "DELETE FROM [DeliveryEventItems]" & vbCrLf &
                               "WHERE [DeliveryEventItemID] = @DeliveryEventItemID"
    Dim scCommand As New SqlCommand(strCommand, scConnection, stTransaction) With {
        .CommandTimeout = SQLTIMEOUT
      }
    scCommand.Parameters.Add("@DeliveryEventItemID", SqlDbType.Int)

    Return scCommand
  End Function

  Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean,
                                          ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection,
                                          ByVal stTransaction As SqlTransaction) As SqlCommand
    ' Rows match when both keys are equal or both are NULL. A record that never received a key
    ' carries 0, so it matches only a table row whose key is 0.
    Dim strCommand As String = "DECLARE @Output TABLE([DeliveryEventItemID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
                               "MERGE INTO [DeliveryEventItems] AS d" & vbCrLf &
                               "USING [#Source] AS s" & vbCrLf &
                               "ON (((d.[DeliveryEventItemID] IS NOT NULL AND s.[DeliveryEventItemID] IS NOT NULL AND d.[DeliveryEventItemID] = s.[DeliveryEventItemID]) OR (d.[DeliveryEventItemID] IS NULL AND s.[DeliveryEventItemID] IS NULL)))" & vbCrLf

    If Not (astrPartitionFields Is Nothing) AndAlso astrPartitionFields.Length > 0 Then
      ' Each partition field adds d.field = s.field to the match condition, with its name escaped
      ' by EscapeSqlName.
      strCommand &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & SmsDeliveryEventItem.EscapeSqlName(strField) & " = s." & SmsDeliveryEventItem.EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
    End If

    If blnInsert Then
      strCommand &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
      strCommand &= "    THEN INSERT ([DeliveryEventID], [ItemIdentifier])" & vbCrLf
      strCommand &= "    VALUES (s.[DeliveryEventID], s.[ItemIdentifier])" & vbCrLf
    End If

    If blnDelete Then
      If Not (astrPartitionFields Is Nothing) AndAlso astrPartitionFields.Length > 0 Then
        ' With partition fields, only table rows whose partition values equal the like-named @
        ' parameters are candidates for deletion.
        strCommand &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & SmsDeliveryEventItem.EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
      Else
        strCommand &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
      End If

      strCommand &= "    THEN DELETE" & vbCrLf
    End If

    If blnUpdate Then
      ' The bit comes from m_blnIsDirty, so matched rows from clean records stay unchanged and
      ' produce no output row.
      strCommand &= "WHEN MATCHED AND " & SmsDeliveryEventItem.EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
      strCommand &= "    THEN UPDATE SET d.[DeliveryEventID] = s.[DeliveryEventID], d.[ItemIdentifier] = s.[ItemIdentifier]" & vbCrLf
    End If

    ' INSERTED holds the key of the new or updated row. For a DELETE it is NULL, and so is the
    ' source record index.
    strCommand &= "OUTPUT INSERTED.[DeliveryEventItemID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
    strCommand &= "SELECT * FROM @Output"

    Dim scCommand As New SqlCommand(strCommand, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

    Return scCommand
  End Function

  ''' <summary>
  ''' Keys match as in the MERGE, and the returned count is the number of table rows removed.
  ''' </summary>
  Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Dim strCommand As String = "DELETE d" & vbCrLf &
                               "FROM [DeliveryEventItems] d" & vbCrLf &
                               "INNER JOIN [#Source] s ON (((d.[DeliveryEventItemID] IS NOT NULL AND s.[DeliveryEventItemID] IS NOT NULL AND d.[DeliveryEventItemID] = s.[DeliveryEventItemID]) OR (d.[DeliveryEventItemID] IS NULL AND s.[DeliveryEventItemID] IS NULL)))"

    Dim scCommand As New SqlCommand(strCommand, scConnection, stTransaction) With
        {
            .CommandTimeout = SQLTIMEOUT
        }

    Return scCommand
  End Function

  ''' <summary>
  ''' Doubles any closing bracket before wrapping, so a]b becomes [a]]b] and the name stays a single
  ''' identifier.
  ''' </summary>
  Private Shared Function EscapeSqlName(ByVal strName As String) As String
    Return "[" & strName.Replace("]", "]]") & "]"
  End Function

  ''' <summary>
  ''' Resolves column positions once per reader so the ordinal constructor can read many rows
  ''' without looking names up again.
  ''' </summary>
  Public NotInheritable Class Ordinals
    Public FieldDeliveryEventItemID As Integer
    Public FieldDeliveryEventID As Integer
    Public FieldItemIdentifier As Integer

    Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
      Dim lstNames As New List(Of String)
      Dim inCount As Integer = drReader.FieldCount - 1

      For inIndex As Integer = 0 To inCount
        ' Names are lowered so the lookup ignores case.
        lstNames.Add(drReader.GetName(inIndex).ToLower)
      Next

      ' The prefix is appended as given while the names are lowered, so only a lower-case prefix
      ' finds its columns. Example: columns e_DeliveryEventItemID and e_ItemIdentifier with prefix
      ' e_ give 0, -1 and 1.
      FieldDeliveryEventItemID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveryeventitemid")
      FieldDeliveryEventID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveryeventid")
      FieldItemIdentifier = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "itemidentifier")
    End Sub
  End Class

  ''' <summary>
  ''' Counts from one merge. Total is the sum, so 2 inserted, 1 updated and 0 deleted gives 3.
  ''' </summary>
  Public Structure Changes
    Public Total As Integer
    Public Inserted As Integer
    Public Updated As Integer
    Public Deleted As Integer

    Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
      Total = intInserted + intUpdated + intDeleted
      Inserted = intInserted
      Updated = intUpdated
      Deleted = intDeleted
    End Sub
  End Structure

#End Region

#Region "Asynchronous methods"

  ''' <summary>
  ''' Builds the same COUNT command as GetCount and awaits the scalar.
  ''' </summary>
  Public Shared Async Function GetCountAsync(
      ByVal scConnection As SqlConnection,
      Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Using scCommand As SqlCommand = SmsDeliveryEventItem.CreateCount(Nothing, Nothing, scConnection, stTransaction)
      Return Await SmsDeliveryEventItem.LoadFromScalarAsync(scCommand)
    End Using
  End Function

  Public Shared Async Function LoadAllAsync(
      ByVal scConnection As SqlConnection,
      Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SmsDeliveryEventItem))
    Using scCommand As SqlCommand = SmsDeliveryEventItem.CreateSelect(Nothing, Nothing, Nothing, scConnection,
                                                                      stTransaction)
      Return Await SmsDeliveryEventItem.LoadFromCommandListAsync(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Returns Nothing when no row has the key, as LoadByID does.
  ''' </summary>
  Public Shared Async Function LoadByIDAsync(ByVal intDeliveryEventItemID As Integer,
                                              ByVal scConnection As SqlConnection,
                                              Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of SmsDeliveryEventItem)
    Using scCommand As SqlCommand = SmsDeliveryEventItem.CreateSelect(New String() {"[DeliveryEventItemID] = @DeliveryEventItemID"},
                                                                      New SqlParameter() {
                                                                        SmsDeliveryEventItem.CreateParam(
                                                                            "@DeliveryEventItemID", SqlDbType.Int,
                                                                            intDeliveryEventItemID)}, Nothing,
                                                                      scConnection, stTransaction)
      Return Await SmsDeliveryEventItem.LoadFromCommandAsync(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Uses the same flag logic as Save. The flags are cleared only after the awaited command
  ''' completes.
  ''' </summary>
  Public Async Function SaveAsync(ByVal scConnection As SqlConnection,
                                  Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
    If m_blnIsNew Then
      Using scCommand As SqlCommand = SmsDeliveryEventItem.CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        Me.DeliveryEventItemID = Await scCommand.ExecuteScalarAsync()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using scCommand As SqlCommand = SmsDeliveryEventItem.CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(scCommand)
        Await scCommand.ExecuteNonQueryAsync()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If
  End Function

  ''' <summary>
  ''' Sends nothing for a record that was never stored.
  ''' </summary>
  Public Async Function DeleteAsync(ByVal scConnection As SqlConnection,
                                    Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
    If Not m_blnIsNew Then
      Using scCommand As SqlCommand = SmsDeliveryEventItem.CreateDelete(scConnection, stTransaction)
        SetParamsDelete(scCommand)
        Await scCommand.ExecuteNonQueryAsync()
      End Using
    End If
  End Function

  ''' <summary>
  ''' Sends only new or dirty records, with delete off, as the synchronous Save does.
  ''' </summary>
  Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of SmsDeliveryEventItem),
                                         ByVal scConnection As SqlConnection,
                                         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
    Dim llstModified As New LinkedList(Of SmsDeliveryEventItem)

    For Each uRecord As SmsDeliveryEventItem In lstRecords
      If uRecord.m_blnIsNew OrElse uRecord.m_blnIsDirty Then
        llstModified.AddLast(uRecord)
      End If
    Next

    Dim uChanges As Changes = Await SmsDeliveryEventItem.BulkMergeAsync(llstModified.ToArray(), True, True, False,
                                                                        scConnection, stTransaction)
    Return uChanges
  End Function

  ''' <summary>
  ''' Deletes every table row whose key is absent from the list, exactly as Sync does.
  ''' </summary>
  Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of SmsDeliveryEventItem),
                                         ByVal scConnection As SqlConnection,
                                         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
    Dim uChanges As Changes = Await SmsDeliveryEventItem.BulkMergeAsync(lstRecords.ToArray(), True, True, True,
                                                                        scConnection, stTransaction)
    Return uChanges
  End Function

  ''' <summary>
  ''' Removes rows by key only and returns the affected-row count.
  ''' </summary>
  Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of SmsDeliveryEventItem),
                                           ByVal scConnection As SqlConnection,
                                           Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Dim intChanged As Integer = Await SmsDeliveryEventItem.BulkDeleteAsync(lstRecords.ToArray(), scConnection,
                                                                           stTransaction)
    Return intChanged
  End Function

#End Region

#Region "Protected Asynchronous methods"

  ''' <summary>
  ''' Follows BulkMerge step for step, and the records are marked clean only when the merge
  ''' succeeds.
  ''' </summary>
  Private Shared Async Function BulkMergeAsync(ByVal atRecords As SmsDeliveryEventItem(), ByVal blnInsert As Boolean,
                                               ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection,
                                               ByVal stTransaction As SqlTransaction) As Task(Of Changes)
    Dim uChanges As Changes
    Dim uRecord As SmsDeliveryEventItem

    Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

    Try
      Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

      Using scMerge As SqlCommand = SmsDeliveryEventItem.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing,
                                                                         scConnection,
                                                                         stTransaction)
        uChanges = Await SmsDeliveryEventItem.ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
      End Using

    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    For Each uRecord In atRecords
      uRecord.m_blnIsNew = False
      uRecord.m_blnIsDirty = False
    Next

    Return uChanges
  End Function

  ''' <summary>
  ''' Mirrors BulkDelete: it creates #Source, copies the keys, runs the join delete and drops the
  ''' table in the Finally.
  ''' </summary>
  Private Shared Async Function BulkDeleteAsync(ByVal atRecords As SmsDeliveryEventItem(),
                                                ByVal scConnection As SqlConnection,
                                                ByVal stTransaction As SqlTransaction) As Task(Of Integer)
    Dim intChanged As Integer

    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

    Try
      Dim dtDelete As DataTable = CreateBulkDeleteTable()

      Try
        For Each uRecord As SmsDeliveryEventItem In atRecords
          Dim drRow As DataRow = dtDelete.NewRow()
          uRecord.SetRowDelete(drRow)
          dtDelete.Rows.Add(drRow)
        Next

        Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          sbc.DestinationTableName = "#Source"

          For Each dcColumn As DataColumn In dtDelete.Columns
            sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
          Next

          sbc.WriteToServer(dtDelete)
        End Using

      Finally
        dtDelete.Dispose()
      End Try

      Using scDelete As SqlCommand = SmsDeliveryEventItem.CreateBulkDelete(scConnection, stTransaction)
        intChanged = Await scDelete.ExecuteNonQueryAsync()
      End Using

    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    Return intChanged
  End Function

  Private Shared Async Function ProcessMergeAsync(ByVal atRecords As SmsDeliveryEventItem(),
                                                  ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection,
                                                  ByVal stTransaction As SqlTransaction) As Task(Of Changes)
    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer

    Using drReader = Await scMerge.ExecuteReaderAsync()
      Try
        While Await drReader.ReadAsync()
          If Not drReader.IsDBNull(2) Then atRecords(drReader(2)).DeliveryEventItemID = drReader(0)
          Select Case CStr(drReader(1)).ToLower
            Case "insert"
              intInserted += 1
            Case "update"
              intUpdated += 1
            Case "delete"
              intDeleted += 1
          End Select
        End While

      Finally
        drReader.Close()
      End Try
    End Using

    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

  ''' <summary>
  ''' Performs the same upload as UploadMergeRecordsToTemp but awaits the bulk write. Row order
  ''' again sets __RecordIndex__.
  ''' </summary>
  Private Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As SmsDeliveryEventItem(),
                                                              ByVal scConnection As SqlConnection,
                                                              ByVal stTransaction As SqlTransaction) As Task
    Dim dc As DataColumn
    Dim dtMerge As DataTable = SmsDeliveryEventItem.CreateBulkMergeTable()

    Try
      For Each uRecord As SmsDeliveryEventItem In atRecords
        Dim drRow As DataRow = dtMerge.NewRow()
        uRecord.SetRowMerge(drRow)
        dtMerge.Rows.Add(drRow)
      Next

      Using sbc = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
        sbc.DestinationTableName = "#Source"
        For Each dc In dtMerge.Columns
          sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
        Next

        Await sbc.WriteToServerAsync(dtMerge)
      End Using

    Finally
      dtMerge.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Uses the same #Source layout as CreateMergeSourceTempTable. The two must stay identical
  ''' because both merge paths share CreateBulkMerge.
  ''' </summary>
  Protected Shared Async Function CreateMergeSourceTempTableAsync(
      ByVal scConnection As SqlConnection,
      ByVal stTransaction As SqlTransaction) As Task
    Dim strCommand As String = "CREATE TABLE [#Source] " &
        "(" &
        "[DeliveryEventItemID] INT" &
        ", [DeliveryEventID] INT" &
        ", [ItemIdentifier] VARCHAR(MAX)" &
        ", [__RecordIndex__] BIGINT IDENTITY(0, 1)" &
        ", [__MODIFIED__] BIT NOT NULL" &
        ")"

    Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  ''' <summary>
  ''' Creates the one-column key table used by BulkDeleteAsync.
  ''' </summary>
  Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
    Dim strCommand As String = "CREATE TABLE [#Source] (" &
                               "[DeliveryEventItemID] INT" &
                               ")"

    Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  ''' <summary>
  ''' Drops #Source so a later bulk call on the session can create it again.
  ''' </summary>
  Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection,
                                                           ByVal stTransaction As SqlTransaction) As Task
    Dim strCommand As String = "DROP TABLE [#Source]"

    Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  ''' <summary>
  ''' Yields Nothing when the command returns no rows.
  ''' </summary>
  Protected Shared Async Function LoadFromScalarAsync(
      ByVal scCommand As SqlCommand) As Task(Of Object)
    Return Await scCommand.ExecuteScalarAsync()
  End Function

  ''' <summary>
  ''' Reads at most one row, and Nothing means no match.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandAsync(
      ByVal scCommand As SqlCommand) As Task(Of SmsDeliveryEventItem)
    Dim uRecord As SmsDeliveryEventItem = Nothing

    Using drReader = Await scCommand.ExecuteReaderAsync()
      Try
        If Await drReader.ReadAsync() Then _
          uRecord = New SmsDeliveryEventItem(drReader)

      Finally
        drReader.Close()
      End Try
    End Using

    Return uRecord
  End Function

  ''' <summary>
  ''' Rows are built with the positional constructor, so the command must select columns in
  ''' CreateSelect's order.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of SmsDeliveryEventItem))
    Dim lstRecords As New List(Of SmsDeliveryEventItem)

    Using drReader = Await scCommand.ExecuteReaderAsync()
      Try
        While Await drReader.ReadAsync()
          lstRecords.Add(New SmsDeliveryEventItem(drReader))
        End While

      Finally
        drReader.Close()
      End Try
    End Using

    Return lstRecords
  End Function

#End Region

End Class
