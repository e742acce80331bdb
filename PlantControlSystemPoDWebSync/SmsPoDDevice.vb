Imports System.Data.SqlClient

''' <summary>
''' Represents a row of the 'PoDDevice' table.
''' </summary>
Public Class SmsPoDDevice
	Implements System.ComponentModel.INotifyPropertyChanged

#Region "Members"

	''' <summary>
	''' The standard timeout type queries (without bulk data transfers).
	''' </summary>
	''' <remarks>30 seconds; CommandTimeout counts seconds.</remarks>
	Public Const SQLTIMEOUT As Integer = 30

	''' <summary>
	''' The name of the MODIFIED flag column used in bulk MERGE operations.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	Private m_intDeviceID As Integer 'DeviceID int (32,0)
	Private m_strDeviceName As String 'DeviceName nvarchar(max)
	Private m_dLastTimestampUTC As Date? 'LastTimestampUTC datetime2 (7,0)
	Private m_decLastLongitude As Decimal? 'LastLongitude decimal (29,9)
	Private m_decLastLatitude As Decimal? 'LastLatitude decimal (29,9)

	''' <summary>
	''' IsNew selects INSERT over UPDATE. IsDirty is set by every setter except DeviceID and decides
	''' whether an existing record is written.
	''' </summary>
	Private m_blnIsNew As Boolean
	Private m_blnIsDirty As Boolean

#End Region 'Members

#Region "Object Lifecycle"

	''' <summary>
	''' Initialises a new instance of the <see cref="SmsPoDDevice"/> class.
	''' </summary>
	Public Sub New()
		' A new instance is inserted on Save even if no property was set. Its fields start at 0
		' and Nothing.
		m_blnIsNew = True
	End Sub 'New

	''' <summary>
	''' Initialises a new instance of the <see cref="SmsPoDDevice"/> class.
	''' </summary>
	''' <param name="drReader">The <see cref="SqlDataReader"/> containing the database data to initialise with.
	''' Note:
	''' Requires a reader that includes the columns of the <see cref="EscapedSelectFields"/> array in that order.</param>
	Protected Sub New(drReader As SqlDataReader)
		' Columns are read by position, so the reader's first five columns must be DeviceID,
		' DeviceName, LastTimestampUTC, LastLongitude and LastLatitude, in the order CreateSelect
		' emits them. DeviceName must not be NULL, because CStr throws InvalidCastException on
		' DBNull. Both flags stay False, so a loaded record is saved with an UPDATE.
		m_intDeviceID = CInt(drReader(0))
		m_strDeviceName = CStr(drReader(1))
		' DBNull becomes an empty Date?. The value is kept exactly as read, with no time-zone
		' conversion.
		m_dLastTimestampUTC = If(drReader.IsDBNull(2), New Date?(), CDate(drReader(2)))
		m_decLastLongitude = If(drReader.IsDBNull(3), New Decimal?(), CDec(drReader(3)))
		m_decLastLatitude = If(drReader.IsDBNull(4), New Decimal?(), CDec(drReader(4)))
	End Sub 'New

	''' <summary>
	''' Initialises a new instance of the <see cref="SmsPoDDevice"/> class using ordinal values.
	''' </summary>
	''' <param name="drReader">The <see cref="SqlDataReader"/> containing the database data to initialise with.</param>
	''' <param name="oOrdinals">The ordinal values for the corresponding fields.</param>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
		' An ordinal of -1 means the column was not found. The field then keeps its default (0 or
		' Nothing) and no error is raised. DeviceName, when present, still must not be NULL.
		If oOrdinals.FieldDeviceID > -1 Then m_intDeviceID = CInt(drReader(oOrdinals.FieldDeviceID))
		If oOrdinals.FieldDeviceName > -1 Then m_strDeviceName = CStr(drReader(oOrdinals.FieldDeviceName))
		If oOrdinals.FieldLastTimestampUTC > -1 Then m_dLastTimestampUTC = If(drReader.IsDBNull(oOrdinals.FieldLastTimestampUTC), New Date?(), CDate(drReader(oOrdinals.FieldLastTimestampUTC)))
		If oOrdinals.FieldLastLongitude > -1 Then m_decLastLongitude = If(drReader.IsDBNull(oOrdinals.FieldLastLongitude), New Decimal?(), CDec(drReader(oOrdinals.FieldLastLongitude)))
		If oOrdinals.FieldLastLatitude > -1 Then m_decLastLatitude = If(drReader.IsDBNull(oOrdinals.FieldLastLatitude), New Decimal?(), CDec(drReader(oOrdinals.FieldLastLatitude)))
	End Sub 'New

#End Region 'Object Lifecycle

#Region "INotifyPropertyChanged"

	''' <summary>
	''' Property values have changed.
	''' </summary>
	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Fires the <see cref="PropertyChanged"/> event.
	''' </summary>
	''' <param name="strPropertyName">The name of the property that changed.</param>
	Protected Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
	End Sub 'RaisePropertyChanged

#End Region 'INotifyPropertyChanged

