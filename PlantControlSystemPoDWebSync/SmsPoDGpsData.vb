' Maps rows of the PoDGpsData table to change-tracking objects and moves them to and from SQL
' Server, one record at a time or in bulk. Single records are read through CreateSelect and the
' reader constructors. They are written by Save and Delete, which choose an insert, update or
' delete from the m_blnIsNew and m_blnIsDirty flags that the property setters maintain. Bulk
' operations create a #Source temp table, bulk copy the records into it, run a MERGE or a join
' DELETE against the live table, and drop the temp table in a Finally block, all on the caller's
' connection and transaction. MERGE output rows are read back to copy generated keys into the
' matching objects and to count the changes, and each public operation has an Async twin that
' follows the same steps.
Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class SmsPoDGpsData

  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Raised by a setter only when the value actually changes, including when Save or a bulk merge
  ''' writes back a generated GpsDataID.
  ''' </summary>
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' CommandTimeout is measured in seconds, so 30 allows a command 30 seconds.
  ''' </summary>
  Public Const SQLTIMEOUT As Integer = 30

  ''' <summary>
  ''' Names both the last DataTable column filled by SetRowMerge and the BIT column of the merge
  ''' temp table; the MERGE updates a matched row only when this column is 1.
  ''' </summary>
  Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

  Private m_intGpsDataID As Integer
  Private m_intDeviceID As Integer
  Private m_dTimestampUTC As Date
  Private m_decLongitude As Decimal
  Private m_decLatitude As Decimal

  ''' <summary>
  ''' True only for objects made by the parameterless constructor and not yet saved; objects built
  ''' from a reader leave it False, so Save treats them as existing rows and updates rather than
  ''' inserts them.
  ''' </summary>
  Private m_blnIsNew As Boolean
  ''' <summary>
  ''' Set by every setter except GpsDataID's and cleared after a successful Save or bulk merge; it
  ''' picks the update branch in Save and supplies the __MODIFIED__ value in bulk merges.
  ''' </summary>
  Private m_blnIsDirty As Boolean

  ''' <summary>
  ''' A new record counts as unsaved, so Save inserts it and Delete does nothing until it has been
  ''' saved.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    m_blnIsNew = True
  End Sub

  ''' <summary>
  ''' Changing the key does not set m_blnIsDirty, so a key change alone does not make Save issue an
  ''' update; Save and the merge readers assign this property to store generated identities.
  ''' </summary>
  Public Property GpsDataID As Integer
    Get
      Return m_intGpsDataID
    End Get
    Set(value As Integer)
      If Not Object.Equals(m_intGpsDataID, value) Then
        m_intGpsDataID = value
        RaisePropertyChanged("GpsDataID")
      End If
    End Set
  End Property

  Public Property DeviceID As Integer
    Get
      Return m_intDeviceID
    End Get
    Set(value As Integer)
      ' Object.Equals compares the boxed values, so assigning the current value again neither
      ' marks the record dirty nor raises PropertyChanged; the other setters follow the same rule.
      If Not Object.Equals(m_intDeviceID, value) Then
        m_intDeviceID = value
        m_blnIsDirty = True
        RaisePropertyChanged("DeviceID")
      End If
    End Set
  End Property

  Public Property TimestampUTC As Date
    Get
      Return m_dTimestampUTC
    End Get
    Set(value As Date)
      If Not Object.Equals(m_dTimestampUTC, value) Then
        m_dTimestampUTC = value
        m_blnIsDirty = True
        RaisePropertyChanged("TimestampUTC")
      End If
    End Set
  End Property

  Public Property Longitude As Decimal
    Get
      Return m_decLongitude
    End Get
    Set(value As Decimal)
      If Not Object.Equals(m_decLongitude, value) Then
        m_decLongitude = value
        m_blnIsDirty = True
        RaisePropertyChanged("Longitude")
      End If
    End Set
  End Property

  Public Property Latitude As Decimal
    Get
      Return m_decLatitude
    End Get
    Set(value As Decimal)
      If Not Object.Equals(m_decLatitude, value) Then
        m_decLatitude = value
        m_blnIsDirty = True
        RaisePropertyChanged("Latitude")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reads columns by position 0 to 4, so the reader must have the column order CreateSelect
  ''' produces: GpsDataID, DeviceID, TimestampUTC, Longitude, Latitude. Both flags stay False, so
  ''' the record counts as saved and clean.
  ''' </summary>
  Protected Sub New(drReader As SqlDataReader)
    MyBase.New()
    m_intGpsDataID = drReader(0)
    m_intDeviceID = drReader(1)
    m_dTimestampUTC = drReader(2)
    m_decLongitude = drReader(3)
    m_decLatitude = drReader(4)
  End Sub

  ''' <summary>
  ''' Reads only the columns that Ordinals located; a field whose ordinal is -1 keeps its default
  ''' (0, or Date.MinValue). This lets a query return a subset of the columns, in any order or with
  ''' a prefix.
  ''' </summary>
  Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
    MyBase.New()
    If oOrdinals.FieldGpsDataID > -1 Then
      m_intGpsDataID = CInt(drReader(oOrdinals.FieldGpsDataID))
    End If
    If oOrdinals.FieldDeviceID > -1 Then
      m_intDeviceID = CInt(drReader(oOrdinals.FieldDeviceID))
    End If
    If oOrdinals.FieldTimestampUTC > -1 Then
      m_dTimestampUTC = CDate(drReader(oOrdinals.FieldTimestampUTC))
    End If
    If oOrdinals.FieldLongitude > -1 Then
      m_decLongitude = CDec(drReader(oOrdinals.FieldLongitude))
    End If
    If oOrdinals.FieldLatitude > -1 Then
      m_decLatitude = CDec(drReader(oOrdinals.FieldLatitude))
    End If
  End Sub

  Protected Sub RaisePropertyChanged(strPropertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
  End Sub

  ''' <summary>
  ''' Fills parameters by position, so the order must match the Add calls in CreateInsert: DeviceID,
  ''' TimestampUTC, Longitude, Latitude. GpsDataID is not sent because the database generates it.
  ''' </summary>
  Protected Sub SetParamsInsert(scCommand As SqlCommand)

    scCommand.Parameters(0).Value = m_intDeviceID
    scCommand.Parameters(1).Value = m_dTimestampUTC
    scCommand.Parameters(2).Value = m_decLongitude
    scCommand.Parameters(3).Value = m_decLatitude

  End Sub
  
  Protected Sub SetParamsUpdate(scCommand As SqlCommand)

    scCommand.Parameters(0).Value = m_intGpsDataID
    scCommand.Parameters(1).Value = m_intDeviceID
    scCommand.Parameters(2).Value = m_dTimestampUTC
    scCommand.Parameters(3).Value = m_decLongitude
    scCommand.Parameters(4).Value = m_decLatitude

  End Sub
  
  Protected Sub SetParamsDelete(scCommand As SqlCommand)

    scCommand.Parameters(0).Value = m_intGpsDataID

  End Sub

  ''' <summary>
  ''' Writes by column index into a row from CreateBulkMergeTable, so indexes 0 to 5 must follow its
  ''' column order; index 5 carries the dirty flag into __MODIFIED__.
  ''' </summary>
  Protected Sub SetRowMerge(drRow As DataRow)

    drRow(0) = m_intGpsDataID
    drRow(1) = m_intDeviceID
    drRow(2) = m_dTimestampUTC
    drRow(3) = m_decLongitude
    drRow(4) = m_decLatitude
    drRow(5) = m_blnIsDirty

  End Sub
  
  Protected Sub SetRowDelete(drRow As DataRow)

    drRow(0) = m_intGpsDataID

  End Sub

  ''' <summary>
  ''' Bracketed column names in the same order as the SELECT list built by CreateSelect.
  ''' </summary>
  Public Shared ReadOnly EscapedSelectFields As String() =
  {
    "[GpsDataID]",
    "[DeviceID]",
    "[TimestampUTC]",
    "[Longitude]",
    "[Latitude]"
  }

	''' <summary>
	''' Loads a row count.
	''' </summary>
	Public Overloads Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

    ' No WHERE clause or parameters are passed, so the count covers the whole table, and
    ' ExecuteScalar returns the single COUNT(*) value.
    Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
      Return CInt(LoadFromScalar(scCommand))
    End Using
		
	End Function

	''' <summary>
	''' Loads all records.
	''' </summary>
	Public Overloads Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of SmsPoDGpsData)
	
    Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return LoadFromCommandList(scCommand)
    End Using
		
	End Function

	''' <summary>
	''' Loads a single record.
	''' </summary>
	Public Overloads Shared Function LoadByID(intGpsDataID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As SmsPoDGpsData
	
		' The condition text is fixed and the ID travels as a typed parameter; LoadFromCommand
		' returns Nothing when no row has this ID.
		Using scCommand As SqlCommand = CreateSelect(
      {"[GpsDataID] = @GpsDataID"},
      {
				CreateParam("@GpsDataID", SqlDbType.Int, intGpsDataID)
      }, Nothing, scConnection, stTransaction)
      Return LoadFromCommand(scCommand)
    End Using
		
	End Function

  ''' <summary>
	''' Saves a record.
	''' </summary>
	Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
	
		' New records are inserted and get their identity back, saved records are updated only if
		' dirty, and a saved clean record causes no database call.
		If m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				' ExecuteScalar returns the first column of the first row of SELECT * FROM
				' @Output, which is the identity captured by OUTPUT INSERTED; assigning it through
				' the property raises PropertyChanged for the new key.
				GpsDataID = CInt(scCommand.ExecuteScalar())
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
	''' Deletes a record.
	''' </summary>
	Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		' An unsaved record has no row to delete, so nothing is sent; the flags are not changed by
		' a delete.
		If Not m_blnIsNew Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
        scCommand.ExecuteNonQuery()
      End Using
    End If
  End Sub


	''' <summary>
	''' Saves new or modified records into the database.
	''' </summary>
  Public Shared Function Save(lstRecords As List(Of SmsPoDGpsData), _
    scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

    ' Only save new or modified records.
    Dim lstNewOrModified As New LinkedList(Of SmsPoDGpsData)

    ' Records that are neither new nor dirty are skipped, so unchanged objects are never uploaded
    ' and cannot be counted as updates.
    For Each rec As SmsPoDGpsData In lstRecords
      If rec.m_blnIsNew OrElse rec.m_blnIsDirty Then lstNewOrModified.AddLast(rec)
    Next

		' This operation merges new and old values by performing an insert or update based on if the key fields exist in the database.
    Return BulkMerge(lstNewOrModified.ToArray, True, True, False, _
      scConnection, stTransaction)

	End Function

	''' <summary>
	''' Saves and syncronizes records into the database.
	''' </summary>
  Public Shared Function Sync(lstRecords As List(Of SmsPoDGpsData), _
    scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

		' This operation merges new and old values by performing an insert or update based on if the key fields exist in the database.
   Return BulkMerge(lstRecords.ToArray, True, True, True, _
      scConnection, stTransaction)

	End Function

	''' <summary>
	''' Deletes a list of records based on the primary key.
	''' </summary>
  Public Shared Function Delete(lstRecords As List(Of SmsPoDGpsData), _
    scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

    ' Passes the whole list; a record that was never saved has GpsDataID 0 and matches a live row
    ' only if one has that ID.
    Return BulkDelete(lstRecords.ToArray, _
      scConnection, stTransaction)

	End Function

	''' <summary>
	''' Bulk merges values into the database.
	''' </summary>
  Private Shared Function BulkMerge( _
    atRecords As SmsPoDGpsData(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, _
    scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

    ' Create the temporary table.
    CreateMergeSourceTempTable(scConnection, stTransaction)
    Dim crResults As Changes
    ' The create runs before Try, so a failed create does not lead to dropping a table that was
    ' never made; once #Source exists, Finally drops it even if the upload or merge throws.
    Try
      ' Bulk insert into temp table.
      UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

      ' Merge from temp to live table.
      Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, _
        Nothing, scConnection, stTransaction)
        crResults = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Finally
      ' Clean up the temp table.
      DropSourceTempTable(scConnection, stTransaction)
    End Try
    ' Flags are cleared only after the merge returns, so after an exception the records keep their
    ' state and can be saved again; in Sync every passed record is cleared, not just the changed
    ' ones.
    For Each rec As SmsPoDGpsData In atRecords
      rec.m_blnIsNew = False
      rec.m_blnIsDirty = False
    Next
    Return crResults

	End Function

	''' <summary>
	''' Bulk deletes values from the database.
	''' </summary>
  Private Shared Function BulkDelete( _
    atRecords As SmsPoDGpsData(), _
    scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer

    ' Create the temporary table.
    CreateDeleteSourceTempTable(scConnection, stTransaction)
    Try
      ' Bulk insert into temp table.
      Using dtTemp As DataTable = CreateBulkDeleteTable()
        Dim drRow As DataRow
        ' Only the key is copied for each record, because the join in CreateBulkDelete matches on
        ' the key alone.
        For Each rec As SmsPoDGpsData In atRecords
          drRow = dtTemp.NewRow()
          rec.SetRowDelete(drRow)
          dtTemp.Rows.Add(drRow)
        Next
        ' The bulk copy uses the caller's connection and transaction, which must be the session
        ' that created #Source, because a local temp table is visible only to its own session.
        Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          sbc.DestinationTableName = "#Source"
          ' Mapping by name means the DataTable's column order does not have to match the temp
          ' table's.
          For Each dcDataColumn As DataColumn In dtTemp.Columns
            sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcDataColumn.ColumnName, dcDataColumn.ColumnName))
          Next
          sbc.WriteToServer(dtTemp)
        End Using
      End Using

      ' Merge from temp to live table.
      Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        ' ExecuteNonQuery returns the number of live rows removed; IDs with no live row add
        ' nothing, so the result can be smaller than the list length.
        Dim intDeleted As Integer = scMerge.ExecuteNonQuery()
        Return intDeleted
      End Using
    Finally
      ' Clean up the temp table.
      DropSourceTempTable(scConnection, stTransaction)
    End Try

  End Function

  Private Shared Function ProcessMerge(atRecords As SmsPoDGpsData(), scMerge As SqlCommand, _
    scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
    Dim intTotalInserted As Integer
    Dim intTotalUpdated As Integer
    Dim intTotalDeleted As Integer

    Using drChanges As SqlDataReader = scMerge.ExecuteReader()
      Try
        While drChanges.Read
          ' First reliably capture the identity.
          If Not drChanges.IsDBNull(2) Then
            ' The record index is NULL for rows removed by WHEN NOT MATCHED BY SOURCE, which have
            ' no source row, so only inserts and updates write a key back. The index starts at 0
            ' and rises by one per uploaded row, so it equals the array position; uploading three
            ' records and reading (57, 'INSERT', 1) sets atRecords(1).GpsDataID to 57.
            Dim intIndex As Integer = CInt(drChanges(2))
            atRecords(intIndex).GpsDataID = CInt(drChanges(0))
          End If
          ' Then test for the action for this row.
          Select Case CStr(drChanges(1)).ToLower
            ' MERGE reports $action in upper case, and ToLower lets these lower-case labels match
            ' it.
            Case "insert"
              intTotalInserted += 1
            Case "update"
              intTotalUpdated += 1
            Case "delete"
              intTotalDeleted += 1
          End Select
        End While
      Finally
        drChanges.Close()
      End Try
    End Using

    ' The three counts come only from rows the merge actually touched, so a matched but clean
    ' record adds to none of them.
    Return New Changes(intTotalInserted, intTotalUpdated, intTotalDeleted)

  End Function

  ''' <summary>
  ''' Builds one DataTable row per record in array order; #Source numbers the rows through its
  ''' identity column, which the upload leaves unmapped because the DataTable has no __RecordIndex__
  ''' column.
  ''' </summary>
  Private Shared Sub UploadMergeRecordsToTemp(atRecords As SmsPoDGpsData(), scConnection As SqlConnection, stTransaction As SqlTransaction)
    Using dtTemp As DataTable = CreateBulkMergeTable()
      Dim drRow As DataRow
      For Each rec As SmsPoDGpsData In atRecords
        drRow = dtTemp.NewRow()
        rec.SetRowMerge(drRow)
        dtTemp.Rows.Add(drRow)
      Next
      Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
        sbc.DestinationTableName = "#Source"
        For Each dcDataColumn As DataColumn In dtTemp.Columns
          sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcDataColumn.ColumnName, dcDataColumn.ColumnName))
        Next
        sbc.WriteToServer(dtTemp)
      End Using
    End Using
  End Sub

	''' <summary>
	''' Create a merge source temp table.
	''' </summary>
  Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

    ' DATETIME2(7) and DECIMAL(29,9) set how values are held in #Source before the merge copies
    ' them. __RecordIndex__ is filled by the server starting at 0 for the first copied row, and
    ' ProcessMerge depends on that numbering.
    Dim strSql As String = _
        "CREATE TABLE [#Source] ([GpsDataID] INT, [DeviceID] INT, [TimestampUTC] DATETIME2(7), " & _
      "[Longitude] DECIMAL(29,9), [Latitude] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
      "[__MODIFIED__] BIT NOT NULL)"
    Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using

	End Sub

  ''' <summary>
	''' Create a delete source temp table.
	''' </summary>
  Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

    ' Holds only the key, matching the single column of CreateBulkDeleteTable.
    Dim strSql As String = _
        "CREATE TABLE [#Source] ([GpsDataID] INT)"
    Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using

	End Sub

	''' <summary>
	''' Drop a temp table.
	''' </summary>
  Protected Shared Sub DropSourceTempTable( _
    scConnection As SqlConnection, stTransaction As SqlTransaction)

    ' Every bulk path calls this in a Finally, so #Source is gone before the next bulk call on the
    ' same connection, which would otherwise fail to create the table again.
    Dim strSql As String = _
        "DROP TABLE [#Source]"
    Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using

  End Sub

  ''' <summary>
  ''' Column names must equal the #Source column names for the name-based bulk copy mappings, and
  ''' their order must match the indexes used in SetRowMerge; the DataTable's own name is not used
  ''' as the destination.
  ''' </summary>
  Private Shared Function CreateBulkMergeTable() As DataTable

    Dim dtTable As New DataTable("PoDGpsData")
		With dtTable.Columns
      .Add("GpsDataID", GetType(Integer))
      .Add("DeviceID", GetType(Integer))
      .Add("TimestampUTC", GetType(Date))
      .Add("Longitude", GetType(Decimal))
      .Add("Latitude", GetType(Decimal))
			.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		End With

    Return dtTable

  End Function

  Private Shared Function CreateBulkDeleteTable() As DataTable

    Dim dtTable As New DataTable("PoDGpsData")
		With dtTable.Columns
      .Add("GpsDataID", GetType(Integer))
		End With

    Return dtTable

  End Function

  ''' <summary>
  ''' Returns the raw first column of the first row, and GetCount converts it with CInt.
  ''' </summary>
  Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object

    Dim objResult As Object = scCommand.ExecuteScalar()

    Return objResult

  End Function

  ''' <summary>
  ''' Reads only the first row and ignores any further rows; Nothing is returned when there are
  ''' none.
  ''' </summary>
  Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As SmsPoDGpsData

    Dim obj As SmsPoDGpsData = Nothing
    Using drReader As SqlDataReader = scCommand.ExecuteReader()
      Try
        If drReader.Read() Then
          obj = New SmsPoDGpsData(drReader)
        End If
      Finally
        drReader.Close()
      End Try
    End Using

    Return obj

  End Function

  ''' <summary>
  ''' Returns an empty list rather than Nothing when the command yields no rows.
  ''' </summary>
  Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of SmsPoDGpsData)
    Dim lstResult As New List(Of SmsPoDGpsData)

    Using drReader As SqlDataReader = scCommand.ExecuteReader()
      Try
        While drReader.Read()
          lstResult.Add(New SmsPoDGpsData(drReader))
        End While
      Finally
        drReader.Close()
      End Try
    End Using

    Return lstResult

  End Function

  Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
    Return New SqlParameter(strName, sdtType) With {.Value = objValue}
  End Function

  Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

    Dim strSql As String =
      "SELECT COUNT(*)" & vbCrLf &
      "FROM [PoDGpsData]"
    If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
      strSql &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
    End If
    Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
    Return scCommand

  End Function

  ''' <summary>
  ''' Passes -1 as the limit, which leaves out the TOP clause.
  ''' </summary>
  Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Any negative limit leaves out TOP, while 0 or more adds it: 10 gives SELECT TOP (10), and 0
  ''' returns no rows. Sort entries are joined with commas into ORDER BY as given.
  ''' </summary>
  Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

    Dim strTop As String
    If intLimit < 0 Then
      strTop = "SELECT "
    Else
      strTop = "SELECT TOP (" & intLimit & ") "
    End If
    Dim strSql As String = String.Concat(strTop,
      "[GpsDataID], " & _
      "[DeviceID], " & _
      "[TimestampUTC], " & _
      "[Longitude], " & _
      "[Latitude]" & vbCrLf &
      "FROM [PoDGpsData]")
    If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
      strSql &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
    End If
    If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
      strSql &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
    End If
    Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
    Return scCommand

  End Function

  ''' <summary>
  ''' OUTPUT INTO a table variable, followed by a SELECT from it, returns the new key as a result
  ''' set that ExecuteScalar reads in Save.
  ''' </summary>
  Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		' This SQL statement inserts a record, gets the identity, and returns the identity as a select.
		Dim strSql As String = _
            "DECLARE @Output TABLE([GpsDataID] INT);" & vbCrLf & _
    "INSERT INTO [PoDGpsData] ([DeviceID], [TimestampUTC], [Longitude], [Latitude])" & vbCrLf & _
    "OUTPUT INSERTED.[GpsDataID] INTO @Output" & vbCrLf & _
    "VALUES (@DeviceID, @TimestampUTC, @Longitude, @Latitude);" & vbCrLf & _
				"SELECT * FROM @Output"
    Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    With scCommand.Parameters
      .Add("@DeviceID", SqlDbType.Int)
      .Add("@TimestampUTC", SqlDbType.DateTime2)
      .Add("@Longitude", SqlDbType.Decimal)
      .Add("@Latitude", SqlDbType.Decimal)
    End With
    Return scCommand

  End Function

  Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

    Dim strSql As String = _
            "UPDATE [PoDGpsData]" & vbCrLf & _
            "SET [DeviceID] = @DeviceID, [TimestampUTC] = @TimestampUTC, [Longitude] = @Longitude, " & _
            "[Latitude] = @Latitude" & vbCrLf & _
            "WHERE ([GpsDataID] = @GpsDataID)"
    Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    With scCommand.Parameters
      .Add("@GpsDataID", SqlDbType.Int)
      .Add("@DeviceID", SqlDbType.Int)
      .Add("@TimestampUTC", SqlDbType.DateTime2)
      .Add("@Longitude", SqlDbType.Decimal)
      .Add("@Latitude", SqlDbType.Decimal)
    End With
    Return scCommand

  End Function

  Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

    Dim strSql As String = _
            "DELETE FROM [PoDGpsData]" & vbCrLf & _
            "WHERE [GpsDataID] = @GpsDataID"
    Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    With scCommand.Parameters
      .Add("@GpsDataID", SqlDbType.Int)
    End With
    Return scCommand

  End Function

  ''' <summary>
  ''' Creates a bulk merge command.
  ''' </summary>
  Private Shared Function CreateBulkMerge(blnInsert As Boolean,
    blnUpdate As Boolean, blnDelete As Boolean,
    astrPartitionFields As String(),
    scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

    ' The ON clause matches equal keys and also treats two NULL keys as a match. New records
    ' arrive with key 0, so they reach WHEN NOT MATCHED BY TARGET unless a live row has ID 0.
    Dim strSql As String = _
        "DECLARE @Output TABLE([GpsDataID] INT, " & _
        "[__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
        "MERGE INTO [PoDGpsData] AS d" & vbCrLf & _
    "USING [#Source] AS s" & vbCrLf & _
    "ON (((d.[GpsDataID] IS NOT NULL AND s.[GpsDataID] IS NOT NULL AND " & _
        "d.[GpsDataID] = s.[GpsDataID]) OR (d.[GpsDataID] IS NULL AND s.[GpsDataID] IS NULL)))" & vbCrLf
    ' Both callers in this class pass Nothing for astrPartitionFields, so they never add these
    ' extra equality conditions on escaped field names.
    If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
      strSql &= "AND (" & String.Join(") AND (",
        astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) _
        & ")" & vbCrLf
    End If
    If blnInsert Then
      strSql &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
      strSql &= "    THEN INSERT ([DeviceID], [TimestampUTC], [Longitude], [Latitude])" & vbCrLf
      strSql &= "    VALUES (s.[DeviceID], s.[TimestampUTC], s.[Longitude], s.[Latitude])" & vbCrLf
    End If
    ' With blnDelete, as Sync passes it, every live row with no matching source row is deleted:
    ' syncing a list that holds IDs 4 and 9 removes all other rows, and syncing an empty list
    ' removes every row.
    If blnDelete Then
      If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
        strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (",
          astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) _
          & ")" & vbCrLf
      Else
        strSql &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
      End If
      strSql &= "    THEN DELETE" & vbCrLf
    End If
    If blnUpdate Then
      ' Matched rows whose record was not dirty are left alone. For example, a Sync of one clean
      ' and one dirty saved record updates only the dirty one, while the clean one still keeps its
      ' row from being deleted.
      strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf 'unique modified flag passed in as source table
      strSql &= "    THEN UPDATE SET " &
        "d.[DeviceID] = s.[DeviceID], d.[TimestampUTC] = s.[TimestampUTC], d.[Longitude] = s.[Longitude], d.[Latitude] = s.[Latitude]" & vbCrLf
    End If
    ' $action gives INSERT, UPDATE or DELETE for each affected row, and s.[__RecordIndex__] links
    ' each output row back to the array passed to ProcessMerge; ProcessMerge reads this column
    ' order by position.
    strSql &= "OUTPUT INSERTED.[GpsDataID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
    strSql &= "SELECT * FROM @Output"
    Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    Return scCommand

  End Function

  ''' <summary>
  ''' Creates a bulk delete command.
  ''' </summary>
  Private Shared Function CreateBulkDelete(
    scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

    ' The join condition is the same as the merge ON clause, so only live rows whose key appears
    ' in #Source are removed.
    Dim strSql As String = _
      "DELETE d" & vbCrLf & _
      "FROM [PoDGpsData] d" & vbCrLf & _
    "INNER JOIN [#Source] s ON (((d.[GpsDataID] IS NOT NULL AND s.[GpsDataID] IS NOT NULL AND " & _
      "d.[GpsDataID] = s.[GpsDataID]) OR (d.[GpsDataID] IS NULL AND s.[GpsDataID] IS NULL)))"
    Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    Return scCommand

  End Function

  ''' <summary>
  ''' Doubles any closing bracket before wrapping the name in brackets, so a]b becomes [a]]b].
  ''' </summary>
  Private Shared Function EscapeSqlName(strName As String) As String

    Return "[" & strName.Replace("]", "]]") & "]"

  End Function

  ''' <summary>
  ''' Removes rows strictly older than the cutoff: with a cutoff of 12:00, a row stamped 11:59 is
  ''' deleted and a row stamped exactly 12:00 is kept.
  ''' </summary>
  Public Shared Sub DeleteOldRecords(dCutoffUtc As Date, _
    scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

    Dim strSql As String = _
    "DELETE FROM [PoDGpsData] WHERE [TimestampUTC] < @CutoffUtc;"
    Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
      scCommand.Parameters.Add("@CutoffUtc", SqlDbType.DateTime2).Value = dCutoffUtc
      scCommand.ExecuteNonQuery()
    End Using

  End Sub

  ''' <summary>
  ''' A sealed class to track column ordinal positions.
  ''' </summary>
  Public NotInheritable Class Ordinals

    Public FieldGpsDataID As Integer
    Public FieldDeviceID As Integer
    Public FieldTimestampUTC As Integer
    Public FieldLongitude As Integer
    Public FieldLatitude As Integer

    ''' <summary>
    ''' Names are lower-cased before lookup, so matching ignores case; IndexOf gives -1 for a
    ''' missing name and the first position when a name appears twice. With the prefix "g_", the
    ''' GpsDataID ordinal is the position of a column named g_gpsdataid.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
      Dim lstFields As New List(Of String)
      For intField As Integer = 0 To drReader.FieldCount - 1
        lstFields.Add(drReader.GetName(intField).ToLower)
      Next
      FieldGpsDataID = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "gpsdataid").ToLower)
      FieldDeviceID = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "deviceid").ToLower)
      FieldTimestampUTC = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "timestamputc").ToLower)
      FieldLongitude = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "longitude").ToLower)
      FieldLatitude = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "latitude").ToLower)
    End Sub

  End Class

  ''' <summary>
  ''' Counts from one merge; a Sync that inserts 2 rows, updates 1 and deletes 3 gives a Total of 6.
  ''' </summary>
  Public Structure Changes

    Public Total As Integer
    Public Inserted As Integer
    Public Updated As Integer
    Public Deleted As Integer

    Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
      Total = intInserted + intUpdated + intDeleted
      Inserted = intInserted
      Updated = intUpdated
      Deleted = intDeleted
    End Sub

  End Structure

  ''' <summary>
  ''' Loads a row count asynchronously.
  ''' </summary>
  Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

    ' Same whole-table count as GetCount, with the scalar awaited.
    Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
      Return CInt(Await LoadFromScalarAsync(scCommand))
    End Using

  End Function

  ''' <summary>
  ''' Loads all records asynchronously.
  ''' </summary>
  Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SmsPoDGpsData))

    Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return Await LoadFromCommandListAsync(scCommand)
    End Using

  End Function

  ''' <summary>
  ''' Loads a single record asynchronously.
  ''' </summary>
  Public Shared Async Function LoadByIDAsync(intGpsDataID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of SmsPoDGpsData)

    Using scCommand As SqlCommand = CreateSelect(
      {"[GpsDataID] = @GpsDataID"},
      {
        CreateParam("@GpsDataID", SqlDbType.Int, intGpsDataID)
      }, Nothing, scConnection, stTransaction)
      ' Returns Nothing when no row has the ID, as LoadByID does.
      Return Await LoadFromCommandAsync(scCommand)
    End Using

  End Function

  ''' <summary>
  ''' Saves a record asynchronously.
  ''' </summary>
  Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

    ' Same branches as Save: insert with the identity read back, update only when dirty, otherwise
    ' no database call.
    If m_blnIsNew Then
      Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        GpsDataID = CInt(Await scCommand.ExecuteScalarAsync())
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

  ''' <summary>
  ''' Deletes a record asynchronously.
  ''' </summary>
  Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
    ' As in Delete, an unsaved record sends nothing and the flags are left unchanged.
    If Not m_blnIsNew Then
      Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(scCommand)
        Await scCommand.ExecuteNonQueryAsync()
      End Using
    End If
  End Function

  ''' <summary>
  ''' Saves new or modified records into the database asynchronously.
  ''' </summary>
  Public Shared Async Function SaveAsync(lstRecords As List(Of SmsPoDGpsData), _
    scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

    ' Only save new or modified records.
    Dim lstNewOrModified As New LinkedList(Of SmsPoDGpsData)

    ' Filters exactly as the synchronous Save, so only new or dirty records are merged.
    For Each rec As SmsPoDGpsData In lstRecords
      If rec.m_blnIsNew OrElse rec.m_blnIsDirty Then lstNewOrModified.AddLast(rec)
    Next

    ' This operation merges new and old values by performing an insert or update based on if the key fields exist in the database.
    Return Await BulkMergeAsync(lstNewOrModified.ToArray, True, True, False, _
      scConnection, stTransaction)

  End Function

  ''' <summary>
  ''' Saves and syncronizes records into the database asynchronously.
  ''' </summary>
  Public Shared Async Function SyncAsync(lstRecords As List(Of SmsPoDGpsData), _
    scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

    ' This operation merges new and old values by performing an insert or update based on if the key fields exist in the database.
    Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, _
      scConnection, stTransaction)

  End Function

  ''' <summary>
  ''' Deletes a list of records based on the primary key asynchronously.
  ''' </summary>
  Public Shared Async Function DeleteAsync(lstRecords As List(Of SmsPoDGpsData), _
    scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

    Return Await BulkDeleteAsync(lstRecords.ToArray, _
      scConnection, stTransaction)

  End Function

  ''' <summary>
  ''' Bulk merges values into the database asynchronously.
  ''' </summary>
  Private Shared Async Function BulkMergeAsync( _
    atRecords As SmsPoDGpsData(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, _
    scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

    ' Create the temporary table.
    Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
    Dim crResults As Changes
    ' Follows the same order as BulkMerge: create, upload, merge, drop in Finally, then clear the
    ' flags only if the merge succeeded.
    Try
      ' Bulk insert into temp table.
      Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

      ' Merge from temp to live table.
      Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, _
        Nothing, scConnection, stTransaction)
        crResults = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Finally
      ' Clean up the temp table.
      DropSourceTempTable(scConnection, stTransaction)
    End Try
    For Each rec As SmsPoDGpsData In atRecords
      rec.m_blnIsNew = False
      rec.m_blnIsDirty = False
    Next
    Return crResults

  End Function

  ''' <summary>
  ''' Bulk deletes values from the database asynchronously.
  ''' </summary>
  Private Shared Async Function BulkDeleteAsync( _
    atRecords As SmsPoDGpsData(), _
    scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

    ' Create the temporary table.
    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
    Try
      ' Bulk insert into temp table.
      Using dtTemp As DataTable = CreateBulkDeleteTable()
        Dim drRow As DataRow
        ' Uploads only the keys, as BulkDelete does, for the key-only join in CreateBulkDelete.
        For Each rec As SmsPoDGpsData In atRecords
          drRow = dtTemp.NewRow()
          rec.SetRowDelete(drRow)
          dtTemp.Rows.Add(drRow)
        Next
        Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          sbc.DestinationTableName = "#Source"
          For Each dcDataColumn As DataColumn In dtTemp.Columns
            sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcDataColumn.ColumnName, dcDataColumn.ColumnName))
          Next
          sbc.WriteToServer(dtTemp)
        End Using
      End Using

      ' Merge from temp to live table.
      Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        ' Returns the count of live rows removed, as in BulkDelete.
        Dim intDeleted As Integer = Await scMerge.ExecuteNonQueryAsync()
        Return intDeleted
      End Using
    Finally
      ' Clean up the temp table.
      DropSourceTempTable(scConnection, stTransaction)
    End Try

  End Function

  Private Shared Async Function ProcessMergeAsync(atRecords As SmsPoDGpsData(), scMerge As SqlCommand, _
    scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
    Dim intTotalInserted As Integer
    Dim intTotalUpdated As Integer
    Dim intTotalDeleted As Integer

    Using drChanges As SqlDataReader = Await scMerge.ExecuteReaderAsync()
      Try
        ' Reads the output exactly as ProcessMerge does, using the record index at ordinal 2 to
        ' map each row back into atRecords.
        While Await drChanges.ReadAsync()
          ' First reliably capture the identity.
          If Not drChanges.IsDBNull(2) Then
            Dim intIndex As Integer = CInt(drChanges(2))
            atRecords(intIndex).GpsDataID = CInt(drChanges(0))
          End If
          ' Then test for the action for this row.
          Select Case CStr(drChanges(1)).ToLower
            Case "insert"
              intTotalInserted += 1
            Case "update"
              intTotalUpdated += 1
            Case "delete"
              intTotalDeleted += 1
          End Select
        End While
      Finally
        drChanges.Close()
      End Try
    End Using

    Return New Changes(intTotalInserted, intTotalUpdated, intTotalDeleted)

  End Function

  ''' <summary>
  ''' Row order must match the array order here too, so that the server-assigned __RecordIndex__
  ''' values line up with atRecords in ProcessMergeAsync.
  ''' </summary>
  Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords As SmsPoDGpsData(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Using dtTemp As DataTable = CreateBulkMergeTable()
      Dim drRow As DataRow
      For Each rec As SmsPoDGpsData In atRecords
        drRow = dtTemp.NewRow()
        rec.SetRowMerge(drRow)
        dtTemp.Rows.Add(drRow)
      Next
      Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
        sbc.DestinationTableName = "#Source"
        For Each dcDataColumn As DataColumn In dtTemp.Columns
          sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcDataColumn.ColumnName, dcDataColumn.ColumnName))
        Next
        Await sbc.WriteToServerAsync(dtTemp)
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Create a merge source temp table asynchronously.
  ''' </summary>
  Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    ' Must keep the same columns as CreateMergeSourceTempTable, because both paths share the same
    ' upload table layout and the same CreateBulkMerge command.
    Dim strSql As String = _
        "CREATE TABLE [#Source] ([GpsDataID] INT, [DeviceID] INT, [TimestampUTC] DATETIME2(7), " & _
      "[Longitude] DECIMAL(29,9), [Latitude] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
      "[__MODIFIED__] BIT NOT NULL)"
    Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using

  End Function

  ''' <summary>
  ''' Create a delete source temp table asynchronously.
  ''' </summary>
  Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Dim strSql As String = _
        "CREATE TABLE [#Source] ([GpsDataID] INT)"
    Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using

  End Function

  ''' <summary>
  ''' Drop a temp table asynchronously.
  ''' </summary>
  Protected Shared Async Function DropSourceTempTableAsync( _
    scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Dim strSql As String = _
        "DROP TABLE [#Source]"
    Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using

  End Function

  Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)

    Dim objResult As Object = Await scCommand.ExecuteScalarAsync()

    Return objResult

  End Function

  Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of SmsPoDGpsData)

    Dim obj As SmsPoDGpsData = Nothing
    Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
      Try
        ' Reads only the first row, giving Nothing when the command returns none.
        If Await drReader.ReadAsync() Then
          obj = New SmsPoDGpsData(drReader)
        End If
      Finally
        drReader.Close()
      End Try
    End Using

    Return obj

  End Function

  Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of SmsPoDGpsData))
    Dim lstResult As New List(Of SmsPoDGpsData)

    Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
      Try
        ' Each row is read by position through the protected reader constructor, so the command
        ' must use CreateSelect's column order.
        While Await drReader.ReadAsync()
          lstResult.Add(New SmsPoDGpsData(drReader))
        End While
      Finally
        drReader.Close()
      End Try
    End Using

    Return lstResult

  End Function

End Class
