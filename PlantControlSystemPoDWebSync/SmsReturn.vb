' Maps rows of the SQL Server table [Returns] to objects and back. It offers single-row insert,
' update and delete, plus bulk save, sync and delete for lists. Each object carries two flags, new
' and dirty: Save uses them to choose between insert and update, and the bulk saves use them to
' pick rows and mark them modified. Bulk operations create a session temp table #Source, copy
' records into it with SqlBulkCopy, run one MERGE or DELETE joined to it, then drop it, so every
' step must use the same connection and transaction. Each synchronous method has an Async twin
' that follows the same steps.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq

''' <summary>
''' Each property setter raises PropertyChanged only when the new value differs from the stored one.
''' </summary>
Public Class SmsReturn
	Implements ComponentModel.INotifyPropertyChanged

#Region "Events"


	Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Constants"


	''' <summary>
	''' CommandTimeout is measured in seconds, so 30 allows 30 seconds per command.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30

	''' <summary>
	''' Name of the extra bit column in #Source and in the bulk DataTable that carries each record's
	''' dirty flag; the MERGE only updates matched rows where it is 1. The CREATE TABLE text spells
	''' the name out literally, so both must agree.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

#End Region

#Region "Fields"


	Private m_intReturnID As Integer
	Private m_intVehicleID As Integer
	Private m_intEmployeeID As Integer
	Private m_strInvoiceNo As String
	Private m_dTimeStamp As Date
	Private m_intCartonCount As Integer
	Private m_intHookCount As Integer
	Private m_strNotes As String
	Private m_blnEmailed As Boolean
	Private m_strFailureReason As String
	Private m_strCompanyName As String
	''' <summary>
	''' Set True only by the parameterless constructor and cleared after a successful insert or bulk
	''' merge; Save and Delete use it to tell whether a database row exists yet.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by every setter except ReturnID's and cleared after a save; bulk merges copy it into the
	''' __MODIFIED__ column.
	''' </summary>
	Private m_blnIsDirty As Boolean

#End Region

#Region "Public Structs"


	''' <summary>
	''' Row counts returned by bulk merges, tallied from the $action values of the MERGE output.
	''' </summary>
	Public Structure Changes


		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer


		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)

			' Total is fixed here, e.g. 2 inserted, 3 updated and 0 deleted give Total 5; later
			' changes to the other fields do not update it.
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted

		End Sub


	End Structure

#End Region

#Region "Public Fields"


	''' <summary>
	''' Bracketed column names in the same order that CreateSelect lists them and the positional
	''' reader constructor reads them.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {"[ReturnID]", "[VehicleID]", "[EmployeeID]", "[InvoiceNo]", "[TimeStamp]", "[CartonCount]", "[HookCount]", "[Notes]", "[Emailed]", "[FailureReason]", "[CompanyName]"}

#End Region

#Region "Public Properties"


	Public Property ReturnID As Integer
		Get
			Return m_intReturnID
		End Get
		Set(value As Integer)
			' Unlike the other setters this leaves the dirty flag alone, so writing back a
			' database-assigned key after an insert or merge does not mark the record for another
			' update; changing only ReturnID on a loaded record means Save sends nothing.
			If Not Object.Equals(m_intReturnID, value) Then
				m_intReturnID = value
				RaisePropertyChanged("ReturnID")
			End If
		End Set
	End Property
	Public Property VehicleID As Integer
		Get
			Return m_intVehicleID
		End Get
		Set(value As Integer)
			' Object.Equals boxes both values and compares them, so assigning the same value
			' neither dirties the record nor raises PropertyChanged; the setters below repeat this
			' pattern.
			If Not Object.Equals(m_intVehicleID, value) Then
				m_intVehicleID = value
				m_blnIsDirty = True
				RaisePropertyChanged("VehicleID")
			End If
		End Set
	End Property
	Public Property EmployeeID As Integer
		Get
			Return m_intEmployeeID
		End Get
		Set(value As Integer)
			If Not Object.Equals(m_intEmployeeID, value) Then
				m_intEmployeeID = value
				m_blnIsDirty = True
				RaisePropertyChanged("EmployeeID")
			End If
		End Set
	End Property
	Public Property InvoiceNo As String
		Get
			Return m_strInvoiceNo
		End Get
		Set(value As String)
			' For strings Object.Equals compares contents, and Nothing equals only Nothing, so
			' switching between Nothing and an empty string counts as a change.
			If Not Object.Equals(m_strInvoiceNo, value) Then
				m_strInvoiceNo = value
				m_blnIsDirty = True
				RaisePropertyChanged("InvoiceNo")
			End If
		End Set
	End Property
	Public Property TimeStamp As Date
		Get
			Return m_dTimeStamp
		End Get
		Set(value As Date)
			If Not Object.Equals(m_dTimeStamp, value) Then
				m_dTimeStamp = value
				m_blnIsDirty = True
				RaisePropertyChanged("TimeStamp")
			End If
		End Set
	End Property
	Public Property CartonCount As Integer
		Get
			Return m_intCartonCount
		End Get
		Set(value As Integer)
			If Not Object.Equals(m_intCartonCount, value) Then
				m_intCartonCount = value
				m_blnIsDirty = True
				RaisePropertyChanged("CartonCount")
			End If
		End Set
	End Property
	Public Property HookCount As Integer
		Get
			Return m_intHookCount
		End Get
		Set(value As Integer)
			If Not Object.Equals(m_intHookCount, value) Then
				m_intHookCount = value
				m_blnIsDirty = True
				RaisePropertyChanged("HookCount")
			End If
		End Set
	End Property
	Public Property Notes As String
		Get
			Return m_strNotes
		End Get
		Set(value As String)
			If Not Object.Equals(m_strNotes, value) Then
				m_strNotes = value
				m_blnIsDirty = True
				RaisePropertyChanged("Notes")
			End If
		End Set
	End Property
	Public Property Emailed As Boolean
		Get
			Return m_blnEmailed
		End Get
		Set(value As Boolean)
			If Not Object.Equals(m_blnEmailed, value) Then
				m_blnEmailed = value
				m_blnIsDirty = True
				RaisePropertyChanged("Emailed")
			End If
		End Set
	End Property
	Public Property FailureReason As String
		Get
			Return m_strFailureReason
		End Get
		Set(value As String)
			If Not Object.Equals(m_strFailureReason, value) Then
				m_strFailureReason = value
				m_blnIsDirty = True
				RaisePropertyChanged("FailureReason")
			End If
		End Set
	End Property
	Public Property CompanyName As String
		Get
			Return m_strCompanyName
		End Get
		Set(value As String)
			If Not Object.Equals(m_strCompanyName, value) Then
				m_strCompanyName = value
				m_blnIsDirty = True
				RaisePropertyChanged("CompanyName")
			End If
		End Set
	End Property