#Region "Properties"

	Public Property DeviceID As Integer
		Get
			Return m_intDeviceID
		End Get
		Set(value As Integer)
			' Changing DeviceID does not set the dirty flag. Save on a loaded record therefore
			' writes nothing when only the key changed. The UPDATE and DELETE commands find the
			' row by the current DeviceID value.
			If Object.Equals(m_intDeviceID, value) Then Return

			m_intDeviceID = value
			RaisePropertyChanged("DeviceID")
		End Set
	End Property 'DeviceID

	Public Property DeviceName As String
		Get
			Return m_strDeviceName
		End Get
		Set(value As String)
			' Object.Equals compares the boxed values, so setting an equal value, or Nothing over
			' Nothing, raises no event and leaves the dirty flag alone.
			If Object.Equals(m_strDeviceName, value) Then Return

			m_strDeviceName = value
			m_blnIsDirty = True
			RaisePropertyChanged("DeviceName")
		End Set
	End Property 'DeviceName

	Public Property LastTimestampUTC As Date?
		Get
			Return m_dLastTimestampUTC
		End Get
		Set(value As Date?)
			If Object.Equals(m_dLastTimestampUTC, value) Then Return

			m_dLastTimestampUTC = value
			m_blnIsDirty = True
			RaisePropertyChanged("LastTimestampUTC")
		End Set
	End Property 'LastTimestampUTC

	Public Property LastLongitude As Decimal?
		Get
			Return m_decLastLongitude
		End Get
		Set(value As Decimal?)
			If Object.Equals(m_decLastLongitude, value) Then Return

			m_decLastLongitude = value
			m_blnIsDirty = True
			RaisePropertyChanged("LastLongitude")
		End Set
	End Property 'LastLongitude

	Public Property LastLatitude As Decimal?
		Get
			Return m_decLastLatitude
		End Get
		Set(value As Decimal?)
			If Object.Equals(m_decLastLatitude, value) Then Return

			m_decLastLatitude = value
			m_blnIsDirty = True
			RaisePropertyChanged("LastLatitude")
		End Set
	End Property 'LastLatitude

#End Region 'Properties

