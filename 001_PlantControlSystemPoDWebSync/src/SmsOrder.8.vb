Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports Valtatia.PropertyGridEditors

Partial Public Class SmsOrder
    Implements INotifyPropertyChanged

#Region " CRUD Command Creation "

    ''' <summary>
    ''' Creates a command to update an existing SmsOrder object in the server.
    ''' </summary>
    ''' <param name="scConnection">The connection used.</param>
    ''' <param name="stTransaction">The transaction used.</param>
    ''' <returns>The update command.</returns>
    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        ' OrderID appears only in the WHERE clause, so this command never changes a row's key. If
        ' no row has that OrderID, nothing is updated and no error is raised.
        Dim scCommand As New SqlCommand("UPDATE [Orders]
SET [EmployeeID] = @EmployeeID, [OrderedDate] = @OrderedDate, [OrderInstructions] = @OrderInstructions, [OrderPackaged] = @OrderPackaged, [OrderPickup] = @OrderPickup, [OrderCheckoutDate] = @OrderCheckoutDate, [OrderInactive] = @OrderInactive, [OrderNo] = @OrderNo, [OrderHalfPackaged] = @OrderHalfPackaged, [CompanyID] = @CompanyID, [OrderNote] = @OrderNote, [OrderDelivery] = @OrderDelivery, [OrderAccountID] = @OrderAccountID, [OrderReady] = @OrderReady, [OrderExported] = @OrderExported, [OrderHookCount] = @OrderHookCount, [OrderCartonCount] = @OrderCartonCount, [OrderSlip] = @OrderSlip, [OrderLockDateTime] = @OrderLockDateTime, [OrderLocked] = @OrderLocked, [OrderUploaded] = @OrderUploaded, [OrderUpdatePackedDate] = @OrderUpdatePackedDate, [OrderItemsOrdered] = @OrderItemsOrdered, [OrderItemsPicked] = @OrderItemsPicked, [OrderTotal] = @OrderTotal, [CreditInvoiceNum] = @CreditInvoiceNum, [CreditNote] = @CreditNote, [CreditReasonID] = @CreditReasonID, [SalesRepID] = @SalesRepID, [FreightCompanyID] = @FreightCompanyID, [OrderDiscount] = @OrderDiscount, [OrdersLocationID] = @OrdersLocationID, [OrderPrinted] = @OrderPrinted, [OrderExportedDate] = @OrderExportedDate, [OrderSource] = @OrderSource, [OrderTotalInc] = @OrderTotalInc, [OrderCreditID] = @OrderCreditID, [OrderFreshCarton] = @OrderFreshCarton, [OrderFrozenCarton] = @OrderFrozenCarton, [OrderPalletCount] = @OrderPalletCount, [OrderIsFromStore] = @OrderIsFromStore, [OrderCreatedSource] = @OrderCreatedSource, [OrderIsSync] = @OrderIsSync, [OrderExportedProDoc] = @OrderExportedProDoc, [OrderExportedDateProDoc] = @OrderExportedDateProDoc, [OrderExportedSalesForce] = @OrderExportedSalesForce, [OrderExportedDateSalesForce] = @OrderExportedDateSalesForce, [OrderFirstPrintedDateTime] = @OrderFirstPrintedDateTime, [SalesForceOrderSFID] = @SalesForceOrderSFID, [IsGroupInvoicing] = @IsGroupInvoicing, [OrderMYOBInv] = @OrderMYOBInv, [OrderRemoteID] = @OrderRemoteID, [OrderCompanyDiscount] = @OrderCompanyDiscount, [OrderPrintedDate] = @OrderPrintedDate, [OrderWeightPicked] = @OrderWeightPicked, [OrderPurchaseOrderNo] = @OrderPurchaseOrderNo, [OrderConNoteNo] = @OrderConNoteNo, [OrderPOAUploaded] = @OrderPOAUploaded, [OrderASNUploaded] = @OrderASNUploaded, [OrderEmailedDate] = @OrderEmailedDate, [OrderUpdatedDate] = @OrderUpdatedDate, [OrderCurrencyCode] = @OrderCurrencyCode, [OrderExchangeRate] = @OrderExchangeRate, [OrderExchangeRateDate] = @OrderExchangeRateDate, [OrderExchangeRateDealNumber] = @OrderExchangeRateDealNumber, [OrderExchangeRateLocked] = @OrderExchangeRateLocked, [OrderPOReceiveConfirmed] = @OrderPOReceiveConfirmed, [OrderProcessed] = @OrderProcessed, [OrderProcessedDate] = @OrderProcessedDate, [OrderEmailed] = @OrderEmailed, [OrderASNNumber] = @OrderASNNumber, [IncotermID] = @IncotermID, [OrderEmailNotified] = @OrderEmailNotified, [OrderEmailNotifiedDate] = @OrderEmailNotifiedDate, [OrderApplyFreight] = @OrderApplyFreight, [OrderBuyerCode] = @OrderBuyerCode, [OrderSupplierCode] = @OrderSupplierCode, [OrderShipToDCCode] = @OrderShipToDCCode, [OrderVersionNo] = @OrderVersionNo, [OrderDeliveryDate] = @OrderDeliveryDate, [OrderLockMachine] = @OrderLockMachine, [OrderLockBy] = @OrderLockBy, [PaymentTermID] = @PaymentTermID, [OrderCreditDays] = @OrderCreditDays
WHERE ([OrderID] = @OrderID)", scConnection, stTransaction)
        ' CommandTimeout is in seconds, and 0 means no limit. The same SQLTIMEOUT value applies to
        ' every command built in this region.
        scCommand.CommandTimeout = SQLTIMEOUT

        ' SqlClient binds parameters by name, so the order of the Add calls need not follow the
        ' SQL text, but each name must match it exactly. Every parameter is created without a
        ' value, so the caller must assign all of them before executing. Use DBNull.Value for
        ' NULL, because a parameter left as Nothing is not sent.
        scCommand.Parameters.Add("@OrderID", SqlDbType.Int)
        scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderInstructions", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderPackaged", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderPickup", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderInactive", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderNo", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit)
        scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderNote", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderDelivery", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderAccountID", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderReady", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderExported", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderHookCount", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderCartonCount", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderSlip", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderLocked", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderUploaded", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderItemsOrdered", SqlDbType.Decimal)
        scCommand.Parameters.Add("@OrderItemsPicked", SqlDbType.Decimal)
        scCommand.Parameters.Add("@OrderTotal", SqlDbType.Decimal)
        scCommand.Parameters.Add("@CreditInvoiceNum", SqlDbType.VarChar)
        scCommand.Parameters.Add("@CreditNote", SqlDbType.VarChar)
        scCommand.Parameters.Add("@CreditReasonID", SqlDbType.Int)
        scCommand.Parameters.Add("@SalesRepID", SqlDbType.Int)
        scCommand.Parameters.Add("@FreightCompanyID", SqlDbType.Int)
        ' SMALLMONEY holds about ±214,748.3647 with four decimal places. A value outside that
        ' range fails when the command executes.
        scCommand.Parameters.Add("@OrderDiscount", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@OrdersLocationID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderPrinted", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderSource", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderTotalInc", SqlDbType.Decimal)
        scCommand.Parameters.Add("@OrderCreditID", SqlDbType.Decimal)
        scCommand.Parameters.Add("@OrderFreshCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderFrozenCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderPalletCount", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderIsFromStore", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderCreatedSource", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderIsSync", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderExportedProDoc", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderExportedDateProDoc", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderExportedSalesForce", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderExportedDateSalesForce", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderFirstPrintedDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@SalesForceOrderSFID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@IsGroupInvoicing", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderMYOBInv", SqlDbType.NVarChar)
        ' This parameter takes a Guid value for a UNIQUEIDENTIFIER column.
        scCommand.Parameters.Add("@OrderRemoteID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@OrderCompanyDiscount", SqlDbType.Decimal)
        scCommand.Parameters.Add("@OrderPrintedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderWeightPicked", SqlDbType.Decimal)
        scCommand.Parameters.Add("@OrderPurchaseOrderNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderConNoteNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPOAUploaded", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderASNUploaded", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderEmailedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderUpdatedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderCurrencyCode", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderExchangeRate", SqlDbType.Decimal)
        scCommand.Parameters.Add("@OrderExchangeRateDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderExchangeRateDealNumber", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderExchangeRateLocked", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderPOReceiveConfirmed", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderProcessed", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderProcessedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderEmailed", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderASNNumber", SqlDbType.VarChar)
        scCommand.Parameters.Add("@IncotermID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderEmailNotified", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderEmailNotifiedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderApplyFreight", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderBuyerCode", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderSupplierCode", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderShipToDCCode", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderVersionNo", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderDeliveryDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderLockMachine", SqlDbType.VarChar)
        scCommand.Parameters.Add("@OrderLockBy", SqlDbType.VarChar)
        scCommand.Parameters.Add("@PaymentTermID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderCreditDays", SqlDbType.VarChar)

        Return scCommand

    End Function

    ''' <summary>
    ''' Creates a command to delete an existing SmsOrder object from the server.
    ''' </summary>
    ''' <param name="scConnection">The connection used.</param>
    ''' <param name="stTransaction">The transaction used.</param>
    ''' <returns>The delete command.</returns>
    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        ' One call removes at most one order per OrderID value. A missing OrderID affects zero
        ' rows and raises no error.
        Dim scCommand As New SqlCommand("DELETE FROM [Orders]
WHERE [OrderID] = @OrderID", scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        ' The caller sets this parameter's value before each execution, so one command can be
        ' reused for several deletes within the transaction.
        scCommand.Parameters.Add("@OrderID", SqlDbType.Int)

        Return scCommand

    End Function

    ''' <summary>
    ''' Creates a command to bulk merge SmsOrder data into the database.
    ''' </summary>
    ''' <param name="blnInsert">Flag indicating whether to insert new records.</param>
    ''' <param name="blnUpdate">Flag indicating whether to update existing records.</param>
    ''' <param name="blnDelete">Flag indicating whether to delete old records.</param>
    ''' <param name="astrPartitionFields">List of fields used to partition data to sync.</param>
    ''' <param name="scConnection">The connection used.</param>
    ''' <param name="stTransaction">The transaction used.</param>
    ''' <returns>The bulk merge command.</returns>
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        ' The MERGE writes its results into @Output, and the SELECT at the end returns them. Each
        ' output row pairs an OrderID with the action taken and the [__RecordIndex__] of the
        ' source row, so the caller can map results back to the batch. #Source must already exist
        ' on this same connection. It needs every column named below, plus [__RecordIndex__] and
        ' the modified flag column. The ON clause treats two NULL OrderIDs as equal, so a source
        ' row with a NULL key matches every target row whose OrderID is NULL.
        Dim strSQL As String = "DECLARE @Output TABLE([OrderID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);
MERGE INTO [Orders] AS d
USING [#Source] AS s
ON (((d.[OrderID] IS NOT NULL AND s.[OrderID] IS NOT NULL AND d.[OrderID] = s.[OrderID]) OR (d.[OrderID] IS NULL AND s.[OrderID] IS NULL)))
"

        ' Partition fields extend the ON condition, so a row matches only when both its key and
        ' every partition column agree. For example, {"CompanyID", "OrdersLocationID"} appends
        ' "AND (d.[CompanyID] = s.[CompanyID]) AND (d.[OrdersLocationID] = s.[OrdersLocationID])".
        ' A NULL or empty array adds nothing.
        If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
            strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")
"
        End If

        ' At least one of blnInsert, blnUpdate and blnDelete must be True. If all are False, the
        ' MERGE has no WHEN clause and SQL Server rejects the statement.
        If blnInsert Then
            strSQL &= "WHEN NOT MATCHED BY TARGET
"

            ' OrderID is left out of the insert column list, so the stored key is whatever the
            ' table supplies. The OUTPUT clause is how the caller learns it.
            strSQL &= "    THEN INSERT ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderAccountID], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrdersLocationID], [OrderPrinted], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderCreatedSource], [OrderIsSync], [OrderExportedProDoc], [OrderExportedDateProDoc], [OrderExportedSalesForce], [OrderExportedDateSalesForce], [OrderFirstPrintedDateTime], [SalesForceOrderSFID], [IsGroupInvoicing], [OrderMYOBInv], [OrderRemoteID], [OrderCompanyDiscount], [OrderPrintedDate], [OrderWeightPicked], [OrderPurchaseOrderNo], [OrderConNoteNo], [OrderPOAUploaded], [OrderASNUploaded], [OrderEmailedDate], [OrderUpdatedDate], [OrderCurrencyCode], [OrderExchangeRate], [OrderExchangeRateDate], [OrderExchangeRateDealNumber], [OrderExchangeRateLocked], [OrderPOReceiveConfirmed], [OrderProcessed], [OrderProcessedDate], [OrderEmailed], [OrderASNNumber], [IncotermID], [OrderEmailNotified], [OrderEmailNotifiedDate], [OrderApplyFreight], [OrderBuyerCode], [OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo], [OrderDeliveryDate], [OrderLockMachine], [OrderLockBy], [PaymentTermID], [OrderCreditDays])
"
            strSQL &= "    VALUES (s.[EmployeeID], s.[OrderedDate], s.[OrderInstructions], s.[OrderPackaged], s.[OrderPickup], s.[OrderCheckoutDate], s.[OrderInactive], s.[OrderNo], s.[OrderHalfPackaged], s.[CompanyID], s.[OrderNote], s.[OrderDelivery], s.[OrderAccountID], s.[OrderReady], s.[OrderExported], s.[OrderHookCount], s.[OrderCartonCount], s.[OrderSlip], s.[OrderLockDateTime], s.[OrderLocked], s.[OrderUploaded], s.[OrderUpdatePackedDate], s.[OrderItemsOrdered], s.[OrderItemsPicked], s.[OrderTotal], s.[CreditInvoiceNum], s.[CreditNote], s.[CreditReasonID], s.[SalesRepID], s.[FreightCompanyID], s.[OrderDiscount], s.[OrdersLocationID], s.[OrderPrinted], s.[OrderExportedDate], s.[OrderSource], s.[OrderTotalInc], s.[OrderCreditID], s.[OrderFreshCarton], s.[OrderFrozenCarton], s.[OrderPalletCount], s.[OrderIsFromStore], s.[OrderCreatedSource], s.[OrderIsSync], s.[OrderExportedProDoc], s.[OrderExportedDateProDoc], s.[OrderExportedSalesForce], s.[OrderExportedDateSalesForce], s.[OrderFirstPrintedDateTime], s.[SalesForceOrderSFID], s.[IsGroupInvoicing], s.[OrderMYOBInv], s.[OrderRemoteID], s.[OrderCompanyDiscount], s.[OrderPrintedDate], s.[OrderWeightPicked], s.[OrderPurchaseOrderNo], s.[OrderConNoteNo], s.[OrderPOAUploaded], s.[OrderASNUploaded], s.[OrderEmailedDate], s.[OrderUpdatedDate], s.[OrderCurrencyCode], s.[OrderExchangeRate], s.[OrderExchangeRateDate], s.[OrderExchangeRateDealNumber], s.[OrderExchangeRateLocked], s.[OrderPOReceiveConfirmed], s.[OrderProcessed], s.[OrderProcessedDate], s.[OrderEmailed], s.[OrderASNNumber], s.[IncotermID], s.[OrderEmailNotified], s.[OrderEmailNotifiedDate], s.[OrderApplyFreight], s.[OrderBuyerCode], s.[OrderSupplierCode], s.[OrderShipToDCCode], s.[OrderVersionNo], s.[OrderDeliveryDate], s.[OrderLockMachine], s.[OrderLockBy], s.[PaymentTermID], s.[OrderCreditDays])
"
        End If

        If blnDelete Then
            ' This check mirrors the one on the ON clause, so the delete limit and the match
            ' condition use the same partition fields.
            If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
                ' Without partition fields, every Orders row with no matching #Source row is
                ' deleted. With them, deletion is limited to rows whose partition columns equal a
                ' parameter named "@" plus the field name. This function adds none of those
                ' parameters, so the caller must add one per field before executing. For example,
                ' fields {"CompanyID"} give "AND (d.[CompanyID] = @CompanyID)", which needs
                ' @CompanyID.
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")
"
            Else
                strSQL &= "WHEN NOT MATCHED BY SOURCE
"
            End If

            strSQL &= "    THEN DELETE
"
        End If

        If blnUpdate Then
            ' Matched rows are updated only when the flag column is 1. Rows with any other value,
            ' including NULL, stay unchanged even though they match. The flag name is written
            ' without an alias, so it must resolve to a single column in the statement.
            strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1
"
            ' This SET list, the INSERT column list and the VALUES list must name the same columns
            ' in the same order. When a column is added to Orders, all three lists need it.
            strSQL &= "    THEN UPDATE SET d.[EmployeeID] = s.[EmployeeID], d.[OrderedDate] = s.[OrderedDate], d.[OrderInstructions] = s.[OrderInstructions], d.[OrderPackaged] = s.[OrderPackaged], d.[OrderPickup] = s.[OrderPickup], d.[OrderCheckoutDate] = s.[OrderCheckoutDate], d.[OrderInactive] = s.[OrderInactive], d.[OrderNo] = s.[OrderNo], d.[OrderHalfPackaged] = s.[OrderHalfPackaged], d.[CompanyID] = s.[CompanyID], d.[OrderNote] = s.[OrderNote], d.[OrderDelivery] = s.[OrderDelivery], d.[OrderAccountID] = s.[OrderAccountID], d.[OrderReady] = s.[OrderReady], d.[OrderExported] = s.[OrderExported], d.[OrderHookCount] = s.[OrderHookCount], d.[OrderCartonCount] = s.[OrderCartonCount], d.[OrderSlip] = s.[OrderSlip], d.[OrderLockDateTime] = s.[OrderLockDateTime], d.[OrderLocked] = s.[OrderLocked], d.[OrderUploaded] = s.[OrderUploaded], d.[OrderUpdatePackedDate] = s.[OrderUpdatePackedDate], d.[OrderItemsOrdered] = s.[OrderItemsOrdered], d.[OrderItemsPicked] = s.[OrderItemsPicked], d.[OrderTotal] = s.[OrderTotal], d.[CreditInvoiceNum] = s.[CreditInvoiceNum], d.[CreditNote] = s.[CreditNote], d.[CreditReasonID] = s.[CreditReasonID], d.[SalesRepID] = s.[SalesRepID], d.[FreightCompanyID] = s.[FreightCompanyID], d.[OrderDiscount] = s.[OrderDiscount], d.[OrdersLocationID] = s.[OrdersLocationID], d.[OrderPrinted] = s.[OrderPrinted], d.[OrderExportedDate] = s.[OrderExportedDate], d.[OrderSource] = s.[OrderSource], d.[OrderTotalInc] = s.[OrderTotalInc], d.[OrderCreditID] = s.[OrderCreditID], d.[OrderFreshCarton] = s.[OrderFreshCarton], d.[OrderFrozenCarton] = s.[OrderFrozenCarton], d.[OrderPalletCount] = s.[OrderPalletCount], d.[OrderIsFromStore] = s.[OrderIsFromStore], d.[OrderCreatedSource] = s.[OrderCreatedSource], d.[OrderIsSync] = s.[OrderIsSync], d.[OrderExportedProDoc] = s.[OrderExportedProDoc], d.[OrderExportedDateProDoc] = s.[OrderExportedDateProDoc], d.[OrderExportedSalesForce] = s.[OrderExportedSalesForce], d.[OrderExportedDateSalesForce] = s.[OrderExportedDateSalesForce], d.[OrderFirstPrintedDateTime] = s.[OrderFirstPrintedDateTime], d.[SalesForceOrderSFID] = s.[SalesForceOrderSFID], d.[IsGroupInvoicing] = s.[IsGroupInvoicing], d.[OrderMYOBInv] = s.[OrderMYOBInv], d.[OrderRemoteID] = s.[OrderRemoteID], d.[OrderCompanyDiscount] = s.[OrderCompanyDiscount], d.[OrderPrintedDate] = s.[OrderPrintedDate], d.[OrderWeightPicked] = s.[OrderWeightPicked], d.[OrderPurchaseOrderNo] = s.[OrderPurchaseOrderNo], d.[OrderConNoteNo] = s.[OrderConNoteNo], d.[OrderPOAUploaded] = s.[OrderPOAUploaded], d.[OrderASNUploaded] = s.[OrderASNUploaded], d.[OrderEmailedDate] = s.[OrderEmailedDate], d.[OrderUpdatedDate] = s.[OrderUpdatedDate], d.[OrderCurrencyCode] = s.[OrderCurrencyCode], d.[OrderExchangeRate] = s.[OrderExchangeRate], d.[OrderExchangeRateDate] = s.[OrderExchangeRateDate], d.[OrderExchangeRateDealNumber] = s.[OrderExchangeRateDealNumber], d.[OrderExchangeRateLocked] = s.[OrderExchangeRateLocked], d.[OrderPOReceiveConfirmed] = s.[OrderPOReceiveConfirmed], d.[OrderProcessed] = s.[OrderProcessed], d.[OrderProcessedDate] = s.[OrderProcessedDate], d.[OrderEmailed] = s.[OrderEmailed], d.[OrderASNNumber] = s.[OrderASNNumber], d.[IncotermID] = s.[IncotermID], d.[OrderEmailNotified] = s.[OrderEmailNotified], d.[OrderEmailNotifiedDate] = s.[OrderEmailNotifiedDate], d.[OrderApplyFreight] = s.[OrderApplyFreight], d.[OrderBuyerCode] = s.[OrderBuyerCode], d.[OrderSupplierCode] = s.[OrderSupplierCode], d.[OrderShipToDCCode] = s.[OrderShipToDCCode], d.[OrderVersionNo] = s.[OrderVersionNo], d.[OrderDeliveryDate] = s.[OrderDeliveryDate], d.[OrderLockMachine] = s.[OrderLockMachine], d.[OrderLockBy] = s.[OrderLockBy], d.[PaymentTermID] = s.[PaymentTermID], d.[OrderCreditDays] = s.[OrderCreditDays]
"
        End If

        ' INSERTED.[OrderID] is NULL on DELETE rows. s.[__RecordIndex__] is NULL on rows deleted
        ' as NOT MATCHED BY SOURCE, because no source row exists for them. $action yields INSERT,
        ' UPDATE or DELETE. The @Output column sizes must fit these values.
        strSQL &= "OUTPUT INSERTED.[OrderID], $action, s.[__RecordIndex__] INTO @Output;
"
        ' OUTPUT goes INTO a table variable and is selected afterwards because SQL Server rejects
        ' an OUTPUT clause without INTO when the target table has enabled triggers.
        strSQL &= "SELECT * FROM @Output"

        ' The command has no parameters yet. Any @-prefixed partition parameters used by the
        ' delete clause must be added by the caller.
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        Return scCommand

    End Function

    ''' <summary>
    ''' Creates a command to bulk delete data from a list of SmsOrder objects stored in a source table.
    ''' </summary>
    ''' <param name="scConnection">The connection used.</param>
    ''' <param name="stTransaction">The transaction used.</param>
    ''' <returns>The bulk delete command.</returns>
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        ' Every Orders row that matches a #Source row by OrderID is deleted. NULL keys match each
        ' other, as in the merge. No partition limit applies here. #Source must exist on this
        ' connection.
        Dim strSQL As String = "DELETE d
FROM [Orders] d
INNER JOIN [#Source] s ON (((d.[OrderID] IS NOT NULL AND s.[OrderID] IS NOT NULL AND d.[OrderID] = s.[OrderID]) OR (d.[OrderID] IS NULL AND s.[OrderID] IS NULL)))"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        Return scCommand

    End Function

#End Region

#Region " Helpers "

    ''' <summary>
    ''' Doubling "]" keeps a name inside one bracketed identifier. For example, "Order]Note" becomes
    ''' "[Order]]Note]". A Nothing name throws a NullReferenceException.
    ''' </summary>
    Private Shared Function EscapeSqlName(ByVal strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

#End Region

    ''' <summary>
    ''' Represents ordinal positions of properties in the data stream.
    ''' </summary>
    ''' <remarks>Index by FieldXXX constants.</remarks>
    Partial Public NotInheritable Class Ordinals

        ''' <summary>
        ''' Each field holds the column position of one property in the data stream. All fields
        ''' start at 0 until assigned, so an unset field reads column 0. Add a field here whenever a
        ''' column joins the SQL lists above.
        ''' </summary>
        Public FieldOrderID As Integer
        Public FieldEmployeeID As Integer
        Public FieldOrderedDate As Integer
        Public FieldOrderInstructions As Integer
        Public FieldOrderPackaged As Integer
        Public FieldOrderPickup As Integer
        Public FieldOrderCheckoutDate As Integer
        Public FieldOrderInactive As Integer
        Public FieldOrderNo As Integer
        Public FieldOrderHalfPackaged As Integer
        Public FieldCompanyID As Integer
        Public FieldOrderNote As Integer
        Public FieldOrderDelivery As Integer
        Public FieldOrderAccountID As Integer
        Public FieldOrderReady As Integer
        Public FieldOrderExported As Integer
        Public FieldOrderHookCount As Integer
        Public FieldOrderCartonCount As Integer
        Public FieldOrderSlip As Integer
        Public FieldOrderLockDateTime As Integer
        Public FieldOrderLocked As Integer
        Public FieldOrderUploaded As Integer
        Public FieldOrderUpdatePackedDate As Integer
        Public FieldOrderItemsOrdered As Integer
        Public FieldOrderItemsPicked As Integer
        Public FieldOrderTotal As Integer
        Public FieldCreditInvoiceNum As Integer
        Public FieldCreditNote As Integer
        Public FieldCreditReasonID As Integer
        Public FieldSalesRepID As Integer
        Public FieldFreightCompanyID As Integer
        Public FieldOrderDiscount As Integer
        Public FieldOrdersLocationID As Integer
        Public FieldOrderPrinted As Integer
        Public FieldOrderExportedDate As Integer
        Public FieldOrderSource As Integer
        Public FieldOrderTotalInc As Integer
        Public FieldOrderCreditID As Integer
        Public FieldOrderFreshCarton As Integer
        Public FieldOrderFrozenCarton As Integer
        Public FieldOrderPalletCount As Integer
        Public FieldOrderIsFromStore As Integer
        Public FieldOrderCreatedSource As Integer
        Public FieldOrderIsSync As Integer
        Public FieldOrderExportedProDoc As Integer
        Public FieldOrderExportedDateProDoc As Integer
        Public FieldOrderExportedSalesForce As Integer
        Public FieldOrderExportedDateSalesForce As Integer
        Public FieldOrderFirstPrintedDateTime As Integer
        Public FieldSalesForceOrderSFID As Integer
        Public FieldIsGroupInvoicing As Integer
        Public FieldOrderMYOBInv As Integer
        Public FieldOrderRemoteID As Integer
        Public FieldOrderCompanyDiscount As Integer
        Public FieldOrderPrintedDate As Integer
        Public FieldOrderWeightPicked As Integer
        Public FieldOrderPurchaseOrderNo As Integer
        Public FieldOrderConNoteNo As Integer
        Public FieldOrderPOAUploaded As Integer
        Public FieldOrderASNUploaded As Integer
        Public FieldOrderEmailedDate As Integer
        Public FieldOrderUpdatedDate As Integer
        Public FieldOrderCurrencyCode As Integer
        Public FieldOrderExchangeRate As Integer
        Public FieldOrderExchangeRateDate As Integer
        Public FieldOrderExchangeRateDealNumber As Integer
        Public FieldOrderExchangeRateLocked As Integer
        Public FieldOrderPOReceiveConfirmed As Integer
        Public FieldOrderProcessed As Integer
        Public FieldOrderProcessedDate As Integer
        Public FieldOrderEmailed As Integer
        Public FieldOrderASNNumber As Integer
        Public FieldIncotermID As Integer
        Public FieldOrderEmailNotified As Integer
        Public FieldOrderEmailNotifiedDate As Integer
        Public FieldOrderApplyFreight As Integer
        Public FieldOrderBuyerCode As Integer
        Public FieldOrderSupplierCode As Integer
        Public FieldOrderShipToDCCode As Integer
        Public FieldOrderVersionNo As Integer
        Public FieldOrderDeliveryDate As Integer
        Public FieldOrderLockMachine As Integer
        Public FieldOrderLockBy As Integer
        Public FieldPaymentTermID As Integer
        Public FieldOrderCreditDays As Integer

    End Class

End Class
