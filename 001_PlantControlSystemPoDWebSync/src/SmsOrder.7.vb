Option Strict On

Partial Public Class SmsOrder
	Implements System.ComponentModel.INotifyPropertyChanged

	''' <summary>
	''' Applied to every command built in this class, including the temp-table create and drop.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30 * 1000

#Region "		Bulk Merge"

	''' <summary>
	''' Creates no table of its own. CreateMergeSourceTempTable must already have run on this same
	''' connection and transaction, because #Source is only visible to the session that created it.
	''' Rows are staged in array order. An empty array writes no rows.
	''' </summary>
	Private Shared Sub UploadMergeRecordsToTemp(atRecords As SmsOrder(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Using dtTable As DataTable = CreateBulkMergeTable()
			For Each rcRecord As SmsOrder In atRecords
				Dim drRow As DataRow = dtTable.NewRow()
				rcRecord.SetRowMerge(drRow)
				dtTable.Rows.Add(drRow)
			Next
			' Passing the transaction makes the copy part of it. If it is rolled back, the staged
			' rows go with it.
			Using bcCopier As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
				bcCopier.DestinationTableName = "#Source"
				' Mapping by name is required because #Source has an extra __RecordIndex__
				' identity column before __MODIFIED__. With the default ordinal mapping, the 86th
				' DataTable column (__MODIFIED__) would land in __RecordIndex__. The server fills
				' __RecordIndex__ itself, counting from 0.
				For Each dcColumn As DataColumn In dtTable.Columns
					bcCopier.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				bcCopier.WriteToServer(dtTable)
			End Using
		End Using
	End Sub

	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		' This column list must match CreateBulkMergeTable in name and compatible type, plus two
		' extra columns. __RecordIndex__ is filled by the server. __MODIFIED__ is NOT NULL, so a
		' staged row whose flag was left as DBNull makes WriteToServer fail.
		Const SQL_CREATE_TABLE As String = "CREATE TABLE [#Source] ([OrderID] INT, [EmployeeID] INT, [OrderedDate] DATETIME, [OrderInstructions] VARCHAR(MAX), [OrderPackaged] BIT, [OrderPickup] BIT, [OrderCheckoutDate] DATETIME, [OrderInactive] BIT, [OrderNo] VARCHAR(MAX), [OrderHalfPackaged] BIT, [CompanyID] INT, [OrderNote] VARCHAR(MAX), [OrderDelivery] BIT, [OrderAccountID] VARCHAR(MAX), [OrderReady] BIT, [OrderExported] BIT, [OrderHookCount] INT, [OrderCartonCount] INT, [OrderSlip] BIT, [OrderLockDateTime] DATETIME, [OrderLocked] BIT, [OrderUploaded] BIT, [OrderUpdatePackedDate] DATETIME, [OrderItemsOrdered] DECIMAL(29,9), [OrderItemsPicked] DECIMAL(29,9), [OrderTotal] DECIMAL(29,9), [CreditInvoiceNum] VARCHAR(MAX), [CreditNote] VARCHAR(MAX), [CreditReasonID] INT, [SalesRepID] INT, [FreightCompanyID] INT, [OrderDiscount] SMALLMONEY, [OrdersLocationID] INT, [OrderPrinted] BIT, [OrderExportedDate] DATETIME, [OrderSource] NVARCHAR(MAX), [OrderTotalInc] DECIMAL(29,9), [OrderCreditID] DECIMAL(29,9), [OrderFreshCarton] INT, [OrderFrozenCarton] INT, [OrderPalletCount] INT, [OrderIsFromStore] BIT, [OrderCreatedSource] NVARCHAR(MAX), [OrderIsSync] BIT, [OrderExportedProDoc] BIT, [OrderExportedDateProDoc] DATETIME, [OrderExportedSalesForce] BIT, [OrderExportedDateSalesForce] DATETIME, [OrderFirstPrintedDateTime] DATETIME, [SalesForceOrderSFID] NVARCHAR(MAX), [IsGroupInvoicing] BIT, [OrderMYOBInv] NVARCHAR(MAX), [OrderRemoteID] UNIQUEIDENTIFIER, [OrderCompanyDiscount] DECIMAL(29,9), [OrderPrintedDate] DATETIME, [OrderWeightPicked] DECIMAL(29,9), [OrderPurchaseOrderNo] NVARCHAR(MAX), [OrderConNoteNo] NVARCHAR(MAX), [OrderPOAUploaded] BIT, [OrderASNUploaded] BIT, [OrderEmailedDate] DATETIME, [OrderUpdatedDate] DATETIME, [OrderCurrencyCode] VARCHAR(MAX), [OrderExchangeRate] DECIMAL(29,9), [OrderExchangeRateDate] DATETIME, [OrderExchangeRateDealNumber] VARCHAR(MAX), [OrderExchangeRateLocked] BIT, [OrderPOReceiveConfirmed] BIT, [OrderProcessed] BIT, [OrderProcessedDate] DATETIME, [OrderEmailed] BIT, [OrderASNNumber] VARCHAR(MAX), [IncotermID] INT, [OrderEmailNotified] BIT, [OrderEmailNotifiedDate] DATETIME, [OrderApplyFreight] BIT, [OrderBuyerCode] VARCHAR(MAX), [OrderSupplierCode] VARCHAR(MAX), [OrderShipToDCCode] VARCHAR(MAX), [OrderVersionNo] VARCHAR(MAX), [OrderDeliveryDate] DATETIME, [OrderLockMachine] VARCHAR(MAX), [OrderLockBy] VARCHAR(MAX), [PaymentTermID] INT, [OrderCreditDays] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCommand As New SqlClient.SqlCommand(SQL_CREATE_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' This shares the name #Source with the merge staging table, so only one of the two can exist
	''' per connection at a time. Creating either one while #Source exists fails.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Const SQL_CREATE_TABLE As String = "CREATE TABLE [#Source] ([OrderID] INT)"
		Using scCommand As New SqlClient.SqlCommand(SQL_CREATE_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Whichever #Source exists is dropped. Without this, a later create on the same connection
	''' fails until the session ends. This must run inside the same transaction that was used to
	''' create the table.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Const SQL_DROP_TABLE As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlClient.SqlCommand(SQL_DROP_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Columns follow #Source in name and order, except that __RecordIndex__ is omitted. The
	''' DataTable name "Orders" has no effect on the copy; DestinationTableName decides the target.
	''' </summary>
	Private Shared Function CreateBulkMergeTable() As DataTable
		Dim dtTable As New DataTable("Orders")
		With dtTable.Columns
			.Add("OrderID", GetType(Integer))
			.Add("EmployeeID", GetType(Integer))
			.Add("OrderedDate", GetType(DateTime))
			.Add("OrderInstructions", GetType(String))
			.Add("OrderPackaged", GetType(Boolean))
			.Add("OrderPickup", GetType(Boolean))
			.Add("OrderCheckoutDate", GetType(DateTime))
			.Add("OrderInactive", GetType(Boolean))
			.Add("OrderNo", GetType(String))
			.Add("OrderHalfPackaged", GetType(Boolean))
			.Add("CompanyID", GetType(Integer))
			.Add("OrderNote", GetType(String))
			.Add("OrderDelivery", GetType(Boolean))
			.Add("OrderAccountID", GetType(String))
			.Add("OrderReady", GetType(Boolean))
			.Add("OrderExported", GetType(Boolean))
			.Add("OrderHookCount", GetType(Integer))
			.Add("OrderCartonCount", GetType(Integer))
			.Add("OrderSlip", GetType(Boolean))
			.Add("OrderLockDateTime", GetType(DateTime))
			.Add("OrderLocked", GetType(Boolean))
			.Add("OrderUploaded", GetType(Boolean))
			.Add("OrderUpdatePackedDate", GetType(DateTime))
			.Add("OrderItemsOrdered", GetType(Decimal))
			.Add("OrderItemsPicked", GetType(Decimal))
			.Add("OrderTotal", GetType(Decimal))
			.Add("CreditInvoiceNum", GetType(String))
			.Add("CreditNote", GetType(String))
			.Add("CreditReasonID", GetType(Integer))
			.Add("SalesRepID", GetType(Integer))
			.Add("FreightCompanyID", GetType(Integer))
			.Add("OrderDiscount", GetType(Decimal))
			.Add("OrdersLocationID", GetType(Integer))
			.Add("OrderPrinted", GetType(Boolean))
			.Add("OrderExportedDate", GetType(DateTime))
			.Add("OrderSource", GetType(String))
			.Add("OrderTotalInc", GetType(Decimal))
			.Add("OrderCreditID", GetType(Decimal))
			.Add("OrderFreshCarton", GetType(Integer))
			.Add("OrderFrozenCarton", GetType(Integer))
			.Add("OrderPalletCount", GetType(Integer))
			.Add("OrderIsFromStore", GetType(Boolean))
			.Add("OrderCreatedSource", GetType(String))
			.Add("OrderIsSync", GetType(Boolean))
			.Add("OrderExportedProDoc", GetType(Boolean))
			.Add("OrderExportedDateProDoc", GetType(DateTime))
			.Add("OrderExportedSalesForce", GetType(Boolean))
			.Add("OrderExportedDateSalesForce", GetType(DateTime))
			.Add("OrderFirstPrintedDateTime", GetType(DateTime))
			.Add("SalesForceOrderSFID", GetType(String))
			.Add("IsGroupInvoicing", GetType(Boolean))
			.Add("OrderMYOBInv", GetType(String))
			.Add("OrderRemoteID", GetType(Guid))
			.Add("OrderCompanyDiscount", GetType(Decimal))
			.Add("OrderPrintedDate", GetType(DateTime))
			.Add("OrderWeightPicked", GetType(Decimal))
			.Add("OrderPurchaseOrderNo", GetType(String))
			.Add("OrderConNoteNo", GetType(String))
			.Add("OrderPOAUploaded", GetType(Boolean))
			.Add("OrderASNUploaded", GetType(Boolean))
			.Add("OrderEmailedDate", GetType(DateTime))
			.Add("OrderUpdatedDate", GetType(DateTime))
			.Add("OrderCurrencyCode", GetType(String))
			.Add("OrderExchangeRate", GetType(Decimal))
			.Add("OrderExchangeRateDate", GetType(DateTime))
			.Add("OrderExchangeRateDealNumber", GetType(String))
			.Add("OrderExchangeRateLocked", GetType(Boolean))
			.Add("OrderPOReceiveConfirmed", GetType(Boolean))
			.Add("OrderProcessed", GetType(Boolean))
			.Add("OrderProcessedDate", GetType(DateTime))
			.Add("OrderEmailed", GetType(Boolean))
			.Add("OrderASNNumber", GetType(String))
			.Add("IncotermID", GetType(Integer))
			.Add("OrderEmailNotified", GetType(Boolean))
			.Add("OrderEmailNotifiedDate", GetType(DateTime))
			.Add("OrderApplyFreight", GetType(Boolean))
			.Add("OrderBuyerCode", GetType(String))
			.Add("OrderSupplierCode", GetType(String))
			.Add("OrderShipToDCCode", GetType(String))
			.Add("OrderVersionNo", GetType(String))
			.Add("OrderDeliveryDate", GetType(DateTime))
			.Add("OrderLockMachine", GetType(String))
			.Add("OrderLockBy", GetType(String))
			.Add("PaymentTermID", GetType(Integer))
			.Add("OrderCreditDays", GetType(String))
			.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		End With
		Return dtTable
	End Function

	''' <summary>
	''' One OrderID column, matching the #Source layout from CreateDeleteSourceTempTable.
	''' </summary>
	Private Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtTable As New DataTable("Orders")
		With dtTable.Columns
			.Add("OrderID", GetType(Integer))
		End With
		Return dtTable
	End Function

#End Region

#Region "		Select"

	''' <summary>
	''' Returns the first column of the first row. The result is Nothing when there are no rows, and
	''' DBNull.Value when that column is NULL.
	''' </summary>
	Protected Shared Function LoadFromScalar(scCommand As SqlClient.SqlCommand) As Object
		Return scCommand.ExecuteScalar()
	End Function

	''' <summary>
	''' Only the first row is read; any further rows are ignored. Returns Nothing when the query
	''' returns no rows.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlClient.SqlCommand) As SmsOrder
		Dim rcRecord As SmsOrder = Nothing
		Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
			Try
				If drReader.Read() Then
					rcRecord = New SmsOrder(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return rcRecord
	End Function

	''' <summary>
	''' Returns an empty list, never Nothing, when there are no rows.
	''' </summary>
	Protected Shared Function LoadFromCommandList(scCommand As SqlClient.SqlCommand) As List(Of SmsOrder)
		Dim arList As New List(Of SmsOrder)
		Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
			Try
				While drReader.Read()
					arList.Add(New SmsOrder(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using
		Return arList
	End Function

	''' <summary>
	''' A Value of Nothing means the parameter is not sent at all. Pass DBNull.Value for SQL NULL.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlClient.SqlParameter
		Return New SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlClient.SqlParameter(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Const SQL_SELECT_COUNT As String = "SELECT COUNT(*)" & vbCrLf & "FROM [Orders]"
		Dim strSql As String = SQL_SELECT_COUNT
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' Each clause is wrapped in its own parentheses before the clauses are joined with
			' AND, so an OR inside one clause cannot widen the others. Example: {"A = 1 OR B = 2",
			' "C = 3"} gives WHERE (A = 1 OR B = 2) AND (C = 3). Clauses go in as raw SQL text, so
			' values belong in aspParams, with names matching those in the clauses.
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If
		Dim scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			' A SqlParameter can belong to only one command's collection at a time. Reusing the
			' same array for a second command while the first is still alive makes AddRange throw.
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand
	End Function

	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlClient.SqlParameter(), astrSort As String(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		' The -1 limit means the query has no TOP clause.
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlClient.SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Dim SQL_SELECT_TOP As String = "SELECT "
		' Any negative limit means no TOP. A limit of 0 gives TOP (0) and returns no rows. A limit
		' of 10 gives "SELECT TOP (10) ".
		If intLimit >= 0 Then
			SQL_SELECT_TOP = "SELECT TOP (" & intLimit & ") "
		End If
		' Same columns as #Source without its two helper columns. A new table column needs adding
		' here, in both merge definitions and in the insert.
		Const SQL_SELECT_COLUMNS As String = "[OrderID], [EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderAccountID], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrdersLocationID], [OrderPrinted], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderCreatedSource], [OrderIsSync], [OrderExportedProDoc], [OrderExportedDateProDoc], [OrderExportedSalesForce], [OrderExportedDateSalesForce], [OrderFirstPrintedDateTime], [SalesForceOrderSFID], [IsGroupInvoicing], [OrderMYOBInv], [OrderRemoteID], [OrderCompanyDiscount], [OrderPrintedDate], [OrderWeightPicked], [OrderPurchaseOrderNo], [OrderConNoteNo], [OrderPOAUploaded], [OrderASNUploaded], [OrderEmailedDate], [OrderUpdatedDate], [OrderCurrencyCode], [OrderExchangeRate], [OrderExchangeRateDate], [OrderExchangeRateDealNumber], [OrderExchangeRateLocked], [OrderPOReceiveConfirmed], [OrderProcessed], [OrderProcessedDate], [OrderEmailed], [OrderASNNumber], [IncotermID], [OrderEmailNotified], [OrderEmailNotifiedDate], [OrderApplyFreight], [OrderBuyerCode], [OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo], [OrderDeliveryDate], [OrderLockMachine], [OrderLockBy], [PaymentTermID], [OrderCreditDays]"
		Const SQL_FROM_TABLE As String = "FROM [Orders]"
		Dim strSql As String = SQL_SELECT_TOP & SQL_SELECT_COLUMNS & vbNewLine & SQL_FROM_TABLE
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If
		' Sort terms are inserted as raw SQL text. Without an ORDER BY, row order is unspecified,
		' so a TOP limit picks arbitrary rows.
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			strSql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
		End If
		Dim scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand
	End Function

#End Region

	Private Shared Function CreateInsert(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		' OrderID is not in the insert list; it is read back from INSERTED. SQL Server rejects a
		' bare OUTPUT clause on a table with enabled triggers. Sending OUTPUT INTO @Output and
		' then selecting from it avoids that restriction, and the caller reads the new ID from the
		' single result row.
		Const SQL_INSERT As String = "DECLARE @Output TABLE([OrderID] INT);" & vbCrLf &
			"INSERT INTO [Orders] ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderAccountID], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrdersLocationID], [OrderPrinted], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderCreatedSource], [OrderIsSync], [OrderExportedProDoc], [OrderExportedDateProDoc], [OrderExportedSalesForce], [OrderExportedDateSalesForce], [OrderFirstPrintedDateTime], [SalesForceOrderSFID], [IsGroupInvoicing], [OrderMYOBInv], [OrderRemoteID], [OrderCompanyDiscount], [OrderPrintedDate], [OrderWeightPicked], [OrderPurchaseOrderNo], [OrderConNoteNo], [OrderPOAUploaded], [OrderASNUploaded], [OrderEmailedDate], [OrderUpdatedDate], [OrderCurrencyCode], [OrderExchangeRate], [OrderExchangeRateDate], [OrderExchangeRateDealNumber], [OrderExchangeRateLocked], [OrderPOReceiveConfirmed], [OrderProcessed], [OrderProcessedDate], [OrderEmailed], [OrderASNNumber], [IncotermID], [OrderEmailNotified], [OrderEmailNotifiedDate], [OrderApplyFreight], [OrderBuyerCode], [OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo], [OrderDeliveryDate], [OrderLockMachine], [OrderLockBy], [PaymentTermID], [OrderCreditDays])" & vbCrLf &
			"OUTPUT INSERTED.[OrderID] INTO @Output" & vbCrLf &
			"VALUES (@EmployeeID, @OrderedDate, @OrderInstructions, @OrderPackaged, @OrderPickup, @OrderCheckoutDate, @OrderInactive, @OrderNo, @OrderHalfPackaged, @CompanyID, @OrderNote, @OrderDelivery, @OrderAccountID, @OrderReady, @OrderExported, @OrderHookCount, @OrderCartonCount, @OrderSlip, @OrderLockDateTime, @OrderLocked, @OrderUploaded, @OrderUpdatePackedDate, @OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @CreditInvoiceNum, @CreditNote, @CreditReasonID, @SalesRepID, @FreightCompanyID, @OrderDiscount, @OrdersLocationID, @OrderPrinted, @OrderExportedDate, @OrderSource, @OrderTotalInc, @OrderCreditID, @OrderFreshCarton, @OrderFrozenCarton, @OrderPalletCount, @OrderIsFromStore, @OrderCreatedSource, @OrderIsSync, @OrderExportedProDoc, @OrderExportedDateProDoc, @OrderExportedSalesForce, @OrderExportedDateSalesForce, @OrderFirstPrintedDateTime, @SalesForceOrderSFID, @IsGroupInvoicing, @OrderMYOBInv, @OrderRemoteID, @OrderCompanyDiscount, @OrderPrintedDate, @OrderWeightPicked, @OrderPurchaseOrderNo, @OrderConNoteNo, @OrderPOAUploaded, @OrderASNUploaded, @OrderEmailedDate, @OrderUpdatedDate, @OrderCurrencyCode, @OrderExchangeRate, @OrderExchangeRateDate, @OrderExchangeRateDealNumber, @OrderExchangeRateLocked, @OrderPOReceiveConfirmed, @OrderProcessed, @OrderProcessedDate, @OrderEmailed, @OrderASNNumber, @IncotermID, @OrderEmailNotified, @OrderEmailNotifiedDate, @OrderApplyFreight, @OrderBuyerCode, @OrderSupplierCode, @OrderShipToDCCode, @OrderVersionNo, @OrderDeliveryDate, @OrderLockMachine, @OrderLockBy, @PaymentTermID, @OrderCreditDays);" & vbCrLf &
			"SELECT * FROM @Output"
		' Every parameter is created without a value, so the caller must set all 84 before
		' executing. A parameter whose Value is still Nothing is not sent, and the server reports
		' it as missing. Use DBNull.Value to store a SQL NULL.
		Dim scCommand As New SqlClient.SqlCommand(SQL_INSERT, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		' Names and order must match the VALUES list above, which has 84 parameters covering every
		' column except OrderID.
		With scCommand.Parameters
			.Add("@EmployeeID", SqlDbType.Int)
			.Add("@OrderedDate", SqlDbType.DateTime)
			.Add("@OrderInstructions", SqlDbType.VarChar)
			.Add("@OrderPackaged", SqlDbType.Bit)
			.Add("@OrderPickup", SqlDbType.Bit)
			.Add("@OrderCheckoutDate", SqlDbType.DateTime)
			.Add("@OrderInactive", SqlDbType.Bit)
			.Add("@OrderNo", SqlDbType.VarChar)
			.Add("@OrderHalfPackaged", SqlDbType.Bit)
			.Add("@CompanyID", SqlDbType.Int)
			.Add("@OrderNote", SqlDbType.VarChar)
			.Add("@OrderDelivery", SqlDbType.Bit)
			.Add("@OrderAccountID", SqlDbType.VarChar)
			.Add("@OrderReady", SqlDbType.Bit)
			.Add("@OrderExported", SqlDbType.Bit)
			.Add("@OrderHookCount", SqlDbType.Int)
			.Add("@OrderCartonCount", SqlDbType.Int)
			.Add("@OrderSlip", SqlDbType.Bit)
			.Add("@OrderLockDateTime", SqlDbType.DateTime)
			.Add("@OrderLocked", SqlDbType.Bit)
			.Add("@OrderUploaded", SqlDbType.Bit)
			.Add("@OrderUpdatePackedDate", SqlDbType.DateTime)
			.Add("@OrderItemsOrdered", SqlDbType.Decimal)
			.Add("@OrderItemsPicked", SqlDbType.Decimal)
			.Add("@OrderTotal", SqlDbType.Decimal)
			.Add("@CreditInvoiceNum", SqlDbType.VarChar)
			.Add("@CreditNote", SqlDbType.VarChar)
			.Add("@CreditReasonID", SqlDbType.Int)
			.Add("@SalesRepID", SqlDbType.Int)
			.Add("@FreightCompanyID", SqlDbType.Int)
			' SMALLMONEY only holds -214,748.3648 to 214,748.3647. Larger values fail here and in
			' the #Source staging column, even though the DataTable holds them as Decimal.
			.Add("@OrderDiscount", SqlDbType.SmallMoney)
			.Add("@OrdersLocationID", SqlDbType.Int)
			.Add("@OrderPrinted", SqlDbType.Bit)
			.Add("@OrderExportedDate", SqlDbType.DateTime)
			.Add("@OrderSource", SqlDbType.NVarChar)
			.Add("@OrderTotalInc", SqlDbType.Decimal)
			.Add("@OrderCreditID", SqlDbType.Decimal)
			.Add("@OrderFreshCarton", SqlDbType.Int)
			.Add("@OrderFrozenCarton", SqlDbType.Int)
			.Add("@OrderPalletCount", SqlDbType.Int)
			.Add("@OrderIsFromStore", SqlDbType.Bit)
			.Add("@OrderCreatedSource", SqlDbType.NVarChar)
			.Add("@OrderIsSync", SqlDbType.Bit)
			.Add("@OrderExportedProDoc", SqlDbType.Bit)
			.Add("@OrderExportedDateProDoc", SqlDbType.DateTime)
			.Add("@OrderExportedSalesForce", SqlDbType.Bit)
			.Add("@OrderExportedDateSalesForce", SqlDbType.DateTime)
			.Add("@OrderFirstPrintedDateTime", SqlDbType.DateTime)
			.Add("@SalesForceOrderSFID", SqlDbType.NVarChar)
			.Add("@IsGroupInvoicing", SqlDbType.Bit)
			.Add("@OrderMYOBInv", SqlDbType.NVarChar)
			.Add("@OrderRemoteID", SqlDbType.UniqueIdentifier)
			.Add("@OrderCompanyDiscount", SqlDbType.Decimal)
			.Add("@OrderPrintedDate", SqlDbType.DateTime)
			.Add("@OrderWeightPicked", SqlDbType.Decimal)
			.Add("@OrderPurchaseOrderNo", SqlDbType.NVarChar)
			.Add("@OrderConNoteNo", SqlDbType.NVarChar)
			.Add("@OrderPOAUploaded", SqlDbType.Bit)
			.Add("@OrderASNUploaded", SqlDbType.Bit)
			.Add("@OrderEmailedDate", SqlDbType.DateTime)
			.Add("@OrderUpdatedDate", SqlDbType.DateTime)
			.Add("@OrderCurrencyCode", SqlDbType.VarChar)
			.Add("@OrderExchangeRate", SqlDbType.Decimal)
			.Add("@OrderExchangeRateDate", SqlDbType.DateTime)
			.Add("@OrderExchangeRateDealNumber", SqlDbType.VarChar)
			.Add("@OrderExchangeRateLocked", SqlDbType.Bit)
			.Add("@OrderPOReceiveConfirmed", SqlDbType.Bit)
			.Add("@OrderProcessed", SqlDbType.Bit)
			.Add("@OrderProcessedDate", SqlDbType.DateTime)
			.Add("@OrderEmailed", SqlDbType.Bit)
			.Add("@OrderASNNumber", SqlDbType.VarChar)
			.Add("@IncotermID", SqlDbType.Int)
			.Add("@OrderEmailNotified", SqlDbType.Bit)
			.Add("@OrderEmailNotifiedDate", SqlDbType.DateTime)
			.Add("@OrderApplyFreight", SqlDbType.Bit)
			.Add("@OrderBuyerCode", SqlDbType.VarChar)
			.Add("@OrderSupplierCode", SqlDbType.VarChar)
			.Add("@OrderShipToDCCode", SqlDbType.VarChar)
			.Add("@OrderVersionNo", SqlDbType.VarChar)
			.Add("@OrderDeliveryDate", SqlDbType.DateTime)
			.Add("@OrderLockMachine", SqlDbType.VarChar)
			.Add("@OrderLockBy", SqlDbType.VarChar)
			.Add("@PaymentTermID", SqlDbType.Int)
			.Add("@OrderCreditDays", SqlDbType.VarChar)
		End With
		Return scCommand
	End Function

End Class
