' Maps rows of the ReturnTemplates table to objects that carry an ID and a text, with single-row
' load, insert, update and delete commands plus set-based save, sync and delete for whole lists,
' each in blocking and Async forms. Each object tracks two flags: new until it is inserted or
' loaded, and dirty once its text changes; Save picks INSERT or UPDATE from them. List operations
' bulk-copy the objects into a session temp table #Source, run one MERGE or joined DELETE against
' it, then drop it, so one connection and transaction must carry every step. The MERGE output
' reports each action with the source row index, which maps generated IDs back onto the array.
#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region " Imports "

Imports System.ComponentModel
Imports System.Data.SqlClient
#End Region

Public Class SmsReturnTemplate
	Implements INotifyPropertyChanged

#Region " Events "

    ''' <summary>
    ''' Raised by either property setter only when the new value differs from the stored one, judged
    ''' by Object.Equals; loading from a reader assigns fields directly and raises nothing.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Constants "

	''' <summary>
	''' CommandTimeout counts seconds, so this is 30 s.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30

	''' <summary>
	''' Names both the DataTable column filled by SetRowMerge and the BIT column of the merge temp
	''' table; bulk copy maps columns by name, so this value must match the literal in the CREATE
	''' TABLE text of CreateMergeSourceTempTable.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

#End Region

#Region " Fields "

	''' <summary>
	''' Database key; stays 0 on a new object until an insert or merge writes back the generated
	''' value.
	''' </summary>
	Private m_intReturnTemplateID As Integer
	Private m_strReturnTemplateText As String

	''' <summary>
	''' True only for objects made with the parameterless constructor and not yet saved;
	''' reader-built objects start False, so Save and Delete treat them as existing rows.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set only by the ReturnTemplateText setter; changing ReturnTemplateID never sets it, so an ID
	''' change alone is not written by Save.
	''' </summary>
	Private m_blnIsDirty As Boolean

#End Region

#Region " Properties "
''' <summary>
''' Holds the two column names in the bracketed form and order used by the column list in
''' CreateSelect.
''' </summary>
Public Shared ReadOnly EscapedSelectFields() As String = {
"[ReturnTemplateID]", 
"[ReturnTemplateText]"
}
	Public Property ReturnTemplateID As Integer
		Get
			Return m_intReturnTemplateID
		End Get
		Set(value As Integer)
			' Object.Equals boxes both integers and compares values, so assigning the current ID
			' raises no event.
			If Not Object.Equals(m_intReturnTemplateID, value) Then
				m_intReturnTemplateID = value
				Me.RaisePropertyChanged("ReturnTemplateID")
			End If
		End Set
	End Property

	Public Property ReturnTemplateText As String
		Get
			Return m_strReturnTemplateText
		End Get
		Set(value As String)
			' Object.Equals handles Nothing on either side: Nothing to Nothing is no change, while
			' Nothing to "" counts as a change and marks the object dirty.
			If Not Object.Equals(m_strReturnTemplateText, value) Then
				m_strReturnTemplateText = value
				m_blnIsDirty = True
				Me.RaisePropertyChanged("ReturnTemplateText")
			End If
		End Set
	End Property
#End Region

#Region " Constructors "

	''' <summary>
	''' A new object starts with ID 0 and text Nothing; the first Save inserts it even if the text
	''' is never set.
	''' </summary>
	Public Sub New()

		m_blnIsNew = True

	End Sub

	''' <summary>
	''' Reads by position, so it depends on CreateSelect listing ReturnTemplateID first and
	''' ReturnTemplateText second; both flags stay False, marking the object as an existing,
	''' unchanged row.
	''' </summary>
	Protected Sub New(drReader As sqlDataReader)

		m_intReturnTemplateID = CInt(drReader(0))
		m_strReturnTemplateText = CStr(drReader(1))

	End Sub

	''' <summary>
	''' Reads at the positions found by Ordinals, for result sets whose columns come in any order or
	''' carry a prefix; a field whose ordinal is -1 was not found and keeps its default of 0 or
	''' Nothing.
	''' </summary>
	Public Sub New(drReader As SqlDataReader,oOrdinals As SmsReturnTemplate.Ordinals)

		If oOrdinals.FieldReturnTemplateID > -1 Then m_intReturnTemplateID = CInt(drReader(oOrdinals.FieldReturnTemplateID))
		If oOrdinals.FieldReturnTemplateText > -1 Then m_strReturnTemplateText = CStr(drReader(oOrdinals.FieldReturnTemplateText))

	End Sub

#End Region

#Region " Methods "