#End Region

#Region "Constructors"


	''' <summary>
	''' Only this constructor marks a record as new, so Save inserts it and Delete ignores it until
	''' it has been saved.
	''' </summary>
	Public Sub New()

		m_blnIsNew = True

	End Sub
	''' <summary>
	''' Reads columns by position, so the reader must return the eleven columns in the order
	''' CreateSelect writes them. Only FailureReason and CompanyName are checked for DBNull and
	''' become Nothing; the others are converted directly. The record starts neither new nor dirty.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)

		m_intReturnID = CInt(drReader(0))
		m_intVehicleID = CInt(drReader(1))
		m_intEmployeeID = CInt(drReader(2))
		m_strInvoiceNo = CStr(drReader(3))
		m_dTimeStamp = CDate(drReader(4))
		m_intCartonCount = CInt(drReader(5))
		m_intHookCount = CInt(drReader(6))
		m_strNotes = CStr(drReader(7))
		m_blnEmailed = CBool(drReader(8))
		m_strFailureReason = CStr(If(drReader.IsDBNull(9), Nothing, drReader(9)))
		m_strCompanyName = CStr(If(drReader.IsDBNull(10), Nothing, drReader(10)))

	End Sub
	''' <summary>
	''' Reads only the columns the Ordinals object found, leaving a field at its default when its
	''' ordinal is -1; e.g. a query without CompanyName leaves that field Nothing. Suits joined or
	''' reordered result sets.
	''' </summary>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)

		If oOrdinals.FieldReturnID > -1 Then m_intReturnID = CInt(drReader(oOrdinals.FieldReturnID))
		If oOrdinals.FieldVehicleID > -1 Then m_intVehicleID = CInt(drReader(oOrdinals.FieldVehicleID))
		If oOrdinals.FieldEmployeeID > -1 Then m_intEmployeeID = CInt(drReader(oOrdinals.FieldEmployeeID))
		If oOrdinals.FieldInvoiceNo > -1 Then m_strInvoiceNo = CStr(drReader(oOrdinals.FieldInvoiceNo))
		If oOrdinals.FieldTimeStamp > -1 Then m_dTimeStamp = CDate(drReader(oOrdinals.FieldTimeStamp))
		If oOrdinals.FieldCartonCount > -1 Then m_intCartonCount = CInt(drReader(oOrdinals.FieldCartonCount))
		If oOrdinals.FieldHookCount > -1 Then m_intHookCount = CInt(drReader(oOrdinals.FieldHookCount))
		If oOrdinals.FieldNotes > -1 Then m_strNotes = CStr(drReader(oOrdinals.FieldNotes))
		If oOrdinals.FieldEmailed > -1 Then m_blnEmailed = CBool(drReader(oOrdinals.FieldEmailed))
		If oOrdinals.FieldFailureReason > -1 Then m_strFailureReason = CStr(If(drReader.IsDBNull(oOrdinals.FieldFailureReason), Nothing, drReader(oOrdinals.FieldFailureReason)))
		If oOrdinals.FieldCompanyName > -1 Then m_strCompanyName = CStr(If(drReader.IsDBNull(oOrdinals.FieldCompanyName), Nothing, drReader(oOrdinals.FieldCompanyName)))

	End Sub

#End Region

#Region "Nested Objects"


	''' <summary>
	''' Column positions for one reader, looked up by name once and reused for each row read through
	''' the ordinal constructor.
	''' </summary>
	Public NotInheritable Class Ordinals


		Public FieldReturnID As Integer
		Public FieldVehicleID As Integer
		Public FieldEmployeeID As Integer
		Public FieldInvoiceNo As Integer
		Public FieldTimeStamp As Integer
		Public FieldCartonCount As Integer
		Public FieldHookCount As Integer
		Public FieldNotes As Integer
		Public FieldEmailed As Integer
		Public FieldFailureReason As Integer
		Public FieldCompanyName As Integer


		''' <summary>
		''' Names are lowercased before the search but the prefix is not, so a prefix only matches
		''' when given in lower case; e.g. prefix "r_" finds a column named R_ReturnID. IndexOf
		''' yields -1 for a missing column and the first position when a name repeats.
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)

			Dim lstFields As New List(Of String)
			For i As Integer = 0 To drReader.FieldCount - 1
				lstFields.Add(drReader.GetName(i).ToLower())
			Next
			FieldReturnID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "returnid")
			FieldVehicleID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "vehicleid")
			FieldEmployeeID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "employeeid")
			FieldInvoiceNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "invoiceno")
			FieldTimeStamp = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "timestamp")
			FieldCartonCount = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "cartoncount")
			FieldHookCount = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "hookcount")
			FieldNotes = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "notes")
			FieldEmailed = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "emailed")
			FieldFailureReason = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "failurereason")
			FieldCompanyName = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyname")

		End Sub


	End Class

#End Region

#Region "Private Methods"


	''' <summary>
	''' Shared by all setters; with no subscribers RaiseEvent does nothing.
	''' </summary>
	Protected Sub RaisePropertyChanged(strPropertyName As String)

		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))

	End Sub
	''' <summary>
	''' Fills parameters by position, so this order must match the Add order in CreateInsert: ten
	''' values and no ReturnID, because the database assigns it. Nothing in the two optional strings
	''' becomes DBNull, while InvoiceNo and Notes are passed as they are.
	''' </summary>
	Protected Sub SetParamsInsert(scCommand As SqlCommand)

		scCommand.Parameters(0).Value = m_intVehicleID
		scCommand.Parameters(1).Value = m_intEmployeeID
		scCommand.Parameters(2).Value = m_strInvoiceNo
		scCommand.Parameters(3).Value = m_dTimeStamp
		scCommand.Parameters(4).Value = m_intCartonCount
		scCommand.Parameters(5).Value = m_intHookCount
		scCommand.Parameters(6).Value = m_strNotes
		scCommand.Parameters(7).Value = m_blnEmailed
		scCommand.Parameters(8).Value = If(m_strFailureReason, DBNull.Value)
		scCommand.Parameters(9).Value = If(m_strCompanyName, DBNull.Value)

	End Sub
	''' <summary>
	''' The insert layout shifted by one, with ReturnID first to match CreateUpdate's parameter
	''' order; ReturnID feeds only the WHERE clause.
	''' </summary>
	Protected Sub SetParamsUpdate(scCommand As SqlCommand)

		scCommand.Parameters(0).Value = m_intReturnID
		scCommand.Parameters(1).Value = m_intVehicleID
		scCommand.Parameters(2).Value = m_intEmployeeID
		scCommand.Parameters(3).Value = m_strInvoiceNo
		scCommand.Parameters(4).Value = m_dTimeStamp
		scCommand.Parameters(5).Value = m_intCartonCount
		scCommand.Parameters(6).Value = m_intHookCount
		scCommand.Parameters(7).Value = m_strNotes
		scCommand.Parameters(8).Value = m_blnEmailed
		scCommand.Parameters(9).Value = If(m_strFailureReason, DBNull.Value)
		scCommand.Parameters(10).Value = If(m_strCompanyName, DBNull.Value)

	End Sub
	Protected Sub SetParamsDelete(scCommand As SqlCommand)

		scCommand.Parameters(0).Value = m_intReturnID

	End Sub
	''' <summary>
	''' Writes by position into the table built by CreateBulkMergeTable: eleven data columns, then
	''' the dirty flag at index 11 as the __MODIFIED__ value. A new record writes ReturnID 0, which
	''' the MERGE only matches if the table holds a row with ReturnID 0.
	''' </summary>
	Protected Sub SetRowMerge(drRow As DataRow)

		drRow(0) = m_intReturnID
		drRow(1) = m_intVehicleID
		drRow(2) = m_intEmployeeID
		drRow(3) = m_strInvoiceNo
		drRow(4) = m_dTimeStamp
		drRow(5) = m_intCartonCount
		drRow(6) = m_intHookCount
		drRow(7) = m_strNotes
		drRow(8) = m_blnEmailed
		drRow(9) = If(m_strFailureReason, DBNull.Value)
		drRow(10) = If(m_strCompanyName, DBNull.Value)
		drRow(11) = m_blnIsDirty

	End Sub
	Protected Sub SetRowDelete(drRow As DataRow)

		drRow(0) = m_intReturnID

	End Sub
	''' <summary>
	''' Runs the temp table sequence: create #Source, upload, MERGE, drop. The drop sits in Finally
	''' so #Source is removed even when the upload or merge throws, which lets a later call on the
	''' same connection create it again; if the create itself fails, nothing is dropped. An
	''' exception skips the flag reset below, so records stay new or dirty.
	''' </summary>
	Private Shared Function BulkMerge(atRecords As SmsReturn(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

		CreateMergeSourceTempTable(scConnection, stTransaction)
		Dim cChanges As Changes
		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
			Using scCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				cChanges = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
		' Every uploaded record now counts as stored, including unmodified ones passed to Sync.
		For Each tRecord In atRecords
			tRecord.m_blnIsNew = False
			tRecord.m_blnIsDirty = False
		Next
		Return cChanges

	End Function
	''' <summary>
	''' Uploads just the ReturnIDs and deletes the joined rows in one statement; the result is the
	''' affected row count reported by SQL Server. Records never saved carry ReturnID 0 and match
	''' nothing unless such a row exists. Record flags are left unchanged.
	''' </summary>
	Private Shared Function BulkDelete(atRecords As SmsReturn(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer

		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Dim drRow As DataRow
		Dim intDeleted As Integer
		Try
			Using dtTable = CreateBulkDeleteTable()
				For Each tRecord In atRecords
					drRow = dtTable.NewRow()
					tRecord.SetRowDelete(drRow)
					dtTable.Rows.Add(drRow)
				Next
				' Columns are mapped by name, so the DataTable column names must equal the #Source
				' column names.
				Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					sbcCopy.DestinationTableName = "#Source"
					For Each dcColumn As DataColumn In dtTable.Columns
						sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next
					sbcCopy.WriteToServer(dtTable)
				End Using
			End Using
			Using scCommand = CreateBulkDelete(scConnection, stTransaction)
				intDeleted = scCommand.ExecuteNonQuery()
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
		Return intDeleted

	End Function
	''' <summary>
	''' Each output row holds the affected ReturnID, the MERGE action text and the source row's
	''' __RecordIndex__. That index is used as a position in atRecords, relying on the identity
	''' values 0, 1, 2 following the row order of the upload. Example: output (57, INSERT, 2) sets
	''' atRecords(2).ReturnID to 57 and adds one to Inserted.
	''' </summary>
	Private Shared Function ProcessMerge(atRecords As SmsReturn(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

		Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
		Using drReader = scMerge.ExecuteReader()
			Try
				Do While drReader.Read
					' Rows deleted through NOT MATCHED BY SOURCE have no source row, so their
					' index is NULL and no record is touched.
					If Not drReader.IsDBNull(2) Then
						atRecords(CInt(drReader(2))).ReturnID = CInt(drReader(0))
					End If
					' $action comes back in upper case, and lowercasing makes the comparison
					' case-blind; any other value is not counted.
					Select Case CStr(drReader(1)).ToLower()
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				Loop
			Finally
				drReader.Close()
			End Try
		End Using
		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function
	''' <summary>
	''' __RecordIndex__ is not in the DataTable, so the name mapping skips it and SQL Server fills
	''' it from the identity as rows arrive.
	''' </summary>
	Private Shared Sub UploadMergeRecordsToTemp(atRecords As SmsReturn(), scConnection As SqlConnection, stTransaction As SqlTransaction)

		Dim drRow As DataRow
		Using dtTable = CreateBulkMergeTable()
			For Each tRecord In atRecords
				drRow = dtTable.NewRow()
				tRecord.SetRowMerge(drRow)
				dtTable.Rows.Add(drRow)
			Next
			Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				sbcCopy.DestinationTableName = "#Source"
				For Each dcColumn As DataColumn In dtTable.Columns
					sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				sbcCopy.WriteToServer(dtTable)
			End Using
		End Using

	End Sub
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

		' #Source is a session temp table that exists only for this connection, and creating it
		' again before DropSourceTempTable runs fails. __MODIFIED__ is NOT NULL; SetRowMerge
		' satisfies that because the dirty flag is a Boolean.
		Dim strSql = "CREATE TABLE [#Source] ([ReturnID] INT, [VehicleID] INT, [EmployeeID] INT, [InvoiceNo] VARCHAR(MAX), [TimeStamp] DATETIME, [CartonCount] INT, [HookCount] INT, [Notes] VARCHAR(MAX), [Emailed] BIT, [FailureReason] VARCHAR(MAX), [CompanyName] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using

	End Sub
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

		' The delete path uploads only keys, so #Source has one column here.
		Dim strSql = "CREATE TABLE [#Source] ([ReturnID] INT)"
		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using

	End Sub
	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

		' Used by the merge and delete paths; it must run on the connection and transaction that
		' created #Source.
		Dim strSql = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using

	End Sub
	''' <summary>
	''' Column order must match SetRowMerge's indexes, and column names must match #Source because
	''' bulk copy maps by name.
	''' </summary>
	Private Shared Function CreateBulkMergeTable() As DataTable

		Dim dtTable As New DataTable("Returns")
		dtTable.Columns.Add("ReturnID", GetType(Integer))
		dtTable.Columns.Add("VehicleID", GetType(Integer))
		dtTable.Columns.Add("EmployeeID", GetType(Integer))
		dtTable.Columns.Add("InvoiceNo", GetType(String))
		dtTable.Columns.Add("TimeStamp", GetType(Date))
		dtTable.Columns.Add("CartonCount", GetType(Integer))
		dtTable.Columns.Add("HookCount", GetType(Integer))
		dtTable.Columns.Add("Notes", GetType(String))
		dtTable.Columns.Add("Emailed", GetType(Boolean))
		dtTable.Columns.Add("FailureReason", GetType(String))
		dtTable.Columns.Add("CompanyName", GetType(String))
		dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		Return dtTable

	End Function
	Private Shared Function CreateBulkDeleteTable() As DataTable

		Dim dtTable As New DataTable("Returns")
		dtTable.Columns.Add("ReturnID", GetType(Integer))
		Return dtTable

	End Function
	''' <summary>
	''' Returns the first column of the first row, or Nothing when the query returns no rows.
	''' </summary>
	Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object

		Return scCommand.ExecuteScalar

	End Function
	''' <summary>
	''' Yields Nothing when the query returns no rows; if there are several, only the first is read.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As SmsReturn

		Dim oObject As SmsReturn = Nothing
		Using drReader = scCommand.ExecuteReader()
			Try
				If drReader.Read Then
					oObject = New SmsReturn(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return oObject

	End Function
	''' <summary>
	''' Returns an empty list, not Nothing, when no rows come back.
	''' </summary>
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of SmsReturn)

		Dim lstObjects As New List(Of SmsReturn)
		Using drReader = scCommand.ExecuteReader()
			Try
				Do While drReader.Read
					lstObjects.Add(New SmsReturn(drReader))
				Loop
			Finally
				drReader.Close()
			End Try
		End Using
		Return lstObjects

	End Function

#End Region

#Region "Public Methods"


	''' <summary>
	''' Counts every row in [Returns]; COUNT(*) returns an int, so CInt does not narrow it.
	''' </summary>
	Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

		Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(LoadFromScalar(scCommand))
		End Using

	End Function
	Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of SmsReturn)

		Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using

	End Function
	''' <summary>
	''' Returns Nothing when no row has that ID; the ID is sent as a typed parameter, not spliced
	''' into the SQL text.
	''' </summary>
	Public Shared Function LoadByID(intReturnID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As SmsReturn

		Using scCommand = CreateSelect({"[ReturnID] = @ReturnID"}, {CreateParam("@ReturnID", SqlDbType.Int, intReturnID)}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scCommand)
		End Using

	End Function
	''' <summary>
	''' A new record is inserted and receives its database ID through the ReturnID setter, which
	''' raises PropertyChanged. A loaded record is updated only when dirty, so calling Save on an
	''' unchanged record sends nothing.
	''' </summary>
	Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

		If m_blnIsNew Then
			Using scCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				' ExecuteScalar reads the single ReturnID row that CreateInsert selects from
				' @Output.
				Me.ReturnID = CInt(scCommand.ExecuteScalar)
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		Else
			If m_blnIsDirty Then
				Using scCommand = CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)
					scCommand.ExecuteNonQuery()
					m_blnIsNew = False
					m_blnIsDirty = False
				End Using
			End If
		End If

	End Sub
	''' <summary>
	''' A record never saved has no row, so this returns at once; after a delete the new and dirty
	''' flags keep their values.
	''' </summary>
	Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

		If m_blnIsNew Then Return

		Using scCommand = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(scCommand)
			scCommand.ExecuteNonQuery()
		End Using

	End Sub
	''' <summary>
	''' Uploads only new or dirty records with delete disabled, so rows absent from the list are
	''' kept. Merge output indexes refer to positions in the filtered array, not in lstRecords;
	''' because the entries are the same objects, new IDs still reach the caller's list. An empty
	''' selection still creates and drops #Source and returns zero changes.
	''' </summary>
	Public Shared Function Save(lstRecords As List(Of SmsReturn), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

		Dim lstUpdate As New LinkedList(Of SmsReturn)
		For Each tRecord In lstRecords
			If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then
				lstUpdate.AddLast(tRecord)
			End If
		Next
		Return BulkMerge(lstUpdate.ToArray(), True, True, False, scConnection, stTransaction)

	End Function
	''' <summary>
	''' Uploads every record and enables WHEN NOT MATCHED BY SOURCE, so any [Returns] row whose
	''' ReturnID is not in the list is deleted, and an empty list deletes every row. Unmodified
	''' records match but stay untouched because their __MODIFIED__ is 0.
	''' </summary>
	Public Shared Function Sync(lstRecords As List(Of SmsReturn), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

	End Function
	''' <summary>
	''' Deletes by ReturnID through the bulk path and returns the number of rows removed.
	''' </summary>
	Public Shared Function Delete(lstRecords As List(Of SmsReturn), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

	End Function

#End Region

#Region "Async Methods"


	''' <summary>
	''' Same as LoadFromCommandList, awaiting the reader and each row.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of SmsReturn))

		Dim lstObjects As New List(Of SmsReturn)
		Using drReader = Await scCommand.ExecuteReaderAsync()
			Try
				Do While Await drReader.ReadAsync()
					lstObjects.Add(New SmsReturn(drReader))
				Loop
			Finally
				drReader.Close()
			End Try
		End Using
		Return lstObjects

	End Function
	''' <summary>
	''' Same as GetCount with the scalar awaited.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(scCommand))
		End Using

	End Function
	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SmsReturn))

		Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using

	End Function
	Public Shared Async Function LoadByIDAsync(intReturnID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of SmsReturn)

		Using scCommand = CreateSelect({"[ReturnID] = @ReturnID"}, {CreateParam("@ReturnID", SqlDbType.Int, intReturnID)}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using

	End Function
	''' <summary>
	''' Mirrors Save, awaiting the insert or update.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

		If m_blnIsNew Then
			Using scCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				Me.ReturnID = CInt(Await scCommand.ExecuteScalarAsync())
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		Else
			If m_blnIsDirty Then
				Using scCommand = CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)
					Await scCommand.ExecuteNonQueryAsync()
					m_blnIsNew = False
					m_blnIsDirty = False
				End Using
			End If
		End If

	End Function
	''' <summary>
	''' Mirrors Delete; unsaved records return at once.
	''' </summary>
	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

		If m_blnIsNew Then Return

		Using scCommand = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(scCommand)
			Await scCommand.ExecuteNonQueryAsync()
		End Using

	End Function
	''' <summary>
	''' Same filtering as the list Save, so only new or dirty records are uploaded.
	''' </summary>
	Public Shared Async Function SaveAsync(lstRecords As List(Of SmsReturn), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		Dim lstUpdate As New LinkedList(Of SmsReturn)
		For Each tRecord In lstRecords
			If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then
				lstUpdate.AddLast(tRecord)
			End If
		Next
		Return Await BulkMergeAsync(lstUpdate.ToArray(), True, True, False, scConnection, stTransaction)

	End Function
	Public Shared Async Function SyncAsync(lstRecords As List(Of SmsReturn), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

	End Function
	Public Shared Async Function DeleteAsync(lstRecords As List(Of SmsReturn), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)

	End Function
	''' <summary>
	''' Mirrors BulkMerge. The create, upload and merge are awaited, while the drop in Finally runs
	''' synchronously through DropSourceTempTable.
	''' </summary>
	Private Shared Async Function BulkMergeAsync(atRecords As SmsReturn(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Dim cChanges As Changes
		Try
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
			Using scCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				cChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
		For Each tRecord In atRecords
			tRecord.m_blnIsNew = False
			tRecord.m_blnIsDirty = False
		Next
		Return cChanges

	End Function
	''' <summary>
	''' Mirrors BulkDelete. The bulk copy here uses the synchronous WriteToServer, while the create
	''' and the delete are awaited.
	''' </summary>
	Private Shared Async Function BulkDeleteAsync(atRecords As SmsReturn(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Dim drRow As DataRow
		Dim intDeleted As Integer
		Try
			Using dtTable = CreateBulkDeleteTable()
				For Each tRecord In atRecords
					drRow = dtTable.NewRow()
					tRecord.SetRowDelete(drRow)
					dtTable.Rows.Add(drRow)
				Next
				Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					sbcCopy.DestinationTableName = "#Source"
					For Each dcColumn As DataColumn In dtTable.Columns
						sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next
					sbcCopy.WriteToServer(dtTable)
				End Using
			End Using
			Using scCommand = CreateBulkDelete(scConnection, stTransaction)
				intDeleted = Await scCommand.ExecuteNonQueryAsync()
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
		Return intDeleted

	End Function
	''' <summary>
	''' Mirrors ProcessMerge, including the skip of NULL record indexes and the case-blind action
	''' count.
	''' </summary>
	Private Shared Async Function ProcessMergeAsync(atRecords As SmsReturn(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

		Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
		Using drReader = Await scMerge.ExecuteReaderAsync()
			Try
				Do While Await drReader.ReadAsync()
					If Not drReader.IsDBNull(2) Then
						atRecords(CInt(drReader(2))).ReturnID = CInt(drReader(0))
					End If
					Select Case CStr(drReader(1)).ToLower()
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				Loop
			Finally
				drReader.Close()
			End Try
		End Using
		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function
	''' <summary>
	''' Same upload as UploadMergeRecordsToTemp, with WriteToServerAsync awaited.
	''' </summary>
	Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords As SmsReturn(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		Using dtTable = CreateBulkMergeTable()
			Dim drRow As DataRow
			For Each tRecord In atRecords
				drRow = dtTable.NewRow()
				tRecord.SetRowMerge(drRow)
				dtTable.Rows.Add(drRow)
			Next
			Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				sbcCopy.DestinationTableName = "#Source"
				For Each dcColumn As DataColumn In dtTable.Columns
					sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				Await sbcCopy.WriteToServerAsync(dtTable)
			End Using
		End Using

	End Function
	''' <summary>
	''' Same table text as CreateMergeSourceTempTable; the two must be kept identical.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		Dim strSql = "CREATE TABLE [#Source] ([ReturnID] INT, [VehicleID] INT, [EmployeeID] INT, [InvoiceNo] VARCHAR(MAX), [TimeStamp] DATETIME, [CartonCount] INT, [HookCount] INT, [Notes] VARCHAR(MAX), [Emailed] BIT, [FailureReason] VARCHAR(MAX), [CompanyName] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using

	End Function
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		Dim strSql = "CREATE TABLE [#Source] ([ReturnID] INT)"
		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using

	End Function
	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		Dim strSql = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using

	End Function
	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)

		Return Await scCommand.ExecuteScalarAsync()

	End Function
	''' <summary>
	''' Like LoadFromCommand: Nothing on no rows, and only the first row is read.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of SmsReturn)

		Dim oObject As SmsReturn = Nothing
		Using drReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then
					oObject = New SmsReturn(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return oObject

	End Function

#End Region

#Region "Protected Methods"


	''' <summary>
	''' Builds a typed parameter with its value already set, for the WHERE fragments passed to
	''' CreateSelect or CreateCount.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function
	Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSql = "SELECT COUNT(*)" & vbNewLine &
			"FROM [Returns]"
		If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand

	End Function
	''' <summary>
	''' Overload without a row limit: it passes -1, which the other overload treats as no TOP
	''' clause.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

	End Function
	''' <summary>
	''' A negative limit selects all rows; zero or more adds TOP, e.g. 5 gives SELECT TOP (5). The
	''' column list order is what the positional reader constructor expects. Sort entries are joined
	''' with commas into ORDER BY as written, so each may carry ASC or DESC.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSql As String
		If intLimit < 0 Then
			strSql = "SELECT "
		Else
			strSql = "SELECT TOP (" & intLimit & ") "
		End If
		strSql &= "[ReturnID], [VehicleID], [EmployeeID], [InvoiceNo], [TimeStamp], [CartonCount], [HookCount], [Notes], [Emailed], [FailureReason], [CompanyName]" & vbNewLine &
			"FROM [Returns]"
		If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If
		If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
			strSql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
		End If
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand

	End Function
	''' <summary>
	''' The new ID is captured with OUTPUT INTO a table variable and then selected, so the command
	''' returns one row with one column, which Save reads with ExecuteScalar. Parameters are added
	''' without values, in the order SetParamsInsert fills them.
	''' </summary>
	Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSql = "DECLARE @Output TABLE([ReturnID] INT);" & vbNewLine &
			"INSERT INTO [Returns] ([VehicleID], [EmployeeID], [InvoiceNo], [TimeStamp], [CartonCount], [HookCount], [Notes], [Emailed], [FailureReason], [CompanyName])" & vbNewLine &
			"OUTPUT INSERTED.[ReturnID] INTO @Output" & vbNewLine &
			"VALUES (@VehicleID, @EmployeeID, @InvoiceNo, @TimeStamp, @CartonCount, @HookCount, @Notes, @Emailed, @FailureReason, @CompanyName);" & vbNewLine &
			"SELECT * FROM @Output"
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		scCommand.Parameters.Add("@VehicleID", SqlDbType.Int)
		scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int)
		scCommand.Parameters.Add("@InvoiceNo", SqlDbType.VarChar)
		scCommand.Parameters.Add("@TimeStamp", SqlDbType.DateTime)
		scCommand.Parameters.Add("@CartonCount", SqlDbType.Int)
		scCommand.Parameters.Add("@HookCount", SqlDbType.Int)
		scCommand.Parameters.Add("@Notes", SqlDbType.VarChar)
		scCommand.Parameters.Add("@Emailed", SqlDbType.Bit)
		scCommand.Parameters.Add("@FailureReason", SqlDbType.VarChar)
		scCommand.Parameters.Add("@CompanyName", SqlDbType.VarChar)
		Return scCommand

	End Function
	''' <summary>
	''' SetParamsUpdate relies on this parameter order, with ReturnID first; the statement writes
	''' all ten data columns whether or not each one changed.
	''' </summary>
	Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSql = "UPDATE [Returns]" & vbNewLine &
			"SET [VehicleID] = @VehicleID, [EmployeeID] = @EmployeeID, [InvoiceNo] = @InvoiceNo, [TimeStamp] = @TimeStamp, [CartonCount] = @CartonCount, [HookCount] = @HookCount, [Notes] = @Notes, [Emailed] = @Emailed, [FailureReason] = @FailureReason, [CompanyName] = @CompanyName" & vbNewLine &
			"WHERE ([ReturnID] = @ReturnID)"
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		scCommand.Parameters.Add("@ReturnID", SqlDbType.Int)
		scCommand.Parameters.Add("@VehicleID", SqlDbType.Int)
		scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int)
		scCommand.Parameters.Add("@InvoiceNo", SqlDbType.VarChar)
		scCommand.Parameters.Add("@TimeStamp", SqlDbType.DateTime)
		scCommand.Parameters.Add("@CartonCount", SqlDbType.Int)
		scCommand.Parameters.Add("@HookCount", SqlDbType.Int)
		scCommand.Parameters.Add("@Notes", SqlDbType.VarChar)
		scCommand.Parameters.Add("@Emailed", SqlDbType.Bit)
		scCommand.Parameters.Add("@FailureReason", SqlDbType.VarChar)
		scCommand.Parameters.Add("@CompanyName", SqlDbType.VarChar)
		Return scCommand

	End Function
	Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSql = "DELETE FROM [Returns]" & vbNewLine &
			"WHERE [ReturnID] = @ReturnID"
		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		scCommand.Parameters.Add("@ReturnID", SqlDbType.Int)
		Return scCommand

	End Function
	''' <summary>
	''' Builds a MERGE from #Source into [Returns], matching on ReturnID with NULL also matching
	''' NULL, and adds insert, delete and update branches only when their flags are set. Partition
	''' fields add equality conditions to the match. They also limit NOT MATCHED BY SOURCE deletes
	''' to rows equal to @ parameters named after each field, which the caller must add to the
	''' command.
	''' </summary>
	Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSql As String

		' If two uploaded records share a ReturnID and a matched action applies to that row, SQL
		' Server rejects the MERGE.
		strSql = "DECLARE @Output TABLE([ReturnID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
			"MERGE INTO [Returns] AS d" & vbNewLine &
			"USING [#Source] AS s" & vbNewLine &
			"ON (((d.[ReturnID] IS NOT NULL AND s.[ReturnID] IS NOT NULL AND d.[ReturnID] = s.[ReturnID]) OR (d.[ReturnID] IS NULL AND s.[ReturnID] IS NULL)))" & vbNewLine
		If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
		' Inserts leave ReturnID to the database; the new value comes back through
		' INSERTED.[ReturnID].
		If blnInsert Then
			strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
			strSql &= "    THEN INSERT ([VehicleID], [EmployeeID], [InvoiceNo], [TimeStamp], [CartonCount], [HookCount], [Notes], [Emailed], [FailureReason], [CompanyName])" & vbNewLine
			strSql &= "    VALUES (s.[VehicleID], s.[EmployeeID], s.[InvoiceNo], s.[TimeStamp], s.[CartonCount], s.[HookCount], s.[Notes], s.[Emailed], s.[FailureReason], s.[CompanyName])" & vbNewLine
		End If
		If blnDelete Then
			If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
				strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
			Else
				strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If
			strSql &= "    THEN DELETE" & vbNewLine
		End If
		If blnUpdate Then
			' Matched rows are rewritten only when the record was dirty, so unchanged records
			' passed to Sync cause no update and no output row.
			strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
			strSql &= "    THEN UPDATE SET d.[VehicleID] = s.[VehicleID], d.[EmployeeID] = s.[EmployeeID], d.[InvoiceNo] = s.[InvoiceNo], d.[TimeStamp] = s.[TimeStamp], d.[CartonCount] = s.[CartonCount], d.[HookCount] = s.[HookCount], d.[Notes] = s.[Notes], d.[Emailed] = s.[Emailed], d.[FailureReason] = s.[FailureReason], d.[CompanyName] = s.[CompanyName]" & vbNewLine
		End If
		' For deleted rows INSERTED.[ReturnID] is NULL; for NOT MATCHED BY SOURCE,
		' s.[__RecordIndex__] is NULL as well.
		strSql &= "OUTPUT INSERTED.[ReturnID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
		strSql &= "SELECT * FROM @Output"
		Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

	End Function
	''' <summary>
	''' Joins on the same ReturnID rule as the MERGE and deletes each joined row of [Returns].
	''' </summary>
	Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSql = "DELETE d" & vbNewLine &
			"FROM [Returns] d" & vbNewLine &
			"INNER JOIN [#Source] s ON (((d.[ReturnID] IS NOT NULL AND s.[ReturnID] IS NOT NULL AND d.[ReturnID] = s.[ReturnID]) OR (d.[ReturnID] IS NULL AND s.[ReturnID] IS NULL)))"
		Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

	End Function
	''' <summary>
	''' Wraps a name in brackets and doubles any closing bracket, e.g. a]b becomes [a]]b].
	''' </summary>
	Private Shared Function EscapeSqlName(strName As String) As String

		Return "[" & strName.Replace("]", "]]") & "]"

	End Function


#End Region

End Class