#Region "Methods"

	''' <summary>
	''' Sets the insert parameters based on the fields of this instance.
	''' </summary>
	''' <param name="scCommand">The insert command.</param>
	Protected Sub SetParamsInsert(scCommand As SqlCommand)
		' Parameters are filled by index, so the order must match the Add calls in CreateInsert:
		' DeviceID, DeviceName, LastTimestampUTC, LastLongitude, LastLatitude. Empty nullable
		' properties are sent as DBNull.
		scCommand.Parameters(0).Value = m_intDeviceID
		scCommand.Parameters(1).Value = m_strDeviceName
		scCommand.Parameters(2).Value = If(m_dLastTimestampUTC.HasValue, m_dLastTimestampUTC.Value, DBNull.Value)
		scCommand.Parameters(3).Value = If(m_decLastLongitude.HasValue, m_decLastLongitude.Value, DBNull.Value)
		scCommand.Parameters(4).Value = If(m_decLastLatitude.HasValue, m_decLastLatitude.Value, DBNull.Value)
	End Sub 'SetParamsInsert

	''' <summary>
	''' Sets the update parameters based on the fields of this instance.
	''' </summary>
	''' <param name="scCommand">The update command.</param>
	Protected Sub SetParamsUpdate(scCommand As SqlCommand)
		' The order must match the Add calls in CreateUpdate. @DeviceID is index 0 even though it
		' appears last in the SQL, because named parameters are bound by name.
		scCommand.Parameters(0).Value = m_intDeviceID
		scCommand.Parameters(1).Value = m_strDeviceName
		scCommand.Parameters(2).Value = If(m_dLastTimestampUTC.HasValue, m_dLastTimestampUTC.Value, DBNull.Value)
		scCommand.Parameters(3).Value = If(m_decLastLongitude.HasValue, m_decLastLongitude.Value, DBNull.Value)
		scCommand.Parameters(4).Value = If(m_decLastLatitude.HasValue, m_decLastLatitude.Value, DBNull.Value)
	End Sub 'SetParamsUpdate

	''' <summary>
	''' Sets the delete parameters based on the fields of this instance.
	''' </summary>
	''' <param name="scCommand">The delete command.</param>
	Protected Sub SetParamsDelete(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = m_intDeviceID
	End Sub 'SetParamsDelete

	''' <summary>
	''' Sets the bulk MERGE source row fields based on the fields of this instance.
	''' </summary>
	''' <param name="drRow">The bulk MERGE data row.</param>
	Protected Sub SetRowMerge(drRow As DataRow)
		drRow(0) = m_intDeviceID
		drRow(1) = m_strDeviceName
		drRow(2) = If(m_dLastTimestampUTC.HasValue, m_dLastTimestampUTC.Value, DBNull.Value)
		drRow(3) = If(m_decLastLongitude.HasValue, m_decLastLongitude.Value, DBNull.Value)
		drRow(4) = If(m_decLastLatitude.HasValue, m_decLastLatitude.Value, DBNull.Value)
		' The dirty flag fills __MODIFIED__ and decides whether a matched row is updated. It has
		' no effect on inserts.
		drRow(5) = m_blnIsDirty
	End Sub 'SetRowMerge

	''' <summary>
	''' Sets the bulk delete source row fields based on the fields of this instance.
	''' </summary>
	''' <param name="drRow">The bulk delete data row.</param>
	Protected Sub SetRowDelete(drRow As DataRow)
		drRow(0) = m_intDeviceID
	End Sub 'SetRowDelete

#End Region 'Methods

#Region "Load Methods"

	''' <summary>
	''' Gets the total count of rows in the table.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The row count.</returns>
	Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			' COUNT(*) returns an int, so CInt only unboxes it. An empty table gives 0.
			Return CInt(LoadFromScalar(scCommand))
		End Using
	End Function 'GetCount

	''' <summary>
	''' Loads an array of all rows within the table.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The loaded objects.</returns>
	Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of SmsPoDDevice)
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function 'LoadAll

	''' <summary>
	''' Loads a <see cref="SmsPoDDevice"/> from the database by the table primary key.
	''' </summary>
	''' <param name="intDeviceID">The table primary key.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The loaded object, or nothing if not found.</returns>
	Public Shared Function LoadByID(intDeviceID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As SmsPoDDevice
		Using scCommand As SqlCommand = CreateSelect(
			New String() {
				"[DeviceID] = @DeviceID"
			},
			New SqlParameter() {
				CreateParam("@DeviceID", SqlDbType.Int, intDeviceID)
			},
			Nothing, scConnection, stTransaction)

			Return LoadFromCommand(scCommand)
		End Using
	End Function 'LoadByID

#End Region 'Load Methods

#Region "Save / Delete Methods"

	''' <summary>
	''' Saves this instance to the database.  Uses an INSERT if new, an UPDATE if pre-existing.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		If m_blnIsNew Then
			' INSERT
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				' The insert runs whatever the dirty flag says. Flags are cleared only after
				' ExecuteNonQuery returns, so a failed insert leaves the record new.
				SetParamsInsert(scCommand)
				' execute.
				scCommand.ExecuteNonQuery()
				' update state.
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		Else
			' UPDATE if required.
			If m_blnIsDirty Then
				' The affected-row count is not read. An UPDATE that finds no row with this
				' DeviceID still clears the dirty flag.
				Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)
					' execute.
					scCommand.ExecuteNonQuery()
					' update state.
					m_blnIsNew = False
					m_blnIsDirty = False
				End Using
			End If
		End If
	End Sub 'Save

	''' <summary>
	''' Deletes this instance from the database.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		' ensure a row exists in the database to delete.
		If m_blnIsNew Then Return
		' delete.
		Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
			' The flags are not changed after deleting. The instance still counts as existing, so
			' a later Save issues an UPDATE, not an INSERT.
			SetParamsDelete(scCommand)
			scCommand.ExecuteNonQuery()
		End Using
	End Sub 'Delete

	''' <summary>
	''' Save a range of <see cref="SmsPoDDevice"/> records within the database table.  The record will either be updated if the table primary key exists, or inserted if it does not.
	''' </summary>
	''' <param name="lstRecords">The records.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The table records that were inserted, updated, or deleted.</returns>
	Public Shared Function Save(lstRecords As List(Of SmsPoDDevice), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		' get the list of items to save.
		Dim lstItems As New LinkedList(Of SmsPoDDevice)
		For Each objItem As SmsPoDDevice In lstRecords
			' Only new or dirty records are uploaded, and BulkMerge runs with delete off, so table
			' rows missing from lstRecords stay. An empty or all-clean list still creates and
			' drops #Source and runs an empty MERGE, returning zero counts.
			If objItem.m_blnIsNew OrElse objItem.m_blnIsDirty Then
				lstItems.AddLast(objItem)
			End If
		Next
		' perform merge.
		Return BulkMerge(lstItems.ToArray(), True, True, False, scConnection, stTransaction)
	End Function 'Save

	''' <summary>
	''' Synchronise a list of <see cref="SmsPoDDevice"/> records with the database table.
	''' </summary>
	''' <param name="lstRecords">The records.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The table records that were inserted, updated, or deleted.</returns>
	Public Overloads Shared Function Sync(lstRecords As List(Of SmsPoDDevice), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		' perform merge.
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function 'Sync

	''' <summary>
	''' Deletes a list of <see cref="SmsPoDDevice"/> records from the database table.
	''' </summary>
	''' <param name="lstRecords">The records.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The number of table records that were deleted.</returns>
	Public Shared Function Delete(lstRecords As List(Of SmsPoDDevice), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		' perform bulk delete.
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
	End Function 'Delete

#End Region 'Save / Delete Methods

#Region "Bulk Data Transfer"

	''' <summary>
	''' Bulk data transfer using SqlBulkCopy.
	''' </summary>
	''' <param name="atRecords">The source array of records.</param>
	''' <param name="blnInsert">A value indicating whether to insert new values.</param>
	''' <param name="blnUpdate">A value indicating whether to update existing values.</param>
	''' <param name="blnDelete">A value indicating whether to delete existing values in the destination table that do not exist in the source table.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The destination rows that were inserted, updated, or deleted.</returns>
	Private Overloads Shared Function BulkMerge(atRecords() As SmsPoDDevice, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		' The table is created before the Try, so a failed CREATE leaves nothing to drop. Each
		' DeviceID should appear only once in atRecords. SQL Server's MERGE raises an error when
		' one target row is matched by more than one source row for an UPDATE, and two new records
		' with the same ID may collide on insert.
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Dim chResult As Changes
		Try
			' upload the source data.
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
			' process into destination table.
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				chResult = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Finally
			' #Source lives as long as the session, so it is dropped even on failure. Otherwise
			' the next bulk operation on the same connection would fail at CREATE TABLE because
			' the name is taken. The merge and delete paths share this name, so only one bulk
			' operation may run on a connection at a time.
			DropSourceTempTable(scConnection, stTransaction)
		End Try
		' reset object states.
		For Each objRecord As SmsPoDDevice In atRecords
			' This runs only when the upload and the MERGE have succeeded. After an exception the
			' flags keep their old values, so the same records are sent again on a retry. Records
			' skipped by the list Save were neither new nor dirty, so they need no reset.
			objRecord.m_blnIsNew = False
			objRecord.m_blnIsDirty = False
		Next
		' return.
		Return chResult
	End Function 'BulkMerge

	''' <summary>
	''' Bulk data transfer using SqlBulkCopy.
	''' </summary>
	''' <param name="atRecords">The source array of records.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The destination rows that were deleted.</returns>
	Private Shared Overloads Function BulkDelete(atRecords() As SmsPoDDevice, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try
			' upload the source data.
			Using dt As DataTable = CreateBulkDeleteTable()
				' upload the array to the temp table.
				For Each objRecord As SmsPoDDevice In atRecords
					Dim drRow As DataRow = dt.NewRow()
					objRecord.SetRowDelete(drRow)
					dt.Rows.Add(drRow)
				Next
				' send data to server.
				Using bcInsert As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					' The bulk copy must use the same connection and transaction that created
					' #Source, because a temporary table is visible only to the session that
					' created it.
					bcInsert.DestinationTableName = "#Source"
					For Each dcColumn As DataColumn In dt.Columns
						bcInsert.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next
					bcInsert.WriteToServer(dt)
				End Using
			End Using
			' process into destination table.
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' Returns the number of table rows removed. IDs not found in the table are
				' skipped, and a DeviceID listed twice removes its row once. The objects' flags
				' are not touched, and an empty list returns 0.
				Return scDelete.ExecuteNonQuery()
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
	End Function 'BulkDelete

	''' <summary>
	''' Processes a merge by counting the <b>Insert</b>, <b>Update</b> and <b>Delete</b> actions performed.
	''' </summary>
	''' <param name="atRecords">The records being synchronised.</param>
	''' <param name="scMerge">The Merge database command with the <b>OUTPUT</b> result set containing the actions and record indexes for all rows affected.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>A <see cref="Changes"/> value containing the number of each type of operation performed.</returns>
	Private Shared Function ProcessMerge(atRecords() As SmsPoDDevice, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
		' read all rows resulting from the merge statement result.
		Using drMerge As SqlDataReader = scMerge.ExecuteReader()
			Try
				Do While drMerge.Read()
					' $action arrives in upper case, and ToLower lets it meet the lower-case
					' cases. Any other value is ignored. Example: two new records and one modified
					' existing record give Changes(2, 1, 0) with Total 3.
					Select Case CStr(drMerge(0)).ToLower()
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				Loop
			Finally
				' The reader is read to the end and closed before the caller drops #Source on the
				' same connection. Without MARS a connection allows only one open reader, and the
				' DROP would fail while this one is open.
				drMerge.Close()
			End Try
		End Using
		' create the result.
		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function 'ProcessMerge

	''' <summary>
	''' Uploads the merge range of records to the temporary source table.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Private Shared Sub UploadMergeRecordsToTemp(atRecords() As SmsPoDDevice, scConnection As SqlConnection, stTransaction As SqlTransaction)
		' create the temporary table.
		Using dt As DataTable = CreateBulkMergeTable()
			' upload the array to the temp table.
			For Each objRecord As SmsPoDDevice In atRecords
				Dim drRow As DataRow = dt.NewRow()
				objRecord.SetRowMerge(drRow)
				dt.Rows.Add(drRow)
			Next
			' send data to server.
			Using bcInsert As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				bcInsert.DestinationTableName = "#Source"
				For Each dcColumn As DataColumn In dt.Columns
					' Columns must be mapped by name. #Source has the identity column
					' __RecordIndex__ between LastLatitude and __MODIFIED__, which the DataTable
					' lacks, so a positional copy would send the flag (DataTable column 5) into
					' the identity column (table column 5).
					bcInsert.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				bcInsert.WriteToServer(dt)
			End Using
		End Using
	End Sub 'UploadMergeRecordsToTemp

	''' <summary>
	''' Creates the temporary merge source table on the server.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		' The server fills __RecordIndex__ in upload order, starting at 0, so the first record of
		' the array gets 0 and the third gets 2. It is the only link from an OUTPUT row back to a
		' source record. __MODIFIED__ is NOT NULL, so every uploaded row must carry the flag.
		Dim strCmd As String = "CREATE TABLE [#Source] ([DeviceID] INT, [DeviceName] NVARCHAR(MAX), [LastTimestampUTC] DATETIME2(7), [LastLongitude] DECIMAL(29,9), [LastLatitude] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlCommand(strCmd, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub 'CreateMergeSourceTempTable

	''' <summary>
	''' Creates the temporary delete source table on the server.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		' The delete source holds only the key. CreateBulkDelete joins on DeviceID alone.
		Dim strCmd As String = "CREATE TABLE [#Source] ([DeviceID] INT)"
		Using scCommand As New SqlCommand(strCmd, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub 'CreateDeleteSourceTempTable

	''' <summary>
	''' Drops the temporary source table on the server.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strCmd As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(strCmd, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub 'DropSourceTempTable

	''' <summary>
	''' Creates the schema of the temporary merge source table.
	''' </summary>
	''' <returns>The <see cref="DataTable"/> instance representing the temp table.</returns>
	Private Shared Function CreateBulkMergeTable() As DataTable
		Dim dt As New DataTable("PoDDevice")

		dt.Columns.Add("DeviceID", GetType(Integer))
		dt.Columns.Add("DeviceName", GetType(String))
		dt.Columns.Add("LastTimestampUTC", GetType(Date))
		dt.Columns.Add("LastLongitude", GetType(Decimal))
		dt.Columns.Add("LastLatitude", GetType(Decimal))
		dt.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

		Return dt
	End Function 'CreateBulkMergeTable

	''' <summary>
	''' Creates the schema of the temporary delete source table.
	''' </summary>
	''' <returns>The <see cref="DataTable"/> instance representing the delete temp table.</returns>
	Private Shared Function CreateBulkDeleteTable() As DataTable
		Dim dt As New DataTable("PoDDevice")

		dt.Columns.Add("DeviceID", GetType(Integer))

		Return dt
	End Function 'CreateBulkDeleteTable

#End Region 'Bulk Data Transfer

#Region "Load Helper Methods"

	''' <summary>
	''' Loads a value from the database.
	''' </summary>
	''' <param name="scCommand">The command to execute.</param>
	''' <returns>The value.</returns>
	Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
		Return scCommand.ExecuteScalar()
	End Function 'LoadFromScalar

	''' <summary>
	''' Loads a row from the database.
	''' </summary>
	''' <param name="scCommand">The command to execute.</param>
	''' <returns>The object, or nothing.</returns>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As SmsPoDDevice
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				' Only the first row is turned into an object. The Finally also closes the reader
				' on the early Return.
				If drReader.Read() Then
					Return New SmsPoDDevice(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		' nothing found.
		Return Nothing
	End Function 'LoadFromCommand

	''' <summary>
	''' Loads a list of rows from the database.
	''' </summary>
	''' <param name="scCommand">The command to execute.</param>
	''' <returns>The list.</returns>
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of SmsPoDDevice)
		Dim lstItems = New List(Of SmsPoDDevice)

		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				' A query with no rows returns an empty list, never Nothing.
				Do While drReader.Read()
					lstItems.Add(New SmsPoDDevice(drReader))
				Loop
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstItems
	End Function 'LoadFromCommandList

	''' <summary>
	''' Creates a parameter for the command object.
	''' </summary>
	''' <param name="strName">The parameter name.</param>
	''' <param name="sdtType">The parameter type.</param>
	''' <param name="objValue">The parameter value.</param>
	''' <returns>The parameter.</returns>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		Return New SqlParameter(strName, sdtType) With {
			.Value = objValue
		}
	End Function 'CreateParam

#End Region 'Load Helper Methods

#Region "Command Generators"

	''' <summary>
	''' Creates the COUNT command.
	''' </summary>
	''' <param name="astrWhere">The WHERE clauses.</param>
	''' <param name="aspParams">The query parameters.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The <see cref="SqlCommand"/> instance.</returns>
	Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strCmd As String = "SELECT COUNT(*)" & vbNewLine &
				"FROM [PoDDevice]"

		' add where.
		If Not (astrWhere Is Nothing) AndAlso (astrWhere.Length > 0) Then
			' Each clause is wrapped in brackets and joined with AND. Example: {"[A] = 1", "[B] =
			' @B"} gives "WHERE ([A] = 1)" and "AND ([B] = @B)" on two lines. Clauses are raw SQL,
			' so values belong in aspParams.
			strCmd &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		Dim scCommand As New SqlCommand(strCmd, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}

		' add parameters.
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function 'CreateCount

	''' <summary>
	''' Creates the SELECT command.
	''' </summary>
	''' <param name="astrWhere">The WHERE clauses.</param>
	''' <param name="aspParams">The query parameters.</param>
	''' <param name="astrSort">The ORDER BY clauses.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The <see cref="SqlCommand"/> instance.</returns>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function 'CreateSelect

	''' <summary>
	''' Creates the SELECT command.
	''' </summary>
	''' <param name="astrWhere">The WHERE clauses.</param>
	''' <param name="aspParams">The query parameters.</param>
	''' <param name="astrSort">The ORDER BY clauses.</param>
	''' <param name="intLimit">The maximum number of records (use -1 for no limit).</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The <see cref="SqlCommand"/> instance.</returns>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strCmd As String
		If intLimit < 0 Then
			strCmd = "SELECT "
		Else
			' Any negative limit means no TOP clause. A limit of 0 gives TOP (0) and returns no
			' rows.
			strCmd = "SELECT TOP (" & intLimit & ") "
		End If
		strCmd &= "[DeviceID], [DeviceName], [LastTimestampUTC], [LastLongitude], [LastLatitude]" & vbNewLine &
				"FROM [PoDDevice]"

		' add where.
		If Not (astrWhere Is Nothing) AndAlso (astrWhere.Length > 0) Then
			strCmd &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		' add order.
		If Not (astrSort Is Nothing) AndAlso (astrSort.Length > 0) Then
			strCmd &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
		End If

		Dim scCommand As New SqlCommand(strCmd, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}

		' add parameters.
		If Not (aspParams Is Nothing) AndAlso (aspParams.Length > 0) Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function 'CreateSelect

	''' <summary>
	''' Creates the INSERT command.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The <see cref="SqlCommand"/> instance.</returns>
	Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strCmd As String = "INSERT INTO [PoDDevice] ([DeviceID], [DeviceName], [LastTimestampUTC], [LastLongitude], [LastLatitude])" & vbNewLine &
				"VALUES (@DeviceID, @DeviceName, @LastTimestampUTC, @LastLongitude, @LastLatitude)"

		Dim scCommand As New SqlCommand(strCmd, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
		scCommand.Parameters.Add("@DeviceID", SqlDbType.Int)
		scCommand.Parameters.Add("@DeviceName", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@LastTimestampUTC", SqlDbType.DateTime2)
		scCommand.Parameters.Add("@LastLongitude", SqlDbType.Decimal)
		scCommand.Parameters.Add("@LastLatitude", SqlDbType.Decimal)

		Return scCommand
	End Function 'CreateInsert

	''' <summary>
	''' Creates the UPDATE command.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The <see cref="SqlCommand"/> instance.</returns>
	Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strCmd As String = "UPDATE [PoDDevice]" & vbNewLine &
				"SET [DeviceName] = @DeviceName, [LastTimestampUTC] = @LastTimestampUTC, [LastLongitude] = @LastLongitude, [LastLatitude] = @LastLatitude" & vbNewLine &
				"WHERE ([DeviceID] = @DeviceID)"

		Dim scCommand As New SqlCommand(strCmd, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
		scCommand.Parameters.Add("@DeviceID", SqlDbType.Int)
		scCommand.Parameters.Add("@DeviceName", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@LastTimestampUTC", SqlDbType.DateTime2)
		scCommand.Parameters.Add("@LastLongitude", SqlDbType.Decimal)
		scCommand.Parameters.Add("@LastLatitude", SqlDbType.Decimal)

		Return scCommand
	End Function 'CreateUpdate

	''' <summary>
	''' Creates the DELETE command.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The <see cref="SqlCommand"/> instance.</returns>
	Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strCmd As String = "DELETE FROM [PoDDevice]" & vbNewLine &
				"WHERE [DeviceID] = @DeviceID"

		Dim scCommand As New SqlCommand(strCmd, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}
		scCommand.Parameters.Add("@DeviceID", SqlDbType.Int)

		Return scCommand
	End Function 'CreateDelete

	''' <summary>
	''' Creates the bulk Merge command.
	''' </summary>
	''' <param name="blnInsert">A value indicating whether to insert new values.</param>
	''' <param name="blnUpdate">A value indicating whether to update existing values.</param>
	''' <param name="blnDelete">A value indicating whether to delete existing values in the destination table that do not exist in the source table.</param>
	''' <param name="astrPartitionFields">An optional set of fields to partition the Delete operation.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The <see cref="SqlCommand"/> instance.</returns>
	''' <remarks>The server table [#Source] is mapped to the client table [PoDDevice].</remarks>
	Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' this query returns a list of all identity indexes affected along with the operation performed as either insert, update or delete.
		Dim strCmd As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
			"MERGE INTO [PoDDevice] AS d" & vbNewLine &
			"USING [#Source] AS s" & vbNewLine &
			"ON (((d.[DeviceID] IS NOT NULL AND s.[DeviceID] IS NOT NULL AND d.[DeviceID] = s.[DeviceID]) OR (d.[DeviceID] IS NULL AND s.[DeviceID] IS NULL)))" & vbNewLine
		' The ON condition above is null-safe: two NULL keys count as a match, which plain = would
		' not. BulkMerge always passes Nothing for the partition fields, so rows are matched on
		' DeviceID alone.
		If Not (astrPartitionFields Is Nothing) AndAlso (astrPartitionFields.Length > 0) Then
			strCmd &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) ("d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField))).ToArray()) & ")" & vbNewLine
		End If
		If blnInsert Then
			strCmd &= "WHEN NOT MATCHED BY TARGET" & vbNewLine &
			"    THEN INSERT ([DeviceID], [DeviceName], [LastTimestampUTC], [LastLongitude], [LastLatitude])" & vbNewLine &
			"    VALUES (s.[DeviceID], s.[DeviceName], s.[LastTimestampUTC], s.[LastLongitude], s.[LastLatitude])" & vbNewLine
		End If
		' With no partition fields this branch deletes every table row whose DeviceID is not in
		' #Source. Sync uploads the whole list, so a Sync with an empty list empties the PoDDevice
		' table.
		If blnDelete Then
			If Not (astrPartitionFields Is Nothing) AndAlso (astrPartitionFields.Length > 0) Then
				strCmd &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) ("d." & EscapeSqlName(strField) & " = @" & strField)).ToArray()) & ")" & vbNewLine
			Else
				strCmd &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If
			strCmd &= "    THEN DELETE" & vbNewLine
		End If
		' Matched rows are rewritten only when their __MODIFIED__ flag is 1, meaning the record
		' was dirty when uploaded. Matched clean rows produce no output row and are not counted.
		' Unmatched source rows are inserted whatever their flag.
		If blnUpdate Then
			strCmd &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine & _
				"    THEN UPDATE SET d.[DeviceName] = s.[DeviceName], d.[LastTimestampUTC] = s.[LastTimestampUTC], d.[LastLongitude] = s.[LastLongitude], d.[LastLatitude] = s.[LastLatitude]" & vbNewLine
		End If
		' OUTPUT writes one row per affected target row. $action is 'INSERT', 'UPDATE' or
		' 'DELETE', and the record index is NULL for deletes because no source row exists. Routing
		' OUTPUT through a table variable keeps the statement valid on a target with enabled
		' triggers, where OUTPUT without INTO is rejected.
		strCmd &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine & _
			"SELECT * FROM @Output"

		Dim scCommand As New SqlCommand(strCmd, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}

		Return scCommand
	End Function 'CreateBulkMerge

	''' <summary>
	''' Creates the bulk delete command.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The <see cref="SqlCommand"/> instance.</returns>
	Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strCmd As String = "DELETE d" & vbNewLine & _
			"FROM [PoDDevice] d" & vbNewLine & _
			"INNER JOIN [#Source] s ON (((d.[DeviceID] IS NOT NULL AND s.[DeviceID] IS NOT NULL AND d.[DeviceID] = s.[DeviceID]) OR (d.[DeviceID] IS NULL AND s.[DeviceID] IS NULL)))"

		Dim scCommand As New SqlCommand(strCmd, scConnection, stTransaction) With {
			.CommandTimeout = SQLTIMEOUT
		}

		Return scCommand
	End Function 'CreateBulkDelete

	''' <summary>
	''' Escapes an SQL object name with square brackets.
	''' </summary>
	''' <param name="strName">The name to escape.</param>
	''' <returns>The escaped name.</returns>
	Private Shared Function EscapeSqlName(strName As String) As String
		' Closing brackets are doubled so the name cannot end the quoted identifier early.
		' Example: "a]b" becomes "[a]]b]".
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function 'EscapeSqlName

	''' <summary>
	''' Contains the column name array used in SELECT queries for the <see cref="SmsPoDDevice"/> class.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields() As String = New String() { _
			"[DeviceID]", _
			"[DeviceName]", _
			"[LastTimestampUTC]", _
			"[LastLongitude]", _
			"[LastLatitude]"
	}

	''' <summary>
	''' Contains the column offsets for fields.
	''' </summary>
	Public NotInheritable Class Ordinals

		''' <summary>
		''' The "DeviceID" field offset.
		''' </summary>
		Public FieldDeviceID As Integer

		''' <summary>
		''' The "DeviceName" field offset.
		''' </summary>
		Public FieldDeviceName As Integer

		''' <summary>
		''' The "LastTimestampUTC" field offset.
		''' </summary>
		Public FieldLastTimestampUTC As Integer

		''' <summary>
		''' The "LastLongitude" field offset.
		''' </summary>
		Public FieldLastLongitude As Integer

		''' <summary>
		''' The "LastLatitude" field offset.
		''' </summary>
		Public FieldLastLatitude As Integer

		''' <summary>
		''' Initialises a new instance of the <see cref="Ordinals"/> class.
		''' </summary>
		''' <param name="drReader">The <see cref="SqlDataReader"/> to read the offsets from.</param>
		''' <param name="strFieldPrefix">An optional prefix for selected fields.</param>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstNames As New List(Of String)
			For intColumn As Integer = 0 To drReader.FieldCount - 1
				' Column names are lower-cased here, but strFieldPrefix is prepended as given, so
				' a prefix matches only when supplied in lower case. Example: prefix "dev_" finds
				' a column named "Dev_DeviceID", while "Dev_" finds nothing and yields -1. If two
				' columns share a name, IndexOf returns the first one.
				lstNames.Add(drReader.GetName(intColumn).ToLower())
			Next
			FieldDeviceID = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "deviceid"))
			FieldDeviceName = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "devicename"))
			FieldLastTimestampUTC = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "lasttimestamputc"))
			FieldLastLongitude = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "lastlongitude"))
			FieldLastLatitude = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "lastlatitude"))
		End Sub 'New

	End Class 'Ordinals

	''' <summary>
	'''Represents the inserted, deleted and updated rows when performing database synchronisation.
	''' </summary>
	Public Structure Changes

		''' <summary>
		''' The total number of rows affected.
		''' </summary>
		Public Total As Integer

		''' <summary>
		''' The number of rows inserted.
		''' </summary>
		Public Inserted As Integer

		''' <summary>
		''' The number of rows updated.
		''' </summary>
		Public Updated As Integer

		''' <summary>
		''' The number of rows deleted.
		''' </summary>
		Public Deleted As Integer

		''' <summary>
		''' Initialises a new instance of the <see cref="Changes"/> structure.
		''' </summary>
		''' <param name="intInserted">The number of rows inserted.</param>
		''' <param name="intUpdated">The number of rows updated.</param>
		''' <param name="intDeleted">The number of rows deleted.</param>
		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			' Total is the sum of the three counts. Example: Changes(3, 2, 1) gives Total 6.
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub 'New

	End Structure 'Changes

#End Region 'Command Generators

#Region "Load / Save / Delete Methods"

	''' <summary>
	''' Gets the total count of rows in the table.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The row count.</returns>
	Public Overloads Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(scCommand))
		End Using
	End Function 'GetCountAsync

	''' <summary>
	''' Loads an array of all rows within the table.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The loaded objects.</returns>
	Public Overloads Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SmsPoDDevice))
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function 'LoadAllAsync

	''' <summary>
	''' Loads a <see cref="SmsPoDDevice"/> from the database by the table primary key.
	''' </summary>
	''' <param name="intDeviceID">The table primary key.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The loaded object, or nothing if not found.</returns>
	Public Overloads Shared Async Function LoadByIDAsync(intDeviceID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of SmsPoDDevice)
		Using scCommand As SqlCommand = CreateSelect(
			New String() {
				"[DeviceID] = @DeviceID"
			},
			New SqlParameter() {
				CreateParam("@DeviceID", SqlDbType.Int, intDeviceID)
			},
			Nothing, scConnection, stTransaction)

			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function 'LoadByIDAsync

	''' <summary>
	''' Saves this instance to the database.  Uses an INSERT if new, an UPDATE if pre-existing.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Public Overloads Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If m_blnIsNew Then
			' INSERT
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				' execute.
				Await scCommand.ExecuteNonQueryAsync()
				'update state.
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		Else
			' UPDATE if required.
			If m_blnIsDirty Then
				Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)
					' execute.
					Await scCommand.ExecuteNonQueryAsync()
					' update state.
					m_blnIsNew = False
					m_blnIsDirty = False
				End Using
			End If
		End If
	End Function 'SaveAsync

	''' <summary>
	''' Deletes this instance from the database.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Public Overloads Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		' ensure a row exists in the database to delete.
		If m_blnIsNew Then Return
		' delete.
		Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(scCommand)
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function 'DeleteAsync

	''' <summary>
	''' Save a range of <see cref="SmsPoDDevice"/> records within the database table.  The record will either be updated if the table primary key exists, or inserted if it does not.
	''' </summary>
	''' <param name="lstRecords">The records.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The table records that were inserted, updated, or deleted.</returns>
	Public Overloads Shared Async Function SaveAsync(lstRecords As List(Of SmsPoDDevice), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		' get the list of items to save.
		Dim lstItems As New LinkedList(Of SmsPoDDevice)
		For Each objItem As SmsPoDDevice In lstRecords
			If objItem.m_blnIsNew OrElse objItem.m_blnIsDirty Then
				lstItems.AddLast(objItem)
			End If
		Next
		' perform merge.
		Return Await BulkMergeAsync(lstItems.ToArray(), True, True, False, scConnection, stTransaction)
	End Function 'SaveAsync

	''' <summary>
	''' Synchronise a list of <see cref="SmsPoDDevice"/> records with the database table.
	''' </summary>
	''' <param name="lstRecords">The records.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The table records that were inserted, updated, or deleted.</returns>
	Public Overloads Shared Async Function SyncAsync(lstRecords As List(Of SmsPoDDevice), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		' perform merge.
		Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function 'SyncAsync

	''' <summary>
	''' Deletes a list of <see cref="SmsPoDDevice"/> records from the database table.
	''' </summary>
	''' <param name="lstRecords">The records.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The number of table records that were deleted.</returns>
	Public Overloads Shared Async Function DeleteAsync(lstRecords As List(Of SmsPoDDevice), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		' perform bulk delete.
		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
	End Function 'DeleteAsync

#End Region 'Load / Save / Delete Methods

#Region "Bulk Data Transfer"

	''' <summary>
	''' Bulk data transfer using SqlBulkCopy.
	''' </summary>
	''' <param name="atRecords">The source array of records.</param>
	''' <param name="blnInsert">A value indicating whether to insert new values.</param>
	''' <param name="blnUpdate">A value indicating whether to update existing values.</param>
	''' <param name="blnDelete">A value indicating whether to delete existing values in the destination table that do not exist in the source table.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The destination rows that were inserted, updated, or deleted.</returns>
	Private Overloads Shared Async Function BulkMergeAsync(atRecords() As SmsPoDDevice, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		' This follows the same order as BulkMerge: create #Source, upload, merge, always drop,
		' then reset the flags only after success.
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Dim chResult As Changes
		Try
			' upload the source data.
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
			' process into destination table.
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				chResult = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
		' reset object states.
		For Each objRecord As SmsPoDDevice In atRecords
			objRecord.m_blnIsNew = False
			objRecord.m_blnIsDirty = False
		Next
		' return.
		Return chResult
	End Function 'BulkMergeAsync

	''' <summary>
	''' Bulk data transfer using SqlBulkCopy.
	''' </summary>
	''' <param name="atRecords">The source array of records.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>The destination rows that were deleted.</returns>
	Private Shared Overloads Async Function BulkDeleteAsync(atRecords() As SmsPoDDevice, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Try
			' upload the source data.
			Using dt As DataTable = CreateBulkDeleteTable()
				' upload the array to the temp table.
				For Each objRecord As SmsPoDDevice In atRecords
					Dim drRow As DataRow = dt.NewRow()
					objRecord.SetRowDelete(drRow)
					dt.Rows.Add(drRow)
				Next
				' send data to server.
				Using bcInsert As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					bcInsert.DestinationTableName = "#Source"
					For Each dcColumn As DataColumn In dt.Columns
						bcInsert.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next
					bcInsert.WriteToServer(dt)
				End Using
			End Using
			' process into destination table.
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' The same rules apply as in BulkDelete: the result is the count of removed table
				' rows, and the objects' flags are unchanged.
				Return Await scDelete.ExecuteNonQueryAsync()
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
	End Function 'BulkDeleteAsync

	''' <summary>
	''' Processes a merge by counting the <b>Insert</b>, <b>Update</b> and <b>Delete</b> actions performed.
	''' </summary>
	''' <param name="atRecords">The records being synchronised.</param>
	''' <param name="scMerge">The Merge database command with the <b>OUTPUT</b> result set containing the actions and record indexes for all rows affected.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	''' <returns>A <see cref="Changes"/> value containing the number of each type of operation performed.</returns>
	Private Shared Async Function ProcessMergeAsync(atRecords() As SmsPoDDevice, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
		' read all rows resulting from the merge statement result.
		Using drMerge As SqlDataReader = Await scMerge.ExecuteReaderAsync()
			Try
				Do While Await drMerge.ReadAsync()
					Select Case CStr(drMerge(0)).ToLower()
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				Loop
			Finally
				drMerge.Close()
			End Try
		End Using
		' create the result.
		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function 'ProcessMergeAsync

	''' <summary>
	''' Uploads the merge range of records to the temporary source table.
	''' </summary>
	''' <param name="atRecords">The records being uploaded.</param>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As SmsPoDDevice, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		' create the temporary table.
		Using dt As DataTable = CreateBulkMergeTable()
			' upload the array to the temp table.
			For Each objRecord As SmsPoDDevice In atRecords
				Dim drRow As DataRow = dt.NewRow()
				objRecord.SetRowMerge(drRow)
				dt.Rows.Add(drRow)
			Next
			' send data to server.
			Using bcInsert As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				bcInsert.DestinationTableName = "#Source"
				For Each dcColumn As DataColumn In dt.Columns
					' Columns are mapped by name for the same reason as in
					' UploadMergeRecordsToTemp: the identity column in #Source shifts the
					' positions.
					bcInsert.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				Await bcInsert.WriteToServerAsync(dt)
			End Using
		End Using
	End Function 'UploadMergeRecordsToTempAsync

	''' <summary>
	''' Creates the temporary merge source table on the server.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strCmd As String = "CREATE TABLE [#Source] ([DeviceID] INT, [DeviceName] NVARCHAR(MAX), [LastTimestampUTC] DATETIME2(7), [LastLongitude] DECIMAL(29,9), [LastLatitude] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlCommand(strCmd, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function 'CreateMergeSourceTempTableAsync

	''' <summary>
	''' Creates the temporary delete source table on the server.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strCmd As String = "CREATE TABLE [#Source] ([DeviceID] INT)"
		Using scCommand As New SqlCommand(strCmd, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function 'CreateDeleteSourceTempTableAsync

	''' <summary>
	''' Drops the temporary source table on the server.
	''' </summary>
	''' <param name="scConnection">An open database connection to use.</param>
	''' <param name="stTransaction">The optional transaction to use.</param>
	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strCmd As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(strCmd, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function 'DropSourceTempTableAsync

#End Region 'Bulk Data Transfer

#Region "Load Helper Methods"

	''' <summary>
	''' Loads a value from the database.
	''' </summary>
	''' <param name="scCommand">The command to execute.</param>
	''' <returns>The value.</returns>
	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync()
	End Function 'LoadFromScalarAsync

	''' <summary>
	''' Loads a row from the database.
	''' </summary>
	''' <param name="scCommand">The command to execute.</param>
	''' <returns>The object, or nothing.</returns>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of SmsPoDDevice)
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				' As in LoadFromCommand, only the first row is used, and the reader is closed on
				' the early Return as well.
				If Await drReader.ReadAsync() Then
					Return New SmsPoDDevice(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		' nothing found.
		Return Nothing
	End Function 'LoadFromCommandAsync

	''' <summary>
	''' Loads a list of rows from the database.
	''' </summary>
	''' <param name="scCommand">The command to execute.</param>
	''' <returns>The list.</returns>
	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of SmsPoDDevice))
		Dim lstItems As New List(Of SmsPoDDevice)

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				Do While Await drReader.ReadAsync()
					lstItems.Add(New SmsPoDDevice(drReader))
				Loop
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstItems
	End Function 'LoadFromCommandListAsync

#End Region 'Load Helper Methods

End Class 'SmsPoDDevice