#Region "    Instance "

	Protected Sub RaisePropertyChanged(strPropertyName As String)

		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))

	End Sub

	''' <summary>
	''' Fills the only parameter CreateInsert defines; the ID is left for the database to generate.
	''' </summary>
	Protected Sub SetParamsInsert(scCommand As SqlCommand)

		scCommand.Parameters(0).Value = m_strReturnTemplateText

	End Sub

	Protected Sub SetParamsUpdate(scCommand As SqlCommand)

		scCommand.Parameters(0).Value = m_intReturnTemplateID
		scCommand.Parameters(1).Value = m_strReturnTemplateText

	End Sub

	Protected Sub SetParamsDelete(scCommand As SqlCommand)

		scCommand.Parameters(0).Value = m_intReturnTemplateID

	End Sub

	''' <summary>
	''' Positions follow CreateBulkMergeTable: ID, text, then the dirty flag, which the MERGE reads
	''' to decide which matched rows to update.
	''' </summary>
	Protected Sub SetRowMerge(drRow As DataRow)

		drRow(0) = m_intReturnTemplateID
		drRow(1) = m_strReturnTemplateText
		drRow(2) = m_blnIsDirty

	End Sub

	''' <summary>
	''' Only the key is uploaded for a bulk delete, matching the single column of
	''' CreateDeleteSourceTempTable.
	''' </summary>
	Protected Sub SetRowDelete(drRow As DataRow)

		drRow(0) = m_intReturnTemplateID

	End Sub

#End Region

#Region "    Shared "


    ''' <summary>
    '''     <para>Counts the SmsReturnTemplate records in the database.</para>
    '''     <list type="bullet">
    '''         <item>[scConnection] should be an open and valid SqlConnection object.</item>
    '''         <item>[stTransaction] is optional, and can be assigned an active SqlTransaction object if required.</item>
    '''     </list>
    ''' </summary>
    ''' <param name="scConnection">
    '''     <para>An open and valid SqlConnection object.</para>
    ''' </param>
    ''' <param name="stTransaction">
    '''     <para>An optional SqlTransaction object.</para>
    ''' </param>
	''' <returns>
	'''	<para>The number of SmsReturnTemplate records.</para>
	''' </returns>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

		' Nothing for both the where and parameter arrays counts the whole table.
		Using oCommand As SqlCommand = CreateCount(Nothing,Nothing, scConnection,stTransaction)

			' COUNT(*) comes back as a boxed Integer, so CInt converts it without loss.
			GetCount = CInt(LoadFromScalar(oCommand))

		End Using

	End Function

	''' <summary>
	''' <para>Populates a collection of SmsReturnTemplate objects from the database.</para>
	''' <list type="bullet">
	''' <item>[scConnection] should be an open and valid SqlConnection object.</item>
	''' <item>[stTransaction] is optional, and can be assigned an active SqlTransaction object if required.</item>
	''' </list>
	''' </summary>
	''' <param name="scConnection">
	''' <para>An open and valid SqlConnection object.</para>
	''' </param>
	''' <param name="stTransaction">
	''' <para>An optional SqlTransaction object.</para>
	''' </param>
	''' <returns>
	'''	<para>A collection of SmsReturnTemplate objects.</para>
	''' </returns>
	Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of SmsReturnTemplate)

		' No filter, sort or limit, so rows come back in whatever order the server chooses.
		Using oCommand As SqlCommand = CreateSelect(Nothing,Nothing, Nothing, scConnection,stTransaction)

			LoadAll = LoadFromCommandList(oCommand)

		End Using

	End Function

	''' <summary>
	''' <para>Loads a single SmsReturnTemplate object from the database by its ID.</para>
	''' <list type="bullet">
	''' <item>[scConnection] should be an open and valid SqlConnection object.</item>
	''' <item>[stTransaction] is optional, and can be assigned an active SqlTransaction object if required.</item>
	''' </list>
	''' </summary>
	''' <param name="scConnection">
	''' <para>An open and valid SqlConnection object.</para>
	''' </param>
	''' <param name="stTransaction">
	''' <para>An optional SqlTransaction object.</para>
	''' </param>
	''' <returns>
	'''	<para>The matching SmsReturnTemplate object, or Nothing if none exists.</para>
	''' </returns>
	Public Shared Function LoadByID(intReturnTemplateID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As SmsReturnTemplate

		' The single term becomes "WHERE ([ReturnTemplateID] = @ReturnTemplateID)", and the value
		' travels as a typed Int parameter rather than as SQL text.
		Using oCommand As SqlCommand = CreateSelect(New String() _
		{"[ReturnTemplateID] = @ReturnTemplateID"}, _
		New SqlParameter() _
		{ _
		CreateParam("@ReturnTemplateID",SqlDbType.Int,intReturnTemplateID)}, _
		Nothing, _
		scConnection,stTransaction)

			' LoadFromCommand reads only the first row and returns Nothing when the query yields
			' none.
			LoadByID = LoadFromCommand(oCommand)

		End Using

	End Function

    ''' <summary>
    '''     <para>Inserts or updates a SmsReturnTemplate object in the database, based on its current state.</para>
    '''     <list type="bullet">
    '''         <item>[scConnection] should be an open and valid SqlConnection object.</item>
    '''         <item>[stTransaction] is optional, and can be assigned an active SqlTransaction object if required.</item>
    '''     </list>
    ''' </summary>
    ''' <param name="scConnection">
    '''     <para>An open and valid SqlConnection object.</para>
    ''' </param>
    ''' <param name="stTransaction">
    '''     <para>An optional SqlTransaction object.</para>
    ''' </param>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

		' A new object always goes through INSERT; an existing one is written only when dirty, so
		' Save on a clean loaded object sends nothing.
		If m_blnIsNew Then

			Using oCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

				SetParamsInsert(oCommand)

				' ExecuteScalar returns the first column of the first row, the generated ID
				' selected from @Output; assigning through the property raises PropertyChanged for
				' it.
				Me.ReturnTemplateID = CType(oCommand.ExecuteScalar(),Integer)

				' Flags clear only after the command returns; if it throws they stay set, and the
				' next Save tries the insert again.
				m_blnIsNew = False
				m_blnIsDirty = False

			End Using

		ElseIf m_blnIsDirty Then

			Using oCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

				SetParamsUpdate(oCommand)

				' The affected-row count is discarded, so the flags clear whether or not a row
				' matched the ID.
				oCommand.ExecuteNonQuery()

				m_blnIsNew = False
				m_blnIsDirty = False

			End Using

		End If

	End Sub

    ''' <summary>
    '''     <para>Deletes a SmsReturnTemplate object from the database.</para>
    '''     <list type="bullet">
    '''         <item>[scConnection] should be an open and valid SqlConnection object.</item>
    '''         <item>[stTransaction] is optional, and can be assigned an active SqlTransaction object if required.</item>
    '''     </list>
    ''' </summary>
    ''' <param name="scConnection">
    '''     <para>An open and valid SqlConnection object.</para>
    ''' </param>
    ''' <param name="stTransaction">
    '''     <para>An optional SqlTransaction object.</para>
    ''' </param>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

		' An unsaved object has no row, so nothing is sent; a delete leaves the object's flags as
		' they were.
		If Not m_blnIsNew Then

			Using oCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

				SetParamsDelete(oCommand)

				oCommand.ExecuteNonQuery()

			End Using

		End If

	End Sub

    ''' <summary>
    '''     <para>Inserts or updates a collection of SmsReturnTemplate objects in the database, depending on their individual states.</para>
    '''     <list type="bullet">
    '''         <item>[scConnection] should be an open and valid SqlConnection object.</item>
    '''         <item>[stTransaction] is optional, and can be assigned an active SqlTransaction object if required.</item>
    '''     </list>
    ''' </summary>
    ''' <param name="scConnection">
    '''     <para>An open and valid SqlConnection object.</para>
    ''' </param>
    ''' <param name="stTransaction">
    '''     <para>An optional SqlTransaction object.</para>
    ''' </param>
    Public Shared Function Save (lstRecords As List(Of SmsReturnTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

		' Clean objects are left out; because the MERGE below runs with delete off, leaving them
		' out cannot remove their rows.
		Dim lstModified As New LinkedList(Of SmsReturnTemplate)
		For Each oRecord As SmsReturnTemplate in lstRecords

			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				lstModified.AddLast(oRecord)
			End If

		Next

		' Insert and update on, delete off: rows absent from the list stay in the table. Example:
		' of three objects, one new and one with edited text, two rows are uploaded and the result
		' reports Inserted 1, Updated 1.
		Return BulkMerge(lstModified.ToArray, True, True, False, scConnection,stTransaction)

	End Function

    ''' <summary>
    '''     <para>Synchronizes a collection of SmsReturnTemplate objects with the database, performing any necessary inserts, updates or deletes to guarantee an exact match.</para>
    '''     <list type="bullet">
    '''         <item>[scConnection] should be an open and valid SqlConnection object.</item>
    '''         <item>[stTransaction] is optional, and can be assigned an active SqlTransaction object if required.</item>
    '''     </list>
    ''' </summary>
    ''' <param name="scConnection">
    '''     <para>An open and valid SqlConnection object.</para>
    ''' </param>
    ''' <param name="stTransaction">
    '''     <para>An optional SqlTransaction object.</para>
    ''' </param>
    Public Shared Function Sync (lstRecords As List(Of SmsReturnTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

		' Every object is uploaded, clean ones included, because with delete on any table row
		' absent from #Source is removed. Example: the table holds IDs 1, 2 and 3 and the list
		' holds clean 1 and dirty 2; the result is Updated 1 for row 2 and Deleted 1 for row 3,
		' while row 1 is left as is.
		Return BulkMerge(lstRecords.ToArray,True,True,True,scConnection,stTransaction)

	End Function

    ''' <summary>
    '''     <para>Deletes a collection of SmsReturnTemplate objects from the database.</para>
    '''     <list type="bullet">
    '''         <item>[scConnection] should be an open and valid SqlConnection object.</item>
    '''         <item>[stTransaction] is optional, and can be assigned an active SqlTransaction object if required.</item>
    '''     </list>
    ''' </summary>
    ''' <param name="scConnection">
    '''     <para>An open and valid SqlConnection object.</para>
    ''' </param>
    ''' <param name="stTransaction">
    '''     <para>An optional SqlTransaction object.</para>
    ''' </param>
    Public Shared Function Delete(lstRecords As List(Of SmsReturnTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

		' Deletes by ID only and leaves the objects' flags unchanged; objects never saved carry ID
		' 0 and delete nothing unless a row with ID 0 exists.
		Return BulkDelete(lstRecords.ToArray,scConnection,stTransaction)

	End Function

	''' <summary>
	''' The steps must run in this order on one connection: create #Source, fill it, run the MERGE,
	''' drop it. The Try opens after creation, so the Finally drops only a table that exists;
	''' leaving it behind would make the next CREATE TABLE [#Source] on this connection fail.
	''' </summary>
	Private Shared Function BulkMerge(atRecords() As SmsReturnTemplate,blnInsert As Boolean,blnUpdate As Boolean,blnDelete As Boolean,scConnection As SqlConnection,stTransaction As SqlTransaction) As Changes

		CreateMergeSourceTempTable(scConnection, stTransaction)

		Try

			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' Nothing for the partition fields makes the MERGE compare on ID alone.
			Using oMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				BulkMerge = ProcessMerge(atRecords,oMerge,scConnection,stTransaction)

			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)

		End Try

		' Reached only when the merge succeeded; every uploaded object is marked as saved,
		' including clean ones the MERGE left untouched.
		For Each oRecord As SmsReturnTemplate In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

	End Function

	Private Shared Function BulkDelete(atRecords() As SmsReturnTemplate,scConnection As SqlConnection,stTransaction As SqlTransaction) As Integer

		' Same create, fill, run and drop order as BulkMerge, with a one-column #Source.
		CreateDeleteSourceTempTable(scConnection, stTransaction)

		Dim oRow As DataRow

		Try

			Using oTable As DataTable = CreateBulkDeleteTable()

				For Each oRecord As SmsReturnTemplate In atRecords

					oRow = oTable.NewRow
					oRecord.SetRowDelete(oRow)
					oTable.Rows.Add(oRow)

				Next

				' Passing stTransaction enlists the bulk copy in the caller's transaction, so the
				' uploaded keys are visible to the DELETE that follows in the same transaction.
				Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

					oBulkCopy.DestinationTableName = "#Source"

					' Mapping by column name ties each DataTable column to the temp-table column
					' of the same name.
					For Each oColumn As DataColumn In oTable.Columns

						oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))

					Next

					oBulkCopy.WriteToServer(oTable)

				End Using

			End Using

			' Joins the table to #Source on ID and deletes each matching row; the result is the
			' server's affected-row count, which falls below the list length when some IDs do not
			' exist.
			Using oCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

				BulkDelete = oCommand.ExecuteNonQuery()

			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)

		End Try

	End Function

	''' <summary>
	''' Reads the OUTPUT rows of the MERGE: column 0 is the ID after the action, column 1 the
	''' $action text, column 2 the source row index.
	''' </summary>
	Private Shared Function ProcessMerge(atRecords() As SmsReturnTemplate, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

		Dim intCountInserted As Integer
		Dim intCountUpdated As Integer
		Dim intCountDeleted As Integer

		Using oReader As SqlDataReader = scMerge.ExecuteReader

			Try
				Do While oReader.Read

					' Deleted rows have no source row, so their index is NULL and no object is
					' touched; inserts and updates carry an index.
					If Not oReader.IsDBNull(2) Then

						' The index comes from the IDENTITY(0, 1) column filled in upload order,
						' so it equals the array position: the third uploaded object has index 2
						' and receives its generated ID here. For an update the ID is unchanged,
						' so the setter raises nothing.
						atRecords(CInt(oReader(2))).ReturnTemplateID = CInt(oReader(0))

					End If

					' $action yields INSERT, UPDATE or DELETE; lowering the text makes it match
					' the lowercase cases.
					Select Case CStr(oReader(1)).ToLower
						Case "insert"
							intCountInserted += 1
						Case "update"
							intCountUpdated += 1
						Case "delete"
							intCountDeleted += 1
					End Select

				Loop

			Finally
				oReader.Close()
			End Try

		End Using

		' Total is summed by the Changes constructor.
		Return New Changes(intCountInserted, intCountUpdated, intCountDeleted)

	End Function

	''' <summary>
	''' Rows are added in array order, which is what makes each row's __RecordIndex__ equal its
	''' array index.
	''' </summary>
	Private Shared Sub UploadMergeRecordsToTemp(atRecords() As SmsReturnTemplate, scConnection As SqlConnection, stTransaction As SqlTransaction)

		Dim oRow As DataRow

		Using oTable As DataTable = CreateBulkMergeTable()

			For Each oRecord As SmsReturnTemplate In atRecords

				oRow = oTable.NewRow
				oRecord.SetRowMerge(oRow)
				oTable.Rows.Add(oRow)

			Next

			' __RecordIndex__ has no DataTable column and so no mapping; the server numbers those
			' rows itself.
			Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

				oBulkCopy.DestinationTableName = "#Source"

				For Each oColumn As DataColumn In oTable.Columns

					oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))

				Next

				oBulkCopy.WriteToServer(oTable)

			End Using

		End Using

	End Sub

    ''' <summary>
    '''     <para>Creates a read-only temp table '#Source' to be used as a source for a bulk merge operation.</para>
    '''     <list type="bullet">
    '''         <item>[scConnection] should be an open and valid SqlConnection object.</item>
    '''         <item>[stTransaction] is optional, and can be assigned an active SqlTransaction object if required.</item>
    '''     </list>
    ''' </summary>
    ''' <param name="scConnection">
    '''     <para>An open and valid SqlConnection object.</para>
    ''' </param>
    ''' <param name="stTransaction">
    '''     <para>An optional SqlTransaction object.</para>
    ''' </param>
    ''' <remarks>
    '''     <para>When using a transaction object, ensure you pass in the same transaction to the Load, Save</para>
    '''     <para>and Delete methods to guarantee transactional integrity.</para>
    ''' </remarks>
    Protected Shared Sub CreateMergeSourceTempTable (scConnection As SqlConnection, stTransaction As SqlTransaction)

		' __RecordIndex__ starts at 0 and steps by 1 to line up with zero-based array positions;
		' __MODIFIED__ is NOT NULL, and SetRowMerge supplies it for every row.
		Const SQL As String = _
		"CREATE TABLE [#Source] (" & _
		"[ReturnTemplateID] INT, " & _
		"[ReturnTemplateText] VARCHAR(MAX), " & _
		"[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
		"[__MODIFIED__] BIT NOT NULL)"

		Using oCommand As New SqlCommand(SQL, scConnection, stTransaction)

			oCommand.CommandTimeout = SQLTIMEOUT
			oCommand.ExecuteNonQuery

		End Using

	End Sub

	''' <summary>
	''' Holds keys only; BulkDelete joins the table against it.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable (scConnection As SqlConnection, stTransaction As SqlTransaction)

		Const SQL As String = _
		"CREATE TABLE [#Source] (" & _
		"[ReturnTemplateID] INT)"

		Using oCommand As New SqlCommand(SQL, scConnection, stTransaction)

			oCommand.CommandTimeout = SQLTIMEOUT
			oCommand.ExecuteNonQuery

		End Using

	End Sub

	''' <summary>
	''' Both temp-table creators use the same name, so this single drop serves merge and delete
	''' alike.
	''' </summary>
	Protected Shared Sub DropSourceTempTable (scConnection As SqlConnection, stTransaction As SqlTransaction)

		Const SQL As String = "DROP TABLE [#Source]"

		Using oCommand As New SqlCommand(SQL, scConnection, stTransaction)

			oCommand.CommandTimeout = SQLTIMEOUT
			oCommand.ExecuteNonQuery

		End Using

	End Sub

	''' <summary>
	''' Column names must match the temp table's because the bulk copy maps by them, and their order
	''' must match the positions SetRowMerge writes.
	''' </summary>
	Private Shared Function CreateBulkMergeTable() As DataTable

		CreateBulkMergeTable = New DataTable("ReturnTemplates")

		With CreateBulkMergeTable.Columns
			.Add("ReturnTemplateID", GetType(Integer))
			.Add("ReturnTemplateText", GetType(String))
			.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		End With

	End Function

	Private Shared Function CreateBulkDeleteTable() As DataTable

		CreateBulkDeleteTable = New DataTable("ReturnTemplates")

		With CreateBulkDeleteTable.Columns
			.Add("ReturnTemplateID", GetType(Integer))
		End With

	End Function

	''' <summary>
	''' Returns the raw scalar, leaving conversion to the caller.
	''' </summary>
	Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object

		Return scCommand.ExecuteScalar

	End Function

	''' <summary>
	''' Any rows after the first are ignored.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As SmsReturnTemplate

		Dim oRecord As SmsReturnTemplate = Nothing
		Using oReader As SqlDataReader = scCommand.ExecuteReader
			Try
				If oReader.Read Then oRecord = New SmsReturnTemplate(oReader)
			Finally
				oReader.Close()
			End Try
		End Using

		Return oRecord

	End Function

	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of SmsReturnTemplate)

		Dim lstRecords As New List(Of SmsReturnTemplate)

		Using oReader As SqlDataReader = scCommand.ExecuteReader
			Try
				Do While oReader.Read

					lstRecords.Add(New SmsReturnTemplate(oReader))

				Loop
			Finally
				oReader.Close()
			End Try
		End Using

		Return lstRecords

	End Function

	''' <summary>
	''' Sets only name, type and value; size and direction keep SqlParameter defaults.
	''' </summary>
	Protected Shared Function CreateParam(strName As String,sdtType As SqlDbType,objValue As Object) As SqlParameter

		Return New SqlParameter(strName, sdtType) With {.Value = objValue}

	End Function

	''' <summary>
	''' Each where term is wrapped in parentheses and joined with AND, so {"a = 1", "b = 2"} becomes
	''' "WHERE (a = 1)" and "AND (b = 2)" on two lines; terms are inserted as raw SQL, and their
	''' values must come through aspParams.
	''' </summary>
	Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String

		strSQL = _
		"SELECT COUNT(*)" & vbNewLine & _
		"FROM [ReturnTemplates]"

		If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then strSQL &= vbNewLine & "WHERE (" & Join(astrWhere, ")" & vbNewLine & "AND (") & ")"

		CreateCount = New SqlCommand(strSQL, scConnection, stTransaction)
		CreateCount.CommandTimeout = SQLTIMEOUT

		If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then CreateCount.Parameters.AddRange(aspParams)

	End Function

	Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		' -1 selects the no-limit path of the overload below.
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

	End Function

	Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String

		' Any negative limit means no TOP clause; 0 gives TOP (0), which returns no rows, and 5
		' gives "SELECT TOP (5) ".
		If intLimit < 0 Then
			strSQL = "SELECT "
		Else
			strSQL = "SELECT TOP (" & intLimit & ") "
		End If

		' The positional reader constructor relies on this column order.
		strSQL &= _
		"[ReturnTemplateID], [ReturnTemplateText]" & vbNewLine & _
		"FROM [ReturnTemplates]"

		If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then strSQL &= vbNewLine & "WHERE (" & Join(astrWhere, ")" & vbNewLine & "AND (") & ")"
		' Sort terms are joined with commas and inserted verbatim, for example
		' {"[ReturnTemplateText] DESC"}.
		If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then strSQL &= vbNewLine & "ORDER BY " & Join(astrSort, ", ")

		CreateSelect = New SqlCommand(strSQL, scConnection, stTransaction)
		CreateSelect.CommandTimeout = SQLTIMEOUT

		If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then CreateSelect.Parameters.AddRange(aspParams)

	End Function

	Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String

		' OUTPUT sends the generated ID into a table variable, and the trailing SELECT returns it
		' as a one-row result for ExecuteScalar.
		strSQL = _
		"DECLARE @Output TABLE([ReturnTemplateID] INT);" & vbNewLine & _
		"INSERT INTO [ReturnTemplates] ([ReturnTemplateText])" & vbNewLine & _
		"OUTPUT INSERTED.[ReturnTemplateID] INTO @Output" & vbNewLine & _
		"VALUES (@ReturnTemplateText);" & vbNewLine & _
		"SELECT * FROM @Output"

		CreateInsert = New SqlCommand(strSQL,scConnection,stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		' No size is set on the VarChar parameter, so SqlClient infers it from each value.
		CreateInsert.Parameters.Add("@ReturnTemplateText", SqlDbType.VarChar)

	End Function

	Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String

		' Only the text column is written; the ID serves as the match key.
		strSQL = _
		"UPDATE [ReturnTemplates]" & vbNewLine & _
		"SET [ReturnTemplateText] = @ReturnTemplateText" & vbNewLine & _
		"WHERE ([ReturnTemplateID] = @ReturnTemplateID)"

		CreateUpdate = New SqlCommand(strSQL,scConnection,stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		CreateUpdate.Parameters.Add("@ReturnTemplateID", SqlDbType.Int)
		CreateUpdate.Parameters.Add("@ReturnTemplateText", SqlDbType.VarChar)

	End Function

	Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String

		strSQL = _
		"DELETE FROM [ReturnTemplates]" & vbNewLine & _
		"WHERE [ReturnTemplateID] = @ReturnTemplateID"

		CreateDelete = New SqlCommand(strSQL,scConnection,stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		CreateDelete.Parameters.Add("@ReturnTemplateID", SqlDbType.Int)

	End Function

	''' <summary>
	''' Builds one batch: declare an output table, MERGE from #Source on ID, then select what the
	''' OUTPUT clause collected.
	''' </summary>
	Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String

		' The ON clause also pairs NULL with NULL, which plain equality would not; IDs uploaded
		' from objects are integers and never NULL, so here rows match on equal IDs.
		strSQL = _
		"DECLARE @Output TABLE([ReturnTemplateID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
		"MERGE INTO [ReturnTemplates] AS d" & vbNewLine & _
		"USING [#Source] AS s" & vbNewLine & _
		"ON (((d.[ReturnTemplateID] IS NOT NULL AND s.[ReturnTemplateID] IS NOT NULL AND d.[ReturnTemplateID] = s.[ReturnTemplateID]) OR (d.[ReturnTemplateID] IS NULL AND s.[ReturnTemplateID] IS NULL)))" & vbNewLine

		' Each partition field adds an equality between target and source, so {"Site"} appends
		' "AND (d.[Site] = s.[Site])", with names bracket-escaped.
		If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then strSQL &= "AND (" & Join(Array.ConvertAll(astrPartitionFields, Function(strField As String) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)), ") AND (") & ")" & vbNewLine

		If blnInsert Then

			' Unmatched source rows insert only the text, so the table generates the ID; the
			' uploaded ID, 0 for new objects, is used only for matching.
			strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
			strSQL &= "    THEN INSERT ([ReturnTemplateText])" & vbNewLine
			strSQL &= "    VALUES (s.[ReturnTemplateText])" & vbNewLine

		End If

		' Deletes target rows with no source row; without partition fields this spans the whole
		' table, which is why Sync uploads every object.
		If blnDelete Then

			If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
				' Limits deletion to rows whose partition column equals a parameter named after
				' the field, so "Site" gives "d.[Site] = @Site"; the name after @ is not escaped.
				strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & Join(Array.ConvertAll(astrPartitionFields, Function(strField As String) "d." & EscapeSqlName(strField) & " = @" & strField), ") AND (") & ")" & vbNewLine
			Else
				strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If

			strSQL &= "    THEN DELETE" & vbNewLine

		End If

		If blnUpdate Then

			' Matched rows are updated only when their uploaded flag is 1, so clean objects in a
			' Sync leave their rows untouched and are not counted.
			strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
			strSQL &= "    THEN UPDATE SET d.[ReturnTemplateText] = s.[ReturnTemplateText]" & vbNewLine

		End If

		' INSERTED holds the new values for inserts and updates and NULLs for deletes;
		' s.[__RecordIndex__] is NULL for deletes because no source row took part.
		strSQL &= "OUTPUT INSERTED.[ReturnTemplateID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
		strSQL &= "SELECT * FROM @Output"

		Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

	End Function

	Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String

		' Uses the same NULL-aware match as the MERGE, applied as a joined DELETE.
		strSQL = _
		"DELETE d" & vbNewLine & _
		"FROM [ReturnTemplates] d" & vbNewLine & _
		"INNER JOIN [#Source] s ON (((d.[ReturnTemplateID] IS NOT NULL AND s.[ReturnTemplateID] IS NOT NULL AND d.[ReturnTemplateID] = s.[ReturnTemplateID]) OR (d.[ReturnTemplateID] IS NULL AND s.[ReturnTemplateID] IS NULL)))"

		Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

	End Function

	''' <summary>
	''' Wraps a name in brackets and doubles any closing bracket, so "a]b" becomes "[a]]b]".
	''' </summary>
	Private Shared Function EscapeSqlName(strName As String) As String

		Return "[" & strName.Replace("]", "]]") & "]"

	End Function

#End Region

#Region "    Async "

	''' <summary>
	''' Async form of GetCount, built on the same count command.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		Using oCommand As SqlCommand = CreateCount(Nothing,Nothing, scConnection,stTransaction)

			Return CInt(Await LoadFromScalarAsync(oCommand))

		End Using

	End Function

	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SmsReturnTemplate))

		Using oCommand As SqlCommand = CreateSelect(Nothing,Nothing, Nothing, scConnection,stTransaction)

			Return Await LoadFromCommandListAsync(oCommand)

		End Using

	End Function

	Public Shared Async Function LoadByIDAsync(intReturnTemplateID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of SmsReturnTemplate)

		Using oCommand As SqlCommand = CreateSelect(New String() _
		{"[ReturnTemplateID] = @ReturnTemplateID"}, _
		New SqlParameter() _
		{ _
		CreateParam("@ReturnTemplateID",SqlDbType.Int,intReturnTemplateID)}, _
		Nothing, _
		scConnection,stTransaction)

			Return Await LoadFromCommandAsync(oCommand)

		End Using

	End Function

	''' <summary>
	''' Same flag logic and order as Save, with awaited commands.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

		If m_blnIsNew Then

			Using oCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

				SetParamsInsert(oCommand)

				Me.ReturnTemplateID = CInt(Await oCommand.ExecuteScalarAsync())

				m_blnIsNew = False
				m_blnIsDirty = False

			End Using

		ElseIf m_blnIsDirty Then

			Using oCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

				SetParamsUpdate(oCommand)

				Await oCommand.ExecuteNonQueryAsync()

				m_blnIsNew = False
				m_blnIsDirty = False

			End Using

		End If

	End Function

	''' <summary>
	''' Same rule as Delete: an unsaved object sends nothing.
	''' </summary>
	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

		If Not m_blnIsNew Then

			Using oCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

				SetParamsDelete(oCommand)

				Await oCommand.ExecuteNonQueryAsync()

			End Using

		End If

	End Function

	''' <summary>
	''' Async form of the list Save: only new or dirty objects are uploaded, with delete off.
	''' </summary>
	Public Shared Async Function SaveAsync(lstRecords As List(Of SmsReturnTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		Dim lstModified As New LinkedList(Of SmsReturnTemplate)
		For Each oRecord As SmsReturnTemplate in lstRecords

			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				lstModified.AddLast(oRecord)
			End If

		Next

		Return Await BulkMergeAsync(lstModified.ToArray, True, True, False, scConnection,stTransaction)

	End Function

	''' <summary>
	''' Uploads every object with delete on, as Sync does.
	''' </summary>
	Public Shared Async Function SyncAsync(lstRecords As List(Of SmsReturnTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		Return Await BulkMergeAsync(lstRecords.ToArray,True,True,True,scConnection,stTransaction)

	End Function

	Public Shared Async Function DeleteAsync(lstRecords As List(Of SmsReturnTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		Return Await BulkDeleteAsync(lstRecords.ToArray,scConnection,stTransaction)

	End Function

	''' <summary>
	''' Same steps as BulkMerge; the Finally drops #Source with the blocking DropSourceTempTable
	''' call.
	''' </summary>
	Private Shared Async Function BulkMergeAsync(atRecords() As SmsReturnTemplate,blnInsert As Boolean,blnUpdate As Boolean,blnDelete As Boolean,scConnection As SqlConnection,stTransaction As SqlTransaction) As Task(Of Changes)

		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

		Dim oChanges As Changes

		Try

			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			Using oMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				oChanges = Await ProcessMergeAsync(atRecords,oMerge,scConnection,stTransaction)

			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)

		End Try

		' Flags clear only when every step above succeeded.
		For Each oRecord As SmsReturnTemplate In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		' oChanges is always assigned when this line runs, since any failure above leaves through
		' the exception.
		Return oChanges

	End Function

	''' <summary>
	''' Same steps as BulkDelete; the count is held in a local so it can be returned after the
	''' Finally.
	''' </summary>
	Private Shared Async Function BulkDeleteAsync(atRecords() As SmsReturnTemplate,scConnection As SqlConnection,stTransaction As SqlTransaction) As Task(Of Integer)

		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

		Dim oRow As DataRow
		Dim intDeleted As Integer

		Try

			Using oTable As DataTable = CreateBulkDeleteTable()

				For Each oRecord As SmsReturnTemplate In atRecords

					oRow = oTable.NewRow
					oRecord.SetRowDelete(oRow)
					oTable.Rows.Add(oRow)

				Next

				Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

					oBulkCopy.DestinationTableName = "#Source"

					For Each oColumn As DataColumn In oTable.Columns

						oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))

					Next

					oBulkCopy.WriteToServer(oTable)

				End Using

			End Using

			Using oCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

				intDeleted = Await oCommand.ExecuteNonQueryAsync()

			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)

		End Try

		Return intDeleted

	End Function

	''' <summary>
	''' Reads the OUTPUT rows the same way as ProcessMerge, with awaited reads.
	''' </summary>
	Private Shared Async Function ProcessMergeAsync(atRecords() As SmsReturnTemplate, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

		Dim intCountInserted As Integer
		Dim intCountUpdated As Integer
		Dim intCountDeleted As Integer

		Using oReader As SqlDataReader = Await scMerge.ExecuteReaderAsync

			Try
				Do While Await oReader.ReadAsync

					If Not oReader.IsDBNull(2) Then

						atRecords(CInt(oReader(2))).ReturnTemplateID = CInt(oReader(0))

					End If

					Select Case CStr(oReader(1)).ToLower
						Case "insert"
							intCountInserted += 1
						Case "update"
							intCountUpdated += 1
						Case "delete"
							intCountDeleted += 1
					End Select

				Loop

			Finally
				oReader.Close()
			End Try

		End Using

		Return New Changes(intCountInserted, intCountUpdated, intCountDeleted)

	End Function

	''' <summary>
	''' Same upload as UploadMergeRecordsToTemp, with an awaited bulk copy.
	''' </summary>
	Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As SmsReturnTemplate, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		Dim oRow As DataRow

		Using oTable As DataTable = CreateBulkMergeTable()

			For Each oRecord As SmsReturnTemplate In atRecords

				oRow = oTable.NewRow
				oRecord.SetRowMerge(oRow)
				oTable.Rows.Add(oRow)

			Next

			Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

				oBulkCopy.DestinationTableName = "#Source"

				For Each oColumn As DataColumn In oTable.Columns

					oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))

				Next

				Await oBulkCopy.WriteToServerAsync(oTable)

			End Using

		End Using

	End Function

	''' <summary>
	''' Same table definition as CreateMergeSourceTempTable; both must stay in step with
	''' CreateBulkMergeTable.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		Const SQL As String = _
		"CREATE TABLE [#Source] (" & _
		"[ReturnTemplateID] INT, " & _
		"[ReturnTemplateText] VARCHAR(MAX), " & _
		"[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
		"[__MODIFIED__] BIT NOT NULL)"

		Using oCommand As New SqlCommand(SQL, scConnection, stTransaction)

			oCommand.CommandTimeout = SQLTIMEOUT
			Await oCommand.ExecuteNonQueryAsync

		End Using

	End Function

	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		Const SQL As String = _
		"CREATE TABLE [#Source] (" & _
		"[ReturnTemplateID] INT)"

		Using oCommand As New SqlCommand(SQL, scConnection, stTransaction)

			oCommand.CommandTimeout = SQLTIMEOUT
			Await oCommand.ExecuteNonQueryAsync

		End Using

	End Function

	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		Const SQL As String = "DROP TABLE [#Source]"

		Using oCommand As New SqlCommand(SQL, scConnection, stTransaction)

			oCommand.CommandTimeout = SQLTIMEOUT
			Await oCommand.ExecuteNonQueryAsync

		End Using

	End Function

	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)

		Return Await scCommand.ExecuteScalarAsync

	End Function

	''' <summary>
	''' Same as LoadFromCommand: the first row only, or Nothing when there is none.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of SmsReturnTemplate)

		Dim oRecord As SmsReturnTemplate = Nothing
		Using oReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
			Try
				If Await oReader.ReadAsync Then oRecord = New SmsReturnTemplate(oReader)
			Finally
				oReader.Close()
			End Try
		End Using

		Return oRecord

	End Function

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of SmsReturnTemplate))

		Dim lstRecords As New List(Of SmsReturnTemplate)

		Using oReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
			Try
				Do While Await oReader.ReadAsync

					lstRecords.Add(New SmsReturnTemplate(oReader))

				Loop
			Finally
				oReader.Close()
			End Try
		End Using

		Return lstRecords

	End Function

#End Region

#End Region

#Region "	Nested Types "

	''' <summary>
	''' Finds column positions by name, so a reader with extra columns in any order can build
	''' objects through the two-argument constructor.
	''' </summary>
	Public NotInheritable Class Ordinals

		Public FieldReturnTemplateID As Integer
		Public FieldReturnTemplateText As Integer

		Public Sub New(drReader As SqlDataReader,Optional strFieldPrefix As String = Nothing)

			Dim lstFieldNames As New List(Of String)

			' Names are lowered, so matching ignores the case of the column names.
			For i As Integer = 0 To drReader.FieldCount - 1
				lstFieldNames.Add(drReader.GetName(i).ToLower)
			Next

			' The prefix is prepended unchanged and not lowered, so prefix "t_" finds a column
			' named "T_ReturnTemplateID" but prefix "T_" finds nothing; a missing column gives
			' IndexOf -1.
			Me.FieldReturnTemplateID = lstFieldNames.IndexOf((If(strFieldPrefix Is Nothing, String.Empty, strFieldPrefix) & "returntemplateid"))
			Me.FieldReturnTemplateText = lstFieldNames.IndexOf((If(strFieldPrefix Is Nothing, String.Empty, strFieldPrefix) & "returntemplatetext"))

		End Sub

	End Class

	''' <summary>
	''' Counts returned by the list Save and Sync methods.
	''' </summary>
	Public Structure Changes

		''' <summary>
		''' Fixed at construction; later changes to the other fields do not update it.
		''' </summary>
		Dim Total As Integer
		Dim Inserted As Integer
		Dim Updated As Integer
		Dim Deleted As Integer

		''' <summary>
		''' Example: 2 inserted, 1 updated and 0 deleted give Total 3.
		''' </summary>
		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)

			Me.Total = intInserted + intUpdated + intDeleted
			Me.Inserted = intInserted
			Me.Updated = intUpdated
			Me.Deleted = intDeleted

		End Sub

	End Structure

#End Region

End Class
