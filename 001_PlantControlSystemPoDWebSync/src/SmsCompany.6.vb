Option Strict Off
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic

Partial Public Class SmsCompany
	Implements System.ComponentModel.INotifyPropertyChanged


#Region "Methods - Protected"
	''' <summary>
	''' Copies this record into a merge row by column position, so the indexes here must follow the
	''' column order of the table built by CreateBulkMergeTable. Columns 0 to 12 are written as they
	''' are, and from 13 on a value of Nothing becomes DBNull so the column holds SQL NULL.
	''' </summary>
	Protected Sub SetRowMerge(ByVal drRow As DataRow)
		drRow.Item(0) = m_intCompanyID
		drRow.Item(1) = m_intSuburbID
		drRow.Item(2) = m_strCompanyName
		drRow.Item(3) = m_strCompanyAddress
		drRow.Item(4) = m_intStateID
		drRow.Item(5) = m_shtCompanyPricingLevel
		drRow.Item(6) = m_blnCompanyInactive
		drRow.Item(7) = m_strCompanyWebsite
		drRow.Item(8) = m_intCompanyTruckRunNo
		drRow.Item(9) = m_intCompanyDeliveryPriority
		drRow.Item(10) = m_lngCompanyTerminalNo
		drRow.Item(11) = m_shtCompanyTypeID
		drRow.Item(12) = m_strCompanyCode
		drRow.Item(13) = If(m_strCompanyPostalAddress Is Nothing, DBNull.Value, CType(m_strCompanyPostalAddress, Object))
		drRow.Item(14) = If(m_shtCompanyStatus Is Nothing, DBNull.Value, CType(m_shtCompanyStatus, Object))
		drRow.Item(15) = If(m_dCompanyEditDate Is Nothing, DBNull.Value, CType(m_dCompanyEditDate, Object))
		drRow.Item(16) = If(m_decCompanyRebate Is Nothing, DBNull.Value, CType(m_decCompanyRebate, Object))
		drRow.Item(17) = If(m_intGroupID Is Nothing, DBNull.Value, CType(m_intGroupID, Object))
		drRow.Item(18) = If(m_strCompanyCreditDays Is Nothing, DBNull.Value, CType(m_strCompanyCreditDays, Object))
		drRow.Item(19) = If(m_blnCompanyRequiresOrderNo Is Nothing, DBNull.Value, CType(m_blnCompanyRequiresOrderNo, Object))
		drRow.Item(20) = If(m_strCompanyEmailAddress Is Nothing, DBNull.Value, CType(m_strCompanyEmailAddress, Object))
		drRow.Item(21) = If(m_strCompanyFax Is Nothing, DBNull.Value, CType(m_strCompanyFax, Object))
		drRow.Item(22) = If(m_strCompanyTel Is Nothing, DBNull.Value, CType(m_strCompanyTel, Object))
		drRow.Item(23) = If(m_strCompanyCustomText3 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText3, Object))
		drRow.Item(24) = If(m_strCompanyCustomText2 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText2, Object))
		drRow.Item(25) = If(m_strCompanyCustomText1 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText1, Object))
		drRow.Item(26) = If(m_strCompanyCustomText5 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText5, Object))
		drRow.Item(27) = If(m_strCompanyCustomText4 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText4, Object))
		drRow.Item(28) = If(m_dCompanyStandingOrderNoDate Is Nothing, DBNull.Value, CType(m_dCompanyStandingOrderNoDate, Object))
		drRow.Item(29) = If(m_strCompanyStandingOrderNo Is Nothing, DBNull.Value, CType(m_strCompanyStandingOrderNo, Object))
		drRow.Item(30) = If(m_strCompanyNote Is Nothing, DBNull.Value, CType(m_strCompanyNote, Object))
		drRow.Item(31) = If(m_blnCompanyIsSynch Is Nothing, DBNull.Value, CType(m_blnCompanyIsSynch, Object))
		drRow.Item(32) = If(m_blnCompanyIsEnableCarton Is Nothing, DBNull.Value, CType(m_blnCompanyIsEnableCarton, Object))
		drRow.Item(33) = If(m_intHQID Is Nothing, DBNull.Value, CType(m_intHQID, Object))
		drRow.Item(34) = If(m_strCompanyReferenceCode Is Nothing, DBNull.Value, CType(m_strCompanyReferenceCode, Object))
		drRow.Item(35) = If(m_intHooksOnLoan Is Nothing, DBNull.Value, CType(m_intHooksOnLoan, Object))
		drRow.Item(36) = If(m_decCompanyDiscount Is Nothing, DBNull.Value, CType(m_decCompanyDiscount, Object))
		drRow.Item(37) = If(m_strCompanyOrderNote Is Nothing, DBNull.Value, CType(m_strCompanyOrderNote, Object))
		drRow.Item(38) = If(m_strCompanySalesNote Is Nothing, DBNull.Value, CType(m_strCompanySalesNote, Object))
		drRow.Item(39) = If(m_strCompanyEntity Is Nothing, DBNull.Value, CType(m_strCompanyEntity, Object))
		drRow.Item(40) = If(m_strCompanyPostcode Is Nothing, DBNull.Value, CType(m_strCompanyPostcode, Object))
		drRow.Item(41) = If(m_strCompanyContact Is Nothing, DBNull.Value, CType(m_strCompanyContact, Object))
		drRow.Item(42) = If(m_gCountryID Is Nothing, DBNull.Value, CType(m_gCountryID, Object))
		drRow.Item(43) = If(m_blnExcludeExport Is Nothing, DBNull.Value, CType(m_blnExcludeExport, Object))
		drRow.Item(44) = If(m_blnCompanyNotifyBackOrder Is Nothing, DBNull.Value, CType(m_blnCompanyNotifyBackOrder, Object))
		drRow.Item(45) = If(m_blnCompanyReqCtnPacking Is Nothing, DBNull.Value, CType(m_blnCompanyReqCtnPacking, Object))
		drRow.Item(46) = If(m_intSiteID Is Nothing, DBNull.Value, CType(m_intSiteID, Object))
		drRow.Item(47) = If(m_dCompanyModified Is Nothing, DBNull.Value, CType(m_dCompanyModified, Object))
		drRow.Item(48) = If(m_blnCompanyEmailOnExport Is Nothing, DBNull.Value, CType(m_blnCompanyEmailOnExport, Object))
		drRow.Item(49) = If(m_decCompanyMargin Is Nothing, DBNull.Value, CType(m_decCompanyMargin, Object))
		drRow.Item(50) = If(m_strCompanyExoAccNo Is Nothing, DBNull.Value, CType(m_strCompanyExoAccNo, Object))
		drRow.Item(51) = If(m_strCompanyConsumerKey Is Nothing, DBNull.Value, CType(m_strCompanyConsumerKey, Object))
		drRow.Item(52) = If(m_strCompanyConsumerSecret Is Nothing, DBNull.Value, CType(m_strCompanyConsumerSecret, Object))
		drRow.Item(53) = If(m_strCompanyABN Is Nothing, DBNull.Value, CType(m_strCompanyABN, Object))
		drRow.Item(54) = If(m_blnCompanyEnableBatchLot Is Nothing, DBNull.Value, CType(m_blnCompanyEnableBatchLot, Object))
		drRow.Item(55) = If(m_intFreightCompanyID Is Nothing, DBNull.Value, CType(m_intFreightCompanyID, Object))
		drRow.Item(56) = If(m_strVendorNo Is Nothing, DBNull.Value, CType(m_strVendorNo, Object))
		drRow.Item(57) = If(m_strVendorName Is Nothing, DBNull.Value, CType(m_strVendorName, Object))
		drRow.Item(58) = If(m_strSalesForceAccountSFID Is Nothing, DBNull.Value, CType(m_strSalesForceAccountSFID, Object))
		drRow.Item(59) = If(m_strSaleManager Is Nothing, DBNull.Value, CType(m_strSaleManager, Object))
		drRow.Item(60) = If(m_blnExcludeEmailInvoice Is Nothing, DBNull.Value, CType(m_blnExcludeEmailInvoice, Object))
		drRow.Item(61) = If(m_strCompanyCurrencyCode Is Nothing, DBNull.Value, CType(m_strCompanyCurrencyCode, Object))
		drRow.Item(62) = If(m_blnIsDistributionCentre Is Nothing, DBNull.Value, CType(m_blnIsDistributionCentre, Object))
		drRow.Item(63) = If(m_intPaymentTermID Is Nothing, DBNull.Value, CType(m_intPaymentTermID, Object))
		drRow.Item(64) = If(m_intIncotermID Is Nothing, DBNull.Value, CType(m_intIncotermID, Object))
		drRow.Item(65) = If(m_intMinDeliveryDays Is Nothing, DBNull.Value, CType(m_intMinDeliveryDays, Object))
		' The dirty flag is always written, even for the unchanged records that Sync passes in.
		drRow.Item(66) = m_blnIsDirty
	End Sub
	''' <summary>
	''' Only the key is needed to delete, matching the single [CompanyID] column of the delete temp
	''' table.
	''' </summary>
	Protected Sub SetRowDelete(ByVal drRow As DataRow)
		drRow.Item(0) = m_intCompanyID
	End Sub
#End Region

#Region "Shared Methods - Public"
	Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		Using scComm As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(LoadFromScalar(scComm))
		End Using
	End Function
	Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of SmsCompany)
		Using scComm As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scComm)
		End Using
	End Function
	Public Shared Function LoadByID(ByVal intCompanyID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As SmsCompany

		Using scComm As SqlCommand = CreateSelect(New String() {"[CompanyID] = @CompanyID"}, New SqlParameter() {CreateParam("@CompanyID", Data.SqlDbType.Int, intCompanyID)}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scComm)
		End Using
	End Function
#End Region


#Region "Bulk Methods - Public"
	Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		' A new record is inserted and takes the ID the insert returns. A saved record is written
		' only when dirty, so an unchanged one costs no round trip.
		If m_blnIsNew Then
			Using scComm As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scComm)
				CompanyID = CType(scComm.ExecuteScalar(), Integer)
				' Flags are cleared only after the command succeeds, so a failed save can be
				' retried.
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf m_blnIsDirty Then
			Using scComm As SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scComm)
				scComm.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If
	End Sub
	Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		' A record that was never stored has no row to delete.
		If m_blnIsNew Then Return

		Using scComm As SqlCommand = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(scComm)
			scComm.ExecuteNonQuery()
		End Using
	End Sub

	Public Shared Function Save(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As SmsCompany.Changes

		' Only new or dirty records are sent, and the merge runs without delete, so stored rows
		' left out of the list are kept.
		Dim lstChanges As New LinkedList(Of SmsCompany)
		For Each itmRecord As SmsCompany In lstRecords
			If itmRecord.m_blnIsNew OrElse itmRecord.m_blnIsDirty Then
				lstChanges.AddLast(itmRecord)
			End If
		Next

		Return BulkMerge(lstChanges.ToArray(), True, True, False, scConnection, stTransaction)
	End Function
	Public Shared Function Sync(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As SmsCompany.Changes
		' Sends every record, changed or not, and also turns on the delete step of the merge.
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function
	Public Shared Function Delete(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
	End Function


	Private Shared Function BulkMerge(ByVal atRecords() As SmsCompany, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SmsCompany.Changes
		' Created before the Try, so the Finally drops the table only once it exists. A temp table
		' lasts for the whole session, and a leftover [#Source] would make the next CREATE TABLE
		' on this connection fail.
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Dim cgResults As Changes
		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				cgResults = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		' Reached only if the upload and merge did not throw, so after a failure the records keep
		' their flags and can be sent again.
		For Each itmRecord As SmsCompany In atRecords
			itmRecord.m_blnIsNew = False
			itmRecord.m_blnIsDirty = False
		Next

		Return cgResults
	End Function
	''' <summary>
	''' Returns the row count reported by the delete command. Merge and delete share the [#Source]
	''' name, so only one bulk call can run at a time on a connection.
	''' </summary>
	Private Shared Function BulkDelete(ByVal atRecords() As SmsCompany, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try
			Using dtDelete As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow
				For Each itmRecord As SmsCompany In atRecords
					drRow = dtDelete.NewRow()
					itmRecord.SetRowDelete(drRow)
					dtDelete.Rows.Add(drRow)
				Next

				' The bulk copy must use the same transaction as the other commands, or it is not
				' part of that transaction.
				Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scBulk.DestinationTableName = "#Source"
					For Each dcColumn As DataColumn In dtDelete.Columns
						' Columns are mapped by name, so names must match the temp table exactly
						' while their order may differ.
						scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next
					scBulk.WriteToServer(dtDelete)
				End Using
			End Using

			Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				Return scMerge.ExecuteNonQuery()
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
	End Function

	''' <summary>
	''' Each result row holds the CompanyID in column 0, the action in column 1 and the source
	''' record index in column 2. Action text is compared in lower case, and other actions are not
	''' counted.
	''' </summary>
	Private Shared Function ProcessMerge(ByVal atRecords() As SmsCompany, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SmsCompany.Changes
		Dim intInsertCount As Integer, intUpdateCount As Integer, intDeleteCount As Integer

		Using drResult As SqlDataReader = scMerge.ExecuteReader()
			Try
				While drResult.Read()
					' The index points back into atRecords, so a new record gets its generated ID.
					' For example, the third record uploaded has index 2 and receives the ID in
					' that row. A row with a null index updates no record.
					If Not drResult.IsDBNull(2) Then atRecords(CInt(drResult(2))).CompanyID = CInt(drResult(0))
					Select Case CStr(drResult(1)).ToLower()
						Case "insert"
							intInsertCount = intInsertCount + 1
						Case "update"
							intUpdateCount = intUpdateCount + 1
						Case "delete"
							intDeleteCount = intDeleteCount + 1
					End Select
				End While
			Finally
				drResult.Close()
			End Try
		End Using

		Return New Changes(intInsertCount, intUpdateCount, intDeleteCount)
	End Function
	Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As SmsCompany, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		' Rows are added in array order, so [__RecordIndex__] numbering matches the array
		' positions read back in ProcessMerge.
		Using dtMerge As DataTable = CreateBulkMergeTable()
			Dim drRow As DataRow
			For Each rRecord As SmsCompany In atRecords
				drRow = dtMerge.NewRow()
				rRecord.SetRowMerge(drRow)
				dtMerge.Rows.Add(drRow)
			Next

			Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scBulk.DestinationTableName = "#Source"
				For Each dcColumn As DataColumn In dtMerge.Columns
					scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				scBulk.WriteToServer(dtMerge)
			End Using
		End Using
	End Sub
	Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		' [__RecordIndex__] counts from 0 in insert order and is not in the upload mappings, so
		' the server fills it. [__MODIFIED__] is the only NOT NULL column, so every uploaded row
		' needs a value there.
		Dim strQuery As String = "CREATE TABLE [#Source] ([CompanyID] INT, [SuburbID] INT, [CompanyName] VARCHAR(MAX), [CompanyAddress] VARCHAR(MAX), [StateID] INT, [CompanyPricingLevel] SMALLINT, [CompanyInactive] BIT, [CompanyWebsite] VARCHAR(MAX), [CompanyTruckRunNo] INT, [CompanyDeliveryPriority] INT, [CompanyTerminalNo] BIGINT, [CompanyTypeID] SMALLINT, [CompanyCode] VARCHAR(MAX), [CompanyPostalAddress] VARCHAR(MAX), [CompanyStatus] SMALLINT, [CompanyEditDate] DATETIME, [CompanyRebate] SMALLMONEY, [GroupID] INT, [CompanyCreditDays] VARCHAR(MAX), [CompanyRequiresOrderNo] BIT, [CompanyEmailAddress] VARCHAR(MAX), [CompanyFax] VARCHAR(MAX), [CompanyTel] VARCHAR(MAX), [CompanyCustomText3] VARCHAR(MAX), [CompanyCustomText2] VARCHAR(MAX), [CompanyCustomText1] VARCHAR(MAX), [CompanyCustomText5] VARCHAR(MAX), [CompanyCustomText4] VARCHAR(MAX), [CompanyStandingOrderNoDate] DATETIME, [CompanyStandingOrderNo] VARCHAR(MAX), [CompanyNote] VARCHAR(MAX), [CompanyIsSynch] BIT, [CompanyIsEnableCarton] BIT, [HQID] INT, [CompanyReferenceCode] VARCHAR(MAX), [HooksOnLoan] INT, [CompanyDiscount] SMALLMONEY, [CompanyOrderNote] VARCHAR(MAX), [CompanySalesNote] VARCHAR(MAX), [CompanyEntity] VARCHAR(MAX), [CompanyPostcode] VARCHAR(MAX), [CompanyContact] VARCHAR(MAX), [CountryID] UNIQUEIDENTIFIER, [ExcludeExport] BIT, [CompanyNotifyBackOrder] BIT, [CompanyReqCtnPacking] BIT, [SiteID] INT, [CompanyModified] DATETIME, [CompanyEmailOnExport] BIT, [CompanyMargin] DECIMAL(29,9), [CompanyExoAccNo] NVARCHAR(MAX), [CompanyConsumerKey] NVARCHAR(MAX), [CompanyConsumerSecret] NVARCHAR(MAX), [CompanyABN] NVARCHAR(MAX), [CompanyEnableBatchLot] BIT, [FreightCompanyID] INT, [VendorNo] NVARCHAR(MAX), [VendorName] NVARCHAR(MAX), [SalesForceAccountSFID] NVARCHAR(MAX), [SaleManager] VARCHAR(MAX), [ExcludeEmailInvoice] BIT, [CompanyCurrencyCode] VARCHAR(MAX), [IsDistributionCentre] BIT, [PaymentTermID] INT, [IncotermID] INT, [MinDeliveryDays] INT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

		Using scComm As New SqlCommand(strQuery, scConnection, stTransaction)
			scComm.CommandTimeout = SQLTIMEOUT
			scComm.ExecuteNonQuery()
		End Using
	End Sub

	Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Dim strQuery As String = "CREATE TABLE [#Source] ([CompanyID] INT)"

		Using scComm As New SqlCommand(strQuery, scConnection, stTransaction)
			scComm.CommandTimeout = SQLTIMEOUT
			scComm.ExecuteNonQuery()
		End Using
	End Sub

	Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Dim strQuery As String = "DROP TABLE [#Source]"

		Using scComm As New SqlCommand(strQuery, scConnection, stTransaction)
			scComm.CommandTimeout = SQLTIMEOUT
			scComm.ExecuteNonQuery()
		End Using
	End Sub
#End Region

End Class
