' Maps rows of the Photos table to objects that track whether they are new or changed, and reads,
' writes and deletes those rows through SqlClient. Single records go through Save and Delete,
' which choose INSERT or UPDATE from the m_blnIsNew and m_blnIsDirty flags and fill each command's
' parameters by position. Lists go through BulkMerge or BulkDelete, which create a #Source temp
' table, bulk-copy rows into it, run one MERGE or joined DELETE against Photos, and drop the table
' in a Finally block. The merge output carries each source row's index in the record array, which
' is how newly inserted records receive their generated PhotoID. Records can be read by fixed
' column position, or through Ordinals, which looks positions up by column name.
Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class SmsPhoto
	Implements INotifyPropertyChanged

#Region "Constants"
	''' <summary>
	''' CommandTimeout counts seconds, so 30 gives each command 30 seconds.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30

	''' <summary>
	''' Name of the extra BIT column in the merge temp table and DataTable. SetRowMerge fills it
	''' from m_blnIsDirty, and the MERGE updates a matched row only where it is 1, so untouched
	''' records sent by Sync leave their rows alone.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"
#End Region

#Region "Fields"

	''' <summary>
	''' Key of the row. It stays 0 on a record made with New() until Save or a bulk merge writes
	''' back the identity value the database generated.
	''' </summary>
	Private m_intPhotoID As Integer
	Private m_intVehicleID As Integer?
	Private m_intEmployeeID As Integer?
	Private m_intSource As Integer?
	Private m_strInvoiceNo As String
	Private m_dTimeStamp As Date?
	Private m_abytImage As Byte()
	Private m_intDeliveryEventID As Integer?
	Private m_intReturnID As Integer?
	Private m_strCompanyName As String
	''' <summary>
	''' True only for records built with the parameterless constructor; records read from a reader
	''' start False. Save uses it to choose INSERT over UPDATE, and Delete skips records still
	''' marked new.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by every property setter except PhotoID, and cleared after a successful Save or bulk
	''' merge; in a merge it becomes the __MODIFIED__ flag.
	''' </summary>
	Private m_blnIsDirty As Boolean

#End Region

