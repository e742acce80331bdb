Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class SmsOrder
  Implements INotifyPropertyChanged

#Region "Methods"

  ''' <summary>
  ''' Writes each field by position, so the order must match the columns of the merge temp table. A
  ''' field with no value is written as DBNull. Column 85 carries the dirty flag.
  ''' </summary>
  Protected Sub SetRowMerge(drRow As DataRow)
    drRow(0) = m_intOrderID
    drRow(1) = m_intEmployeeID
    drRow(2) = m_dOrderedDate
    drRow(3) = m_strOrderInstructions
    drRow(4) = m_blnOrderPackaged
    drRow(5) = m_blnOrderPickup
    drRow(6) = m_dOrderCheckoutDate
    drRow(7) = m_blnOrderInactive
    drRow(8) = m_strOrderNo
    drRow(9) = m_blnOrderHalfPackaged
    drRow(10) = If(m_intCompanyID.HasValue, m_intCompanyID.Value, DBNull.Value)
    drRow(11) = m_strOrderNote
    drRow(12) = m_blnOrderDelivery
    drRow(13) = If(m_strOrderAccountID Is Nothing, DBNull.Value, m_strOrderAccountID)
    drRow(14) = If(m_blnOrderReady.HasValue, m_blnOrderReady.Value, DBNull.Value)
    drRow(15) = If(m_blnOrderExported.HasValue, m_blnOrderExported.Value, DBNull.Value)
    drRow(16) = If(m_intOrderHookCount.HasValue, m_intOrderHookCount.Value, DBNull.Value)
    drRow(17) = If(m_intOrderCartonCount.HasValue, m_intOrderCartonCount.Value, DBNull.Value)
    drRow(18) = If(m_blnOrderSlip.HasValue, m_blnOrderSlip.Value, DBNull.Value)
    drRow(19) = If(m_dOrderLockDateTime.HasValue, m_dOrderLockDateTime.Value, DBNull.Value)
    drRow(20) = If(m_blnOrderLocked.HasValue, m_blnOrderLocked.Value, DBNull.Value)
    drRow(21) = If(m_blnOrderUploaded.HasValue, m_blnOrderUploaded.Value, DBNull.Value)
    drRow(22) = If(m_dOrderUpdatePackedDate.HasValue, m_dOrderUpdatePackedDate.Value, DBNull.Value)
    drRow(23) = If(m_decOrderItemsOrdered.HasValue, m_decOrderItemsOrdered.Value, DBNull.Value)
    drRow(24) = If(m_decOrderItemsPicked.HasValue, m_decOrderItemsPicked.Value, DBNull.Value)
    drRow(25) = If(m_decOrderTotal.HasValue, m_decOrderTotal.Value, DBNull.Value)
    drRow(26) = If(m_strCreditInvoiceNum Is Nothing, DBNull.Value, m_strCreditInvoiceNum)
    drRow(27) = If(m_strCreditNote Is Nothing, DBNull.Value, m_strCreditNote)
    drRow(28) = If(m_intCreditReasonID.HasValue, m_intCreditReasonID.Value, DBNull.Value)
    drRow(29) = If(m_intSalesRepID.HasValue, m_intSalesRepID.Value, DBNull.Value)
    drRow(30) = If(m_intFreightCompanyID.HasValue, m_intFreightCompanyID.Value, DBNull.Value)
    drRow(31) = If(m_decOrderDiscount.HasValue, m_decOrderDiscount.Value, DBNull.Value)
    drRow(32) = If(m_intOrdersLocationID.HasValue, m_intOrdersLocationID.Value, DBNull.Value)
    drRow(33) = If(m_blnOrderPrinted.HasValue, m_blnOrderPrinted.Value, DBNull.Value)
    drRow(34) = If(m_dOrderExportedDate.HasValue, m_dOrderExportedDate.Value, DBNull.Value)
    drRow(35) = If(m_strOrderSource Is Nothing, DBNull.Value, m_strOrderSource)
    drRow(36) = If(m_decOrderTotalInc.HasValue, m_decOrderTotalInc.Value, DBNull.Value)
    drRow(37) = If(m_decOrderCreditID.HasValue, m_decOrderCreditID.Value, DBNull.Value)
    drRow(38) = If(m_intOrderFreshCarton.HasValue, m_intOrderFreshCarton.Value, DBNull.Value)
    drRow(39) = If(m_intOrderFrozenCarton.HasValue, m_intOrderFrozenCarton.Value, DBNull.Value)
    drRow(40) = If(m_intOrderPalletCount.HasValue, m_intOrderPalletCount.Value, DBNull.Value)
    drRow(41) = If(m_blnOrderIsFromStore.HasValue, m_blnOrderIsFromStore.Value, DBNull.Value)
    drRow(42) = If(m_strOrderCreatedSource Is Nothing, DBNull.Value, m_strOrderCreatedSource)
    drRow(43) = If(m_blnOrderIsSync.HasValue, m_blnOrderIsSync.Value, DBNull.Value)
    drRow(44) = If(m_blnOrderExportedProDoc.HasValue, m_blnOrderExportedProDoc.Value, DBNull.Value)
    drRow(45) = If(m_dOrderExportedDateProDoc.HasValue, m_dOrderExportedDateProDoc.Value, DBNull.Value)
    drRow(46) = If(m_blnOrderExportedSalesForce.HasValue, m_blnOrderExportedSalesForce.Value, DBNull.Value)
    drRow(47) = If(m_dOrderExportedDateSalesForce.HasValue, m_dOrderExportedDateSalesForce.Value, DBNull.Value)
    drRow(48) = If(m_dOrderFirstPrintedDateTime.HasValue, m_dOrderFirstPrintedDateTime.Value, DBNull.Value)
    drRow(49) = If(m_strSalesForceOrderSFID Is Nothing, DBNull.Value, m_strSalesForceOrderSFID)
    drRow(50) = If(m_blnIsGroupInvoicing.HasValue, m_blnIsGroupInvoicing.Value, DBNull.Value)
    drRow(51) = If(m_strOrderMYOBInv Is Nothing, DBNull.Value, m_strOrderMYOBInv)
    drRow(52) = If(m_gOrderRemoteID.HasValue, m_gOrderRemoteID.Value, DBNull.Value)
    drRow(53) = If(m_decOrderCompanyDiscount.HasValue, m_decOrderCompanyDiscount.Value, DBNull.Value)
    drRow(54) = If(m_dOrderPrintedDate.HasValue, m_dOrderPrintedDate.Value, DBNull.Value)
    drRow(55) = If(m_decOrderWeightPicked.HasValue, m_decOrderWeightPicked.Value, DBNull.Value)
    drRow(56) = If(m_strOrderPurchaseOrderNo Is Nothing, DBNull.Value, m_strOrderPurchaseOrderNo)
    drRow(57) = If(m_strOrderConNoteNo Is Nothing, DBNull.Value, m_strOrderConNoteNo)
    drRow(58) = If(m_blnOrderPOAUploaded.HasValue, m_blnOrderPOAUploaded.Value, DBNull.Value)
    drRow(59) = If(m_blnOrderASNUploaded.HasValue, m_blnOrderASNUploaded.Value, DBNull.Value)
    drRow(60) = If(m_dOrderEmailedDate.HasValue, m_dOrderEmailedDate.Value, DBNull.Value)
    drRow(61) = If(m_dOrderUpdatedDate.HasValue, m_dOrderUpdatedDate.Value, DBNull.Value)
    drRow(62) = If(m_strOrderCurrencyCode Is Nothing, DBNull.Value, m_strOrderCurrencyCode)
    drRow(63) = If(m_decOrderExchangeRate.HasValue, m_decOrderExchangeRate.Value, DBNull.Value)
    drRow(64) = If(m_dOrderExchangeRateDate.HasValue, m_dOrderExchangeRateDate.Value, DBNull.Value)
    drRow(65) = If(m_strOrderExchangeRateDealNumber Is Nothing, DBNull.Value, m_strOrderExchangeRateDealNumber)
    drRow(66) = If(m_blnOrderExchangeRateLocked.HasValue, m_blnOrderExchangeRateLocked.Value, DBNull.Value)
    drRow(67) = If(m_blnOrderPOReceiveConfirmed.HasValue, m_blnOrderPOReceiveConfirmed.Value, DBNull.Value)
    drRow(68) = If(m_blnOrderProcessed.HasValue, m_blnOrderProcessed.Value, DBNull.Value)
    drRow(69) = If(m_dOrderProcessedDate.HasValue, m_dOrderProcessedDate.Value, DBNull.Value)
    drRow(70) = If(m_blnOrderEmailed.HasValue, m_blnOrderEmailed.Value, DBNull.Value)
    drRow(71) = If(m_strOrderASNNumber Is Nothing, DBNull.Value, m_strOrderASNNumber)
    drRow(72) = If(m_intIncotermID.HasValue, m_intIncotermID.Value, DBNull.Value)
    drRow(73) = If(m_blnOrderEmailNotified.HasValue, m_blnOrderEmailNotified.Value, DBNull.Value)
    drRow(74) = If(m_dOrderEmailNotifiedDate.HasValue, m_dOrderEmailNotifiedDate.Value, DBNull.Value)
    drRow(75) = If(m_blnOrderApplyFreight.HasValue, m_blnOrderApplyFreight.Value, DBNull.Value)
    drRow(76) = If(m_strOrderBuyerCode Is Nothing, DBNull.Value, m_strOrderBuyerCode)
    drRow(77) = If(m_strOrderSupplierCode Is Nothing, DBNull.Value, m_strOrderSupplierCode)
    drRow(78) = If(m_strOrderShipToDCCode Is Nothing, DBNull.Value, m_strOrderShipToDCCode)
    drRow(79) = If(m_strOrderVersionNo Is Nothing, DBNull.Value, m_strOrderVersionNo)
    drRow(80) = If(m_dOrderDeliveryDate.HasValue, m_dOrderDeliveryDate.Value, DBNull.Value)
    drRow(81) = If(m_strOrderLockMachine Is Nothing, DBNull.Value, m_strOrderLockMachine)
    drRow(82) = If(m_strOrderLockBy Is Nothing, DBNull.Value, m_strOrderLockBy)
    drRow(83) = If(m_intPaymentTermID.HasValue, m_intPaymentTermID.Value, DBNull.Value)
    drRow(84) = If(m_strOrderCreditDays Is Nothing, DBNull.Value, m_strOrderCreditDays)
    drRow(85) = m_blnIsDirty
  End Sub

  Protected Sub SetRowDelete(drRow As DataRow)
    drRow(0) = m_intOrderID
  End Sub

  Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
    Using cmCommand As SqlCommand = CreateCount(scConnection:=scConnection, stTransaction:=stTransaction)
      ' The scalar from the count command is converted with CInt.
      Return CInt(LoadFromScalar(cmCommand))
    End Using
  End Function


  Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of SmsOrder)
    Using cmCommand As SqlCommand = CreateSelect(scConnection:=scConnection, stTransaction:=stTransaction)
      Return LoadFromCommandList(cmCommand)
    End Using
  End Function

  Public Shared Function LoadByID(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As SmsOrder
    ' The ID is passed as an Int parameter rather than built into the filter text.
    Using cmCommand As SqlCommand = CreateSelect(New String() {"[OrderID] = @OrderID"},
                                                 New SqlParameter() {CreateParam("@OrderID", SqlDbType.Int, intOrderID)},
                                                 scConnection:=scConnection, stTransaction:=stTransaction)
      Return LoadFromCommand(cmCommand)
    End Using
  End Function

  Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
    ' The insert's scalar result becomes the new OrderID. Flags are cleared only after the command
    ' returns, so a failed insert or update leaves the record new or dirty. A record that is
    ' neither does nothing.
    If m_blnIsNew Then
      Using cmCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(cmCommand)
        Me.OrderID = CInt(cmCommand.ExecuteScalar())
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using cmCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(cmCommand)
        cmCommand.ExecuteNonQuery()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If
  End Sub

  Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
    ' A record that was never saved has no row, so nothing is sent for it. The flags are not
    ' changed after a delete.
    If Not m_blnIsNew Then
      Using dmCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(dmCommand)
        dmCommand.ExecuteNonQuery()
      End Using
    End If
  End Sub

  Public Shared Function Save(lstRecords As List(Of SmsOrder),
                              scConnection As SqlConnection,
                              Optional stTransaction As SqlTransaction = Nothing) As Changes
    Dim llDirtyItems As New LinkedList(Of SmsOrder)
    For Each rcTemp As SmsOrder In lstRecords
      If rcTemp.m_blnIsNew OrElse rcTemp.m_blnIsDirty Then
        llDirtyItems.AddLast(rcTemp)
      End If
    Next

    ' Only new or changed records are sent. Delete is off, so rows missing from lstRecords stay in
    ' the table. With nothing dirty, the temp table is still created, merged and dropped.
    Return BulkMerge(llDirtyItems.ToArray, True, True, False, scConnection, stTransaction)
  End Function

  Public Shared Function Sync(lstRecords As List(Of SmsOrder),
                              scConnection As SqlConnection,
                              Optional stTransaction As SqlTransaction = Nothing) As Changes
    ' Unlike Save, every record is sent and the delete flag is True.
    Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
  End Function

  Public Shared Function Delete(lstRecords As List(Of SmsOrder),
                                scConnection As SqlConnection,
                                Optional stTransaction As SqlTransaction = Nothing) As Integer
    Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Creates the temp table, uploads the records, runs the merge, then drops the table. All of this
  ''' must use the same open connection, because a # temp table exists only in the session that
  ''' created it.
  ''' </summary>
  Private Shared Function BulkMerge(atRecords() As SmsOrder,
                                    blnInsert As Boolean,
                                    blnUpdate As Boolean,
                                    blnDelete As Boolean,
                                    scConnection As SqlConnection,
                                    stTransaction As SqlTransaction) As Changes
    'create the source Temp table
    CreateMergeSourceTempTable(scConnection, stTransaction)
    Dim chResult As Changes
    Try
      'bulk copy all the data into the source (temp) table
      UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

      'now create and execute the merge command
      Using cmBulkMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, scConnection:=scConnection, stTransaction:=stTransaction)

        'execute the merge and process the results
        chResult = ProcessMerge(atRecords, cmBulkMerge, scConnection, stTransaction)

      End Using


    Finally
      ' The temp table is dropped even when the upload or merge throws, so the session does not
      ' keep it.
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    'set the state of the objects
    For Each rcTemp As SmsOrder In atRecords
      rcTemp.m_blnIsNew = False
      rcTemp.m_blnIsDirty = False
    Next

    Return chResult
  End Function

  ''' <summary>
  ''' Uploads only the OrderID of each record into #Source, then deletes the matching rows. The
  ''' return value is the row count reported by the delete command.
  ''' </summary>
  Private Shared Function BulkDelete(atRecords() As SmsOrder,
                                     scConnection As SqlConnection,
                                     stTransaction As SqlTransaction) As Integer
    Dim drRow As DataRow
    Dim intAffected As Integer

    'create the source Temp table
    CreateDeleteSourceTempTable(scConnection, stTransaction)
    Try
      ''upload all records to be deleted into the source temp table
      Using dtDeletes As DataTable = CreateBulkDeleteTable()
        For Each rcTemp As SmsOrder In atRecords
          drRow = dtDeletes.NewRow
          rcTemp.SetRowDelete(drRow)
          dtDeletes.Rows.Add(drRow)
        Next
        'bulk copy all the data into the source (temp) table
        Using cMerge As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          cMerge.DestinationTableName = "#Source"

          'set the column mappings
          For Each dcColumn As DataColumn In dtDeletes.Columns
            cMerge.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
          Next

          'do the insert
          cMerge.WriteToServer(dtDeletes)
        End Using
      End Using

      'now create and execute the delete command
      Using cmBulkDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        'execute the delete and get the number of affected rows
        intAffected = cmBulkDelete.ExecuteNonQuery()
      End Using

    Finally
      ' Dropped whether or not the upload or delete succeeds.
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    Return intAffected
  End Function

  ''' <summary>
  ''' Reads one result row per merged row and tallies the inserts, updates and deletes. For example,
  ''' two new records and one changed record give Changes(2, 1, 0).
  ''' </summary>
  Private Shared Function ProcessMerge(atRecords() As SmsOrder,
                                       scMerge As SqlCommand,
                                       scConnection As SqlConnection,
                                       stTransaction As SqlTransaction) As Changes
    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer

    'execute the merge command
    Using drResults As SqlDataReader = scMerge.ExecuteReader
      With drResults
        'steps through the statistics table
        Try
          Do While .Read
            'set the new ID into the record
            If Not .IsDBNull(2) Then atRecords(CInt(.Item(2))).OrderID = CInt(.Item(0))

            'get the merge action performed
            Select Case CStr(.Item(1)).ToLower
              Case "insert" : intInserted += 1
              Case "update" : intUpdated += 1
              Case "delete" : intDeleted += 1
            End Select
          Loop
        Finally
          ' Closes the reader before the command is disposed, even if reading a row fails.
          .Close()
        End Try
      End With
    End Using

    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

#End Region

End Class