#Region "Properties"

	''' <summary>
	''' Raised by every setter through RaisePropertyChanged, and also when Save or ProcessMerge
	''' writes a generated key through the PhotoID property.
	''' </summary>
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Public Property PhotoID As Integer
		Get
			Return m_intPhotoID
		End Get
		Set(value As Integer)
			' Unlike the other setters, this one does not mark the record dirty. Save and
			' ProcessMerge write the database-assigned key back through it, and UPDATE never
			' changes PhotoID.
			If Not Object.Equals(m_intPhotoID, value) Then
				m_intPhotoID = value
				RaisePropertyChanged("PhotoID")
			End If
		End Set
	End Property

	''' <summary>
	''' VehicleID
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property VehicleID As Integer?
		Get
			Return m_intVehicleID
		End Get
		Set(value As Integer?)
			' Object.Equals treats two empty nullables as equal, so setting Nothing over Nothing
			' raises no event and leaves the dirty flag unchanged.
			If Not Object.Equals(m_intVehicleID, value) Then
				m_intVehicleID = value
				m_blnIsDirty = True
				RaisePropertyChanged("VehicleID")
			End If
		End Set
	End Property

	''' <summary>
	''' EmployeeID
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property EmployeeID As Integer?
		Get
			Return m_intEmployeeID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(m_intEmployeeID, value) Then
				m_intEmployeeID = value
				m_blnIsDirty = True
				RaisePropertyChanged("EmployeeID")
			End If
		End Set
	End Property

	''' <summary>
	''' Source
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Source As Integer?
		Get
			Return m_intSource
		End Get
		Set(value As Integer?)
			If Not Object.Equals(m_intSource, value) Then
				m_intSource = value
				m_blnIsDirty = True
				RaisePropertyChanged("Source")
			End If
		End Set
	End Property

	''' <summary>
	''' InvoiceNo
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property InvoiceNo As String
		Get
			Return m_strInvoiceNo
		End Get
		Set(value As String)
			If Not Object.Equals(m_strInvoiceNo, value) Then
				m_strInvoiceNo = value
				m_blnIsDirty = True
				RaisePropertyChanged("InvoiceNo")
			End If
		End Set
	End Property

	''' <summary>
	''' TimeStamp
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property TimeStamp As Date?
		Get
			Return m_dTimeStamp
		End Get
		Set(value As Date?)
			If Not Object.Equals(m_dTimeStamp, value) Then
				m_dTimeStamp = value
				m_blnIsDirty = True
				RaisePropertyChanged("TimeStamp")
			End If
		End Set
	End Property

	''' <summary>
	''' Image
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Image As Byte()
		Get
			Return m_abytImage
		End Get
		Set(value As Byte())
			' There is no equality check here. Assigning the same array, or Nothing over Nothing,
			' still marks the record dirty and raises the event.
			m_abytImage = value
			m_blnIsDirty = True
			RaisePropertyChanged("Image")
		End Set
	End Property

	''' <summary>
	''' DeliveryEventID
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property DeliveryEventID As Integer?
		Get
			Return m_intDeliveryEventID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(m_intDeliveryEventID, value) Then
				m_intDeliveryEventID = value
				m_blnIsDirty = True
				RaisePropertyChanged("DeliveryEventID")
			End If
		End Set
	End Property

	''' <summary>
	''' ReturnID
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property ReturnID As Integer?
		Get
			Return m_intReturnID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(m_intReturnID, value) Then
				m_intReturnID = value
				m_blnIsDirty = True
				RaisePropertyChanged("ReturnID")
			End If
		End Set
	End Property

	''' <summary>
	''' CompanyName
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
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

	Public Sub New()
		' Only this constructor produces a record that Save will INSERT; the reader constructors
		' leave the flag False, so their records are updated.
		m_blnIsNew = True
	End Sub

	''' <summary>
	''' Columns are read by position, so the query must return them in the order of
	''' EscapedSelectFields. InvoiceNo and TimeStamp have no DBNull check, so a NULL in either of them
	''' throws.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)
		m_intPhotoID = drReader(0)
		' The explicit CType(Nothing, Integer?) is needed because If(cond, CInt(x), Nothing) would
		' infer Integer and turn a NULL into 0 instead of an empty nullable.
		m_intVehicleID = If(Not drReader.IsDBNull(1), CInt(drReader(1)), CType(Nothing, Integer?))
		m_intEmployeeID = If(Not drReader.IsDBNull(2), CInt(drReader(2)), CType(Nothing, Integer?))
		m_intSource = If(Not drReader.IsDBNull(3), CInt(drReader(3)), CType(Nothing, Integer?))
		m_strInvoiceNo = drReader(4)
		m_dTimeStamp = drReader(5)
		' The If here yields Object, and the value is converted to Byte() on assignment; a DBNull
		' column becomes Nothing.
		m_abytImage = If(drReader.IsDBNull(6), Nothing, drReader(6))
		m_intDeliveryEventID = If(Not drReader.IsDBNull(7), CInt(drReader(7)), CType(Nothing, Integer?))
		m_intReturnID = If(Not drReader.IsDBNull(8), CInt(drReader(8)), CType(Nothing, Integer?))
		m_strCompanyName = If(drReader.IsDBNull(9), Nothing, drReader(9))

	End Sub

	''' <summary>
	''' An ordinal of -1 means the result set lacks that column, and the member keeps its default.
	''' The same NULL rule applies to the two unchecked columns.
	''' </summary>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
		If oOrdinals.FieldPhotoID > -1 Then
			m_intPhotoID = drReader(oOrdinals.FieldPhotoID)
		End If

		If oOrdinals.FieldVehicleID > -1 Then
			' The same CType(Nothing, Integer?) pattern as the positional constructor keeps a NULL
			' as an empty nullable rather than 0.
			m_intVehicleID = If(Not drReader.IsDBNull(oOrdinals.FieldVehicleID), CInt(drReader(oOrdinals.FieldVehicleID)), CType(Nothing, Integer?))
		End If

		If oOrdinals.FieldEmployeeID > -1 Then
			m_intEmployeeID = If(Not drReader.IsDBNull(oOrdinals.FieldEmployeeID), CInt(drReader(oOrdinals.FieldEmployeeID)), CType(Nothing, Integer?))
		End If

		If oOrdinals.FieldSource > -1 Then
			m_intSource = If(Not drReader.IsDBNull(oOrdinals.FieldSource), CInt(drReader(oOrdinals.FieldSource)), CType(Nothing, Integer?))
		End If

		If oOrdinals.FieldInvoiceNo > -1 Then
			m_strInvoiceNo = drReader(oOrdinals.FieldInvoiceNo)
		End If

		If oOrdinals.FieldTimeStamp > -1 Then
			m_dTimeStamp = drReader(oOrdinals.FieldTimeStamp)
		End If

		If oOrdinals.FieldImage > -1 Then
			m_abytImage = If(drReader.IsDBNull(oOrdinals.FieldImage), Nothing, drReader(oOrdinals.FieldImage))
		End If

		If oOrdinals.FieldDeliveryEventID > -1 Then
			m_intDeliveryEventID = If(Not drReader.IsDBNull(oOrdinals.FieldDeliveryEventID), CInt(drReader(oOrdinals.FieldDeliveryEventID)), CType(Nothing, Integer?))
		End If

		If oOrdinals.FieldReturnID > -1 Then
			m_intReturnID = If(Not drReader.IsDBNull(oOrdinals.FieldReturnID), CInt(drReader(oOrdinals.FieldReturnID)), CType(Nothing, Integer?))
		End If

		If oOrdinals.FieldCompanyName > -1 Then
			m_strCompanyName = If(drReader.IsDBNull(oOrdinals.FieldCompanyName), Nothing, drReader(oOrdinals.FieldCompanyName))
		End If

	End Sub

	''' <summary>
	''' Takes the property name as a literal string, so renaming a property also means changing the
	''' string its setter passes.
	''' </summary>
	Protected Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

	Protected Sub SetParamsInsert(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = (m_intVehicleID)
		scCommand.Parameters(1).Value = (m_intEmployeeID)
		' The If yields Object. For example, Source = 3 sends 3, and an empty Source sends
		' DBNull.Value.
		scCommand.Parameters(2).Value = If(m_intSource.HasValue, m_intSource.GetValueOrDefault(), DBNull.Value)
		scCommand.Parameters(3).Value = (m_strInvoiceNo)
		scCommand.Parameters(4).Value = (m_dTimeStamp)
		scCommand.Parameters(5).Value = If(m_abytImage, DBNull.Value)
		scCommand.Parameters(6).Value = If(m_intDeliveryEventID.HasValue, m_intDeliveryEventID.GetValueOrDefault(), DBNull.Value)
		scCommand.Parameters(7).Value = If(m_intReturnID.HasValue, m_intReturnID.GetValueOrDefault(), DBNull.Value)
		scCommand.Parameters(8).Value = If(m_strCompanyName, DBNull.Value)

	End Sub

	Protected Sub SetParamsUpdate(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = (m_intPhotoID)
		scCommand.Parameters(1).Value = (m_intVehicleID)
		scCommand.Parameters(2).Value = (m_intEmployeeID)
		scCommand.Parameters(3).Value = If(m_intSource.HasValue, m_intSource.GetValueOrDefault(), DBNull.Value)
		scCommand.Parameters(4).Value = (m_strInvoiceNo)
		scCommand.Parameters(5).Value = (m_dTimeStamp)
		scCommand.Parameters(6).Value = If(m_abytImage, DBNull.Value)
		scCommand.Parameters(7).Value = If(m_intDeliveryEventID.HasValue, m_intDeliveryEventID.GetValueOrDefault(), DBNull.Value)
		scCommand.Parameters(8).Value = If(m_intReturnID.HasValue, m_intReturnID.GetValueOrDefault(), DBNull.Value)
		scCommand.Parameters(9).Value = If(m_strCompanyName, DBNull.Value)

	End Sub

	Protected Sub SetParamsDelete(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = (m_intPhotoID)

	End Sub

	''' <summary>
	''' Writes by column index into a row from CreateBulkMergeTable, so indices 0 to 9 must follow
	''' that table's column order, and index 10 is the __MODIFIED__ flag. The temp table's
	''' __RecordIndex__ column is not in the DataTable; the server fills it, and ProcessMerge treats
	''' it as the record's position in the array.
	''' </summary>
	Protected Sub SetRowMerge(drRow As DataRow)
		drRow(0) = m_intPhotoID
		drRow(1) = m_intVehicleID
		drRow(2) = m_intEmployeeID
		drRow(3) = If(m_intSource.HasValue, m_intSource.GetValueOrDefault(), DBNull.Value)
		drRow(4) = m_strInvoiceNo
		drRow(5) = m_dTimeStamp
		drRow(6) = If(m_abytImage, DBNull.Value)
		drRow(7) = If(m_intDeliveryEventID.HasValue, m_intDeliveryEventID.GetValueOrDefault(), DBNull.Value)
		drRow(8) = If(m_intReturnID.HasValue, m_intReturnID.GetValueOrDefault(), DBNull.Value)
		drRow(9) = If(m_strCompanyName, DBNull.Value)
		' Becomes the __MODIFIED__ bit that the MERGE's update clause tests.
		drRow(10) = m_blnIsDirty

	End Sub

	''' <summary>
	''' Only the key goes into the delete temp table, because CreateBulkDelete joins on PhotoID
	''' alone.
	''' </summary>
	Protected Sub SetRowDelete(drRow As DataRow)
		drRow(0) = m_intPhotoID
	End Sub

#End Region

#Region "Methods - Public - Single Instance"

	''' <summary>
	''' Gets number of Photos in database
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		' Counts with no filter. LoadFromScalar returns Object, which is converted to Integer on
		' return.
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromScalar(scCommand)
		End Using
	End Function

	''' <summary>
	''' Loads all Photos from database
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of SmsPhoto)
		' With no filter, sort or limit, this reads every Photos row through the positional
		' constructor.
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

	''' <summary>
	''' Loads Photo from database by PhotoID
	''' </summary>
	''' <param name="intPhotoID">PhotoID</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function LoadByID(intPhotoID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As SmsPhoto
		' The WHERE fragment refers to @PhotoID, which is supplied as a typed Int parameter. The
		' result is Nothing when no row has that key.
		Using scCommand As SqlCommand = CreateSelect(New String() {"[PhotoID] = @PhotoID"}, New SqlParameter() {CreateParam("@PhotoID", SqlDbType.Int, intPhotoID)}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scCommand)
		End Using
	End Function

	''' <summary>
	''' Save/update Photo to database
	''' </summary>
	''' <remarks></remarks>
	Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		' A new record is inserted. A loaded record is updated only if dirty. A record that is
		' neither new nor dirty causes no database call at all.
		If m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				' ExecuteScalar reads the first column of the first row from SELECT * FROM
				' @Output, which is the generated key. Assigning it through the property raises
				' PropertyChanged.
				PhotoID = scCommand.ExecuteScalar()
				' The flags are cleared only after the command succeeds, so an exception leaves
				' both as they were and a retry issues the same statement again.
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
	''' Deletes Photo from database
	''' </summary>
	''' <remarks></remarks>
	Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		' Records that were never saved have no row to delete. The flags are not changed
		' afterwards, so the object still looks like a saved record.
		If Not m_blnIsNew Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()
			End Using
		End If
	End Sub

#End Region

#Region "Methods - Public - Collection"

	''' <summary>
	''' Saves provided list of Photos - merges changes to database (only tacks changes, skips untouched rows)
	''' </summary>
	''' <param name="lstRecords"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Save(lstRecords As List(Of SmsPhoto), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		' Only new or dirty records are collected. After ToArray, their array positions are the
		' indices ProcessMerge uses to write back generated keys. An empty list still creates the
		' temp table, runs the merge over no rows, and returns zero counts.
		Dim lstChanged As New LinkedList(Of SmsPhoto)
		For Each oRecord As SmsPhoto In lstRecords
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				lstChanged.AddLast(oRecord)
			End If
		Next
		' Insert and update are enabled and delete is disabled, so Photos rows absent from the
		' list are kept.
		Return BulkMerge(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Same as Save(), but additionally deletes records that exist in database, but are not present in list provided by collection
	''' </summary>
	''' <param name="lstRecords">List</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Sync(lstRecords As List(Of SmsPhoto), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		' Every record is sent, including untouched ones. The WHEN NOT MATCHED BY SOURCE clause
		' deletes any Photos row whose PhotoID is absent from the list. For example, a list
		' holding PhotoIDs 1 and 2 against a table holding 1, 2 and 3 deletes row 3, and an empty
		' list deletes every row. Untouched records match but carry a modified flag of 0, so they
		' are not rewritten.
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Deletes provided list of Photos - merges changes to database (only tacks changes, skips untouched rows)
	''' </summary>
	''' <param name="lstRecords"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Delete(lstRecords As List(Of SmsPhoto), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		' Sends every record's key regardless of its flags, and returns the number of rows the
		' joined DELETE removed.
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

#End Region

#Region "Methods - Transfer Helper"

	''' <summary>
	''' Saves the row without its image and writes the image bytes to a file named
	''' Photo-&lt;PhotoID&gt;.blob in the given folder. A null or empty path falls back to a plain
	''' Save that keeps the image in the row.
	''' </summary>
	Public Sub SavePhoto(strPhotoStorePath As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		If String.IsNullOrEmpty(strPhotoStorePath) Then
			Save(scConnection, stTransaction)
			Exit Sub
		End If

		' The field is cleared directly rather than through the Image setter, so no dirty flag or
		' event results. Save then stores NULL in the Image column if the record is new or dirty.
		Dim abytTemp = Image
		Dim blnWasNew As Boolean = m_blnIsNew, blnWasDirty As Boolean = m_blnIsDirty
		m_abytImage = Nothing

		If stTransaction Is Nothing Then
			' When the caller has no transaction, one is opened here so that a failed file write
			' rolls the row back. For example, a new record is inserted as PhotoID 42,
			' Photo-42.blob is written, and only then is the transaction committed.
			Using trnTransaction As SqlTransaction = scConnection.BeginTransaction()
				Try
					Save(scConnection, trnTransaction)
					' The file name needs the PhotoID, so for a new record this write must come
					' after Save has assigned the key.
					IO.File.WriteAllBytes(IO.Path.Combine(strPhotoStorePath, "Photo-" & PhotoID & ".blob"), abytTemp)
					trnTransaction.Commit()
				Catch
					' The rollback leaves no row, so the record goes back to its unsaved state and
					' keeps its image for another try.
					m_abytImage = abytTemp
					m_blnIsNew = blnWasNew
					m_blnIsDirty = blnWasDirty
					Throw
				End Try
			End Using
		Else
			' Inside a caller's transaction, commit and rollback belong to the caller. If an
			' exception escapes here, the flags are not restored and the image field stays
			' Nothing.
			Save(scConnection, stTransaction)
			IO.File.WriteAllBytes(IO.Path.Combine(strPhotoStorePath, "Photo-" & PhotoID & ".blob"), abytTemp)
		End If

		' Puts the bytes back after a successful save, so the object keeps its image in memory
		' even though the row holds NULL.
		m_abytImage = abytTemp

	End Sub

#End Region

#Region "Methods - Protected - SQL"

	''' <summary>
	''' #Source is a temp table local to the session, so the upload, the merge and the drop must use
	''' this same connection. Creating it again before a drop fails, which is why the bulk methods
	''' drop it in Finally. IDENTITY(0, 1) numbers the copied rows 0, 1, 2 and so on, and
	''' ProcessMerge reads those numbers as array indices.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Const COMMAND_TEXT As String = "CREATE TABLE [#Source] ([PhotoID] INT, [VehicleID] INT, [EmployeeID] INT, [Source] INT, [InvoiceNo] VARCHAR(MAX), [TimeStamp] DATETIME, [Image] IMAGE, [DeliveryEventID] INT, [ReturnID] INT, [CompanyName] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlCommand(COMMAND_TEXT, scConnection, stTransaction)
			scCommand.CommandTimeout = SmsPhoto.SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Holds only the keys to delete; CreateBulkDelete joins Photos to it.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Const COMMAND_TEXT As String = "CREATE TABLE [#Source] ([PhotoID] INT)"
		Using scCommand As New SqlCommand(COMMAND_TEXT, scConnection, stTransaction)
			scCommand.CommandTimeout = SmsPhoto.SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Called from the Finally blocks of the bulk methods, so the temp table is removed even when
	''' the upload or merge throws.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Const COMMAND_TEXT As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(COMMAND_TEXT, scConnection, stTransaction)
			scCommand.CommandTimeout = SmsPhoto.SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' SqlBulkCopy maps these columns by name, so their names must match the temp table's columns.
	''' Their order must match the indices SetRowMerge writes.
	''' </summary>
	Private Shared Function CreateBulkMergeTable() As DataTable
		Dim dtTable As New DataTable("Photos")
		dtTable.Columns.Add("PhotoID", GetType(Int32))
		dtTable.Columns.Add("VehicleID", GetType(Int32))
		dtTable.Columns.Add("EmployeeID", GetType(Int32))
		dtTable.Columns.Add("Source", GetType(Int32))
		dtTable.Columns.Add("InvoiceNo", GetType(String))
		dtTable.Columns.Add("TimeStamp", GetType(Date))
		dtTable.Columns.Add("Image", GetType(Byte()))
		dtTable.Columns.Add("DeliveryEventID", GetType(Int32))
		dtTable.Columns.Add("ReturnID", GetType(Int32))
		dtTable.Columns.Add("CompanyName", GetType(String))
		dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		Return dtTable
	End Function

	''' <summary>
	''' One key column, named to match the delete temp table.
	''' </summary>
	Private Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtTable As New DataTable("Photos")
		dtTable.Columns.Add("PhotoID", GetType(Int32))
		Return dtTable
	End Function

	''' <summary>
	''' Returns the first column of the first row, or Nothing if the query yields no rows.
	''' </summary>
	Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
		Return scCommand.ExecuteScalar()
	End Function

	''' <summary>
	''' Reads at most one row, using the positional constructor, so the command must select columns
	''' in CreateSelect's order. The result is Nothing when there is no row.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As SmsPhoto
		Dim oRecord As SmsPhoto = Nothing
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				If drReader.Read() Then
					oRecord = New SmsPhoto(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oRecord
	End Function

	''' <summary>
	''' Builds one record per row with the positional constructor; an empty result gives an empty
	''' list, not Nothing.
	''' </summary>
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of SmsPhoto)
		Dim lstRecords As New List(Of SmsPhoto)

		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				While drReader.Read()
					lstRecords.Add(New SmsPhoto(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords
	End Function

	''' <summary>
	''' Creates a typed parameter with its value set, ready for the aspParams argument of
	''' CreateCount and CreateSelect.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Each WHERE fragment is wrapped in parentheses and the fragments are joined with AND. For
	''' example, {"a = 1", "b = 2"} gives WHERE (a = 1) AND (b = 2) on separate lines. Fragments go
	''' in as raw SQL, and values reach the query through aspParams.
	''' </summary>
	Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strCommandText As String = "SELECT COUNT(*)" & vbNewLine &
			 "FROM [Photos]"

		If (Not (astrWhere) Is Nothing) AndAlso (astrWhere.Length > 0) Then
			strCommandText &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		Dim scCommand As New SqlCommand(strCommandText, scConnection, stTransaction) With {
				.CommandTimeout = SQLTIMEOUT
			}

		If (Not (aspParams) Is Nothing) AndAlso (aspParams.Length > 0) Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	''' <summary>
	''' A limit of -1 means no TOP clause.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	''' <summary>
	''' The column names, escaped, in the same order as CreateSelect's column list and the positions
	''' the positional constructor reads.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {
		"[PhotoID]", "[VehicleID]", "[EmployeeID]", "[Source]", "[InvoiceNo]", "[TimeStamp]", "[Image]", "[DeliveryEventID]", "[ReturnID]", "[CompanyName]"
	}

	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strCommandText As String
		' Any negative limit omits TOP. A limit of 0 gives TOP (0), which returns no rows, and a
		' limit of 5 gives SELECT TOP (5).
		If intLimit < 0 Then
			strCommandText = "SELECT "
		Else
			strCommandText = "SELECT TOP (" & intLimit & ") "
		End If
		' This column order must stay in step with the positional constructor, which reads columns
		' 0 to 9 in this order.
		strCommandText &= "[PhotoID], [VehicleID], [EmployeeID], [Source], [InvoiceNo], [TimeStamp], [Image], [DeliveryEventID], [ReturnID], [CompanyName]" & vbNewLine &
			 "FROM [Photos]"

		If (Not (astrWhere) Is Nothing) AndAlso (astrWhere.Length > 0) Then
			strCommandText &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		' Sort entries are inserted as raw SQL and joined with commas, for example {"[TimeStamp]
		' DESC"}.
		If (Not (astrSort) Is Nothing) AndAlso (astrSort.Length > 0) Then
			strCommandText &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
		End If

		Dim scCommand As New SqlCommand(strCommandText, scConnection, stTransaction) With {
				.CommandTimeout = SQLTIMEOUT
			}

		If (Not (aspParams) Is Nothing) AndAlso (aspParams.Length > 0) Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Const COMMAND_TEXT As String = "DECLARE @Output TABLE([PhotoID] INT);" & vbNewLine &
			"INSERT INTO [Photos] ([VehicleID], [EmployeeID], [Source], [InvoiceNo], [TimeStamp], [Image], [DeliveryEventID], [ReturnID], [CompanyName])" & vbNewLine &
			"OUTPUT INSERTED.[PhotoID] INTO @Output" & vbNewLine &
			"VALUES (@VehicleID, @EmployeeID, @Source, @InvoiceNo, @TimeStamp, @Image, @DeliveryEventID, @ReturnID, @CompanyName);" & vbNewLine &
			"SELECT * FROM @Output"

		Dim scCommand As New SqlCommand(COMMAND_TEXT, scConnection, stTransaction) With {
			 .CommandTimeout = SmsPhoto.SQLTIMEOUT
		}
		scCommand.Parameters.Add("@VehicleID", SqlDbType.Int)
		scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int)
		scCommand.Parameters.Add("@Source", SqlDbType.Int)
		scCommand.Parameters.Add("@InvoiceNo", SqlDbType.VarChar)
		scCommand.Parameters.Add("@TimeStamp", SqlDbType.DateTime)
		scCommand.Parameters.Add("@Image", SqlDbType.Image)
		scCommand.Parameters.Add("@DeliveryEventID", SqlDbType.Int)
		scCommand.Parameters.Add("@ReturnID", SqlDbType.Int)
		scCommand.Parameters.Add("@CompanyName", SqlDbType.VarChar)
		Return scCommand
	End Function

	Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Const COMMAND_TEXT As String = "UPDATE [Photos]" & vbNewLine &
			 "SET [VehicleID] = @VehicleID, [EmployeeID] = @EmployeeID, [Source] = @Source, [InvoiceNo] = @InvoiceNo, [TimeStamp] = @TimeStamp, [Image] = @Image, [DeliveryEventID] = @DeliveryEventID, [ReturnID] = @ReturnID, [CompanyName] = @CompanyName" & vbNewLine &
			 "WHERE ([PhotoID] = @PhotoID)"

		Dim scCommand As New SqlCommand(COMMAND_TEXT, scConnection, stTransaction) With {
			 .CommandTimeout = SmsPhoto.SQLTIMEOUT
		}
		scCommand.Parameters.Add("@PhotoID", SqlDbType.Int)
		scCommand.Parameters.Add("@VehicleID", SqlDbType.Int)
		scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int)
		scCommand.Parameters.Add("@Source", SqlDbType.Int)
		scCommand.Parameters.Add("@InvoiceNo", SqlDbType.VarChar)
		scCommand.Parameters.Add("@TimeStamp", SqlDbType.DateTime)
		scCommand.Parameters.Add("@Image", SqlDbType.Image)
		scCommand.Parameters.Add("@DeliveryEventID", SqlDbType.Int)
		scCommand.Parameters.Add("@ReturnID", SqlDbType.Int)
		scCommand.Parameters.Add("@CompanyName", SqlDbType.VarChar)
		Return scCommand
	End Function

	Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Const COMMAND_TEXT As String = "DELETE FROM [Photos]" & vbNewLine &
			 "WHERE [PhotoID] = @PhotoID"

		Dim scCommand As New SqlCommand(COMMAND_TEXT, scConnection, stTransaction) With {
			 .CommandTimeout = SmsPhoto.SQLTIMEOUT
		}
		scCommand.Parameters.Add("@PhotoID", SqlDbType.Int)
		Return scCommand
	End Function

	''' <summary>
	''' Builds a MERGE from #Source into Photos. The ON clause matches rows with equal PhotoIDs and
	''' also pairs a NULL key with a NULL key. Partition fields narrow the match further, but
	''' BulkMerge and BulkMergeAsync pass Nothing, so only the key condition applies there.
	''' </summary>
	Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strCommandText As String = "DECLARE @Output TABLE([PhotoID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
			"MERGE INTO [Photos] AS d" & vbNewLine &
			"USING [#Source] AS s" & vbNewLine &
			"ON (((d.[PhotoID] IS NOT NULL AND s.[PhotoID] IS NOT NULL AND d.[PhotoID] = s.[PhotoID]) OR (d.[PhotoID] IS NULL AND s.[PhotoID] IS NULL)))" & vbNewLine

		If (Not (astrPartitionFields) Is Nothing) AndAlso (astrPartitionFields.Length > 0) Then
			' For example, partition fields {"VehicleID"} append AND (d.[VehicleID] =
			' s.[VehicleID]).
			strCommandText &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
		End If

		' Source rows with no matching key are inserted without PhotoID, so the database generates
		' the key and OUTPUT reports it.
		If blnInsert Then
			strCommandText &= "WHEN NOT MATCHED BY TARGET" & vbNewLine &
				 "    THEN INSERT ([VehicleID], [EmployeeID], [Source], [InvoiceNo], [TimeStamp], [Image], [DeliveryEventID], [ReturnID], [CompanyName])" & vbNewLine &
				 "    VALUES (s.[VehicleID], s.[EmployeeID], s.[Source], s.[InvoiceNo], s.[TimeStamp], s.[Image], s.[DeliveryEventID], s.[ReturnID], s.[CompanyName])" & vbNewLine
		End If

		If blnDelete Then
			If (Not (astrPartitionFields) Is Nothing) AndAlso (astrPartitionFields.Length > 0) Then
				' With partition fields, only target rows whose partition column equals the named
				' parameter are deleted. For example, {"VehicleID"} gives WHEN NOT MATCHED BY
				' SOURCE AND (d.[VehicleID] = @VehicleID).
				strCommandText &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
			Else
				strCommandText &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If
			strCommandText &= "    THEN DELETE" & vbNewLine
		End If

		' A matched row is updated only when the source row's modified flag is 1, so clean records
		' leave their target rows untouched.
		If blnUpdate Then
			strCommandText &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine &
				 "    THEN UPDATE SET d.[VehicleID] = s.[VehicleID], d.[EmployeeID] = s.[EmployeeID], d.[Source] = s.[Source], d.[InvoiceNo] = s.[InvoiceNo], d.[TimeStamp] = s.[TimeStamp], d.[Image] = s.[Image], d.[DeliveryEventID] = s.[DeliveryEventID], d.[ReturnID] = s.[ReturnID], d.[CompanyName] = s.[CompanyName]" & vbNewLine
		End If

		' Each output row holds the inserted key, the $action text and the source row's
		' __RecordIndex__. For a delete there is no source row, so the index and the inserted key
		' come back NULL. ProcessMerge reads these columns by position 0, 1 and 2.
		strCommandText &= "OUTPUT INSERTED.[PhotoID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine &
			 "SELECT * FROM @Output"

		Return New SqlCommand(strCommandText, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	''' <summary>
	''' Deletes every Photos row whose key appears in #Source, using the same NULL-aware key match
	''' as the merge.
	''' </summary>
	Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Const COMMAND_TEXT As String = "DELETE d" & vbNewLine &
			 "FROM [Photos] d" & vbNewLine &
			 "INNER JOIN [#Source] s ON (((d.[PhotoID] IS NOT NULL AND s.[PhotoID] IS NOT NULL AND d.[PhotoID] = s.[PhotoID]) OR (d.[PhotoID] IS NULL AND s.[PhotoID] IS NULL)))"

		Return New SqlCommand(COMMAND_TEXT, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	''' <summary>
	''' Doubles any closing bracket and wraps the name in brackets; for example, a]b becomes [a]]b].
	''' </summary>
	Private Shared Function EscapeSqlName(strName As String) As String
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

#End Region

#Region "Methods - Protected"

	''' <summary>
	''' The order is: create the temp table, upload the rows, run the merge and read its output,
	''' then drop the table in Finally even on failure. The flags of every record in the array are
	''' cleared only after all of this succeeds, including untouched records sent by Sync; if any
	''' step throws, the flags keep their values.
	''' </summary>
	Private Shared Function BulkMerge(atRecords As SmsPhoto(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Dim oChanges As Changes
		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
			Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				oChanges = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		For Each oRecord As SmsPhoto In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return oChanges
	End Function

	''' <summary>
	''' The temp table is dropped in Finally after the DELETE's affected-row count has been taken as
	''' the return value.
	''' </summary>
	Private Shared Function BulkDelete(atRecords As SmsPhoto(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try
			Using dtSource As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow
				For Each oRecord As SmsPhoto In atRecords
					drRow = dtSource.NewRow()
					oRecord.SetRowDelete(drRow)
					dtSource.Rows.Add(drRow)
				Next

				' The bulk copy runs in the caller's transaction, when one is given, so it sees
				' the temp table created in that transaction.
				Using scCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scCopy.DestinationTableName = "#Source"

					' Columns are mapped by name, so the DataTable's column order does not need to
					' match the temp table's.
					For Each oColumn As DataColumn In dtSource.Columns
						scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
					Next

					scCopy.WriteToServer(dtSource)
				End Using
			End Using

			Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				Return scCommand.ExecuteNonQuery()
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
	End Function

	''' <summary>
	''' Each output row maps back to a record through column 2, its index in atRecords. For example,
	''' if atRecords(2) was new and the database gives it key 57, the row (57, INSERT, 2) sets
	''' atRecords(2).PhotoID = 57. Updated rows write back the same key, and deleted rows have a
	''' NULL index, so they are only counted.
	''' </summary>
	Private Shared Function ProcessMerge(atRecords As SmsPhoto(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim intInserted, intUpdated, intDeleted As Integer

		Using drReader As SqlDataReader = scMerge.ExecuteReader()
			Try
				While drReader.Read()
					If Not drReader.IsDBNull(2) Then
						atRecords(CInt(drReader(2))).PhotoID = CInt(drReader(0))
					End If

					' $action comes back in upper case, so it is lower-cased before matching. Each
					' output row adds one to exactly one count.
					Select Case CStr(drReader(1)).ToLower()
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

		' Counts are taken from the output rows actually read, so they reflect what the MERGE did
		' rather than the size of the list.
		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' Fills the DataTable through SetRowMerge in array order, then copies it into #Source, where
	''' the identity column numbers the rows from 0.
	''' </summary>
	Private Shared Sub UploadMergeRecordsToTemp(atRecords As SmsPhoto(), scConnection As SqlConnection, stTransaction As SqlTransaction)
		Using dtSource As DataTable = CreateBulkMergeTable()
			Dim drRow As DataRow
			For Each oRecord As SmsPhoto In atRecords
				drRow = dtSource.NewRow()
				oRecord.SetRowMerge(drRow)
				dtSource.Rows.Add(drRow)
			Next

			Using scCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scCopy.DestinationTableName = "#Source"

				For Each oColumn As DataColumn In dtSource.Columns
					scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
				Next

				scCopy.WriteToServer(dtSource)
			End Using
		End Using
	End Sub

#End Region

#Region "Methods - Async"

	''' <summary>
	''' Same as GetCount, but awaits the scalar query.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromScalarAsync(scCommand)
		End Using
	End Function

	''' <summary>
	''' Same as LoadAll, with an asynchronous reader.
	''' </summary>
	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SmsPhoto))
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

	''' <summary>
	''' Same as LoadByID; completes with Nothing when no row has the key.
	''' </summary>
	Public Shared Async Function LoadByIDAsync(intPhotoID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of SmsPhoto)
		Using scCommand As SqlCommand = CreateSelect(New String() {"[PhotoID] = @PhotoID"}, New SqlParameter() {CreateParam("@PhotoID", SqlDbType.Int, intPhotoID)}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function

	''' <summary>
	''' Follows the same flag rules as Save: INSERT when new, UPDATE when dirty, and nothing
	''' otherwise; the flags are cleared only after the awaited command succeeds.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				PhotoID = Await scCommand.ExecuteScalarAsync()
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
	''' Like Delete, skips records that were never saved and leaves the flags unchanged.
	''' </summary>
	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If Not m_blnIsNew Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
			End Using
		End If
	End Function

	''' <summary>
	''' Selects new or dirty records the same way as the synchronous Save overload, so array indices
	''' again identify the records for key write-back.
	''' </summary>
	Public Shared Async Function SaveAsync(lstRecords As List(Of SmsPhoto), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Dim lstChanged As New LinkedList(Of SmsPhoto)
		For Each oRecord As SmsPhoto In lstRecords
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				lstChanged.AddLast(oRecord)
			End If
		Next
		Return Await BulkMergeAsync(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Sends every record, so rows missing from the list are deleted, as in Sync.
	''' </summary>
	Public Shared Async Function SyncAsync(lstRecords As List(Of SmsPhoto), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Returns the number of Photos rows removed by the joined DELETE.
	''' </summary>
	Public Shared Async Function DeleteAsync(lstRecords As List(Of SmsPhoto), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

	''' <summary>
	''' Follows BulkMerge step by step. The drop in Finally is synchronous because Visual Basic does
	''' not allow Await inside a Finally block.
	''' </summary>
	Private Shared Async Function BulkMergeAsync(atRecords As SmsPhoto(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim oChanges As Changes
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Try
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
			Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				oChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		For Each oRecord As SmsPhoto In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return oChanges
	End Function

	''' <summary>
	''' The count is kept in intDeleted because the value is only returned after the Finally block
	''' has dropped the temp table. The bulk copy here uses the synchronous WriteToServer.
	''' </summary>
	Private Shared Async Function BulkDeleteAsync(atRecords As SmsPhoto(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
		Dim intDeleted As Integer
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Try
			Using dtSource As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow
				For Each oRecord As SmsPhoto In atRecords
					drRow = dtSource.NewRow()
					oRecord.SetRowDelete(drRow)
					dtSource.Rows.Add(drRow)
				Next

				Using scCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scCopy.DestinationTableName = "#Source"

					For Each oColumn As DataColumn In dtSource.Columns
						scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
					Next

					scCopy.WriteToServer(dtSource)
				End Using
			End Using

			Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				intDeleted = Await scCommand.ExecuteNonQueryAsync()
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		Return intDeleted
	End Function

	''' <summary>
	''' Same write-back and counting as ProcessMerge, reading rows asynchronously.
	''' </summary>
	Private Shared Async Function ProcessMergeAsync(atRecords As SmsPhoto(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim intInserted, intUpdated, intDeleted As Integer

		Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync()
					If Not drReader.IsDBNull(2) Then
						atRecords(CInt(drReader(2))).PhotoID = CInt(drReader(0))
					End If

					Select Case CStr(drReader(1)).ToLower()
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
	''' Same upload as UploadMergeRecordsToTemp, with the copy awaited.
	''' </summary>
	Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords As SmsPhoto(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Using dtSource As DataTable = CreateBulkMergeTable()
			Dim drRow As DataRow
			For Each oRecord As SmsPhoto In atRecords
				drRow = dtSource.NewRow()
				oRecord.SetRowMerge(drRow)
				dtSource.Rows.Add(drRow)
			Next

			Using scCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scCopy.DestinationTableName = "#Source"

				For Each oColumn As DataColumn In dtSource.Columns
					scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
				Next

				Await scCopy.WriteToServerAsync(dtSource)
			End Using
		End Using
	End Function

	''' <summary>
	''' The same table definition as CreateMergeSourceTempTable, including the identity column that
	''' numbers rows from 0.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Const COMMAND_TEXT As String = "CREATE TABLE [#Source] ([PhotoID] INT, [VehicleID] INT, [EmployeeID] INT, [Source] INT, [InvoiceNo] VARCHAR(MAX), [TimeStamp] DATETIME, [Image] IMAGE, [DeliveryEventID] INT, [ReturnID] INT, [CompanyName] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlCommand(COMMAND_TEXT, scConnection, stTransaction)
			scCommand.CommandTimeout = SmsPhoto.SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' The same single-column key table as CreateDeleteSourceTempTable.
	''' </summary>
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Const COMMAND_TEXT As String = "CREATE TABLE [#Source] ([PhotoID] INT)"
		Using scCommand As New SqlCommand(COMMAND_TEXT, scConnection, stTransaction)
			scCommand.CommandTimeout = SmsPhoto.SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Asynchronous form of DropSourceTempTable.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Const COMMAND_TEXT As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(COMMAND_TEXT, scConnection, stTransaction)
			scCommand.CommandTimeout = SmsPhoto.SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Completes with the first column of the first row, or Nothing when there are no rows.
	''' </summary>
	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync()
	End Function

	''' <summary>
	''' Reads at most one row through the positional constructor; completes with Nothing when the
	''' command returns no rows.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of SmsPhoto)
		Dim oRecord As SmsPhoto = Nothing
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then
					oRecord = New SmsPhoto(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oRecord
	End Function

	''' <summary>
	''' Builds one record per row; an empty result gives an empty list.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of SmsPhoto))
		Dim lstRecords As New List(Of SmsPhoto)

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync()
					lstRecords.Add(New SmsPhoto(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords
	End Function

#End Region

#Region "Structures"

	''' <summary>
	''' Per-action counts from one MERGE's output rows, plus their sum.
	''' </summary>
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(
				 intInserted As Integer,
				 intUpdated As Integer,
				 intDeleted As Integer
				)
			' Total is the sum of the three counts; for example, 2 inserted, 1 updated and 0
			' deleted give Total 3.
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub

	End Structure

	''' <summary>
	''' Field ordinals (position in result set) - used to pass results into constructor
	''' </summary>
	''' <remarks></remarks>
	Public NotInheritable Class Ordinals
		''' <summary>
		''' Column positions in the reader's result set, found by name; a value of -1 means the
		''' column was not found and the record constructor leaves that member at its default.
		''' </summary>
		Public FieldPhotoID As Integer
		Public FieldVehicleID As Integer
		Public FieldEmployeeID As Integer
		Public FieldSource As Integer
		Public FieldInvoiceNo As Integer
		Public FieldTimeStamp As Integer
		Public FieldImage As Integer
		Public FieldDeliveryEventID As Integer
		Public FieldReturnID As Integer
		Public FieldCompanyName As Integer

		''' <summary>
		''' Looks each column up by name, so a query may return the columns in any order, omit some,
		''' or mix them with other tables' columns under a prefix. The Ordinals object can be built
		''' once per reader and reused for every row.
		''' </summary>
		Public Sub New(
				drReader As SqlDataReader,
				Optional strFieldPrefix As String = Nothing
				)
			Dim lstFields As New List(Of String)
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				' Names are lower-cased so the lookup ignores case. IndexOf returns the first
				' matching position, or -1 when the name is absent.
				lstFields.Add(drReader.GetName(intIndex).ToLower())
			Next

			' The prefix is not lower-cased, so it must be given in lower case to match. For
			' example, prefix p_ looks for p_photoid, and no prefix looks for photoid.
			FieldPhotoID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "photoid")
			FieldVehicleID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "vehicleid")
			FieldEmployeeID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "employeeid")
			FieldSource = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "source")
			FieldInvoiceNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "invoiceno")
			FieldTimeStamp = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "timestamp")
			FieldImage = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "image")
			FieldDeliveryEventID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "deliveryeventid")
			FieldReturnID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "returnid")
			FieldCompanyName = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyname")

		End Sub
	End Class

#End Region

End Class
