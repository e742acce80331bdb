Partial Public Class SmsOrder
    Implements System.ComponentModel.INotifyPropertyChanged

	''' <summary>
	''' Fills the update command's 85 parameters by position, 0 through 84. The command must already
	''' hold at least that many parameters, in exactly this order. A missing index throws, and a
	''' reordered list writes values into the wrong columns without any error.
	''' </summary>
	Protected Sub SetParamsUpdate(ByVal scCommand As System.Data.SqlClient.SqlCommand)
        ' The order key goes at index 0, the same index SetParamsDelete uses for its single key
        ' parameter.
        scCommand.Parameters(0).Value = m_intOrderID
        scCommand.Parameters(1).Value = m_intEmployeeID
        ' The ordered and checkout dates are plain Date values and are always sent. One that was
        ' never assigned holds Date.MinValue, which is below the range of SQL Server's datetime
        ' type.
        scCommand.Parameters(2).Value = m_dOrderedDate
        ' Instructions, order number and note are assigned without the DBNull mapping used for the
        ' later strings, so each is expected to hold a string when this runs.
        scCommand.Parameters(3).Value = m_strOrderInstructions
        ' These flags are plain Booleans, so they are never sent as NULL, and an unset flag is
        ' written as False.
        scCommand.Parameters(4).Value = m_blnOrderPackaged
        scCommand.Parameters(5).Value = m_blnOrderPickup
        scCommand.Parameters(6).Value = m_dOrderCheckoutDate
        scCommand.Parameters(7).Value = m_blnOrderInactive
        scCommand.Parameters(8).Value = m_strOrderNo
        scCommand.Parameters(9).Value = m_blnOrderHalfPackaged
        ' ADO.NET treats a parameter whose Value is Nothing as not supplied, not as SQL NULL, so
        ' empty nullables are mapped to DBNull.Value. The cast to Object gives If() a common type
        ' and boxes the inner value. For example, a company ID of 42 is sent as a boxed Integer
        ' 42, and an empty one is sent as DBNull.
        scCommand.Parameters(10).Value = If(m_intCompanyID.HasValue, CType(m_intCompanyID, Object), DBNull.Value)
        scCommand.Parameters(11).Value = m_strOrderNote
        scCommand.Parameters(12).Value = m_blnOrderDelivery
        ' Strings are only checked for Nothing, so an empty string is still sent as an empty
        ' string and never as NULL. For example, "" stays "", while Nothing becomes DBNull.
        scCommand.Parameters(13).Value = If(m_strOrderAccountID Is Nothing, DBNull.Value, CType(m_strOrderAccountID, Object))
        scCommand.Parameters(14).Value = If(m_blnOrderReady.HasValue, CType(m_blnOrderReady, Object), DBNull.Value)
        scCommand.Parameters(15).Value = If(m_blnOrderExported.HasValue, CType(m_blnOrderExported, Object), DBNull.Value)
        scCommand.Parameters(16).Value = If(m_intOrderHookCount.HasValue, CType(m_intOrderHookCount, Object), DBNull.Value)
        scCommand.Parameters(17).Value = If(m_intOrderCartonCount.HasValue, CType(m_intOrderCartonCount, Object), DBNull.Value)
        scCommand.Parameters(18).Value = If(m_blnOrderSlip.HasValue, CType(m_blnOrderSlip, Object), DBNull.Value)
        scCommand.Parameters(19).Value = If(m_dOrderLockDateTime.HasValue, CType(m_dOrderLockDateTime, Object), DBNull.Value)
        scCommand.Parameters(20).Value = If(m_blnOrderLocked.HasValue, CType(m_blnOrderLocked, Object), DBNull.Value)
        scCommand.Parameters(21).Value = If(m_blnOrderUploaded.HasValue, CType(m_blnOrderUploaded, Object), DBNull.Value)
        scCommand.Parameters(22).Value = If(m_dOrderUpdatePackedDate.HasValue, CType(m_dOrderUpdatePackedDate, Object), DBNull.Value)
        scCommand.Parameters(23).Value = If(m_decOrderItemsOrdered.HasValue, CType(m_decOrderItemsOrdered, Object), DBNull.Value)
        scCommand.Parameters(24).Value = If(m_decOrderItemsPicked.HasValue, CType(m_decOrderItemsPicked, Object), DBNull.Value)
        scCommand.Parameters(25).Value = If(m_decOrderTotal.HasValue, CType(m_decOrderTotal, Object), DBNull.Value)
        scCommand.Parameters(26).Value = If(m_strCreditInvoiceNum Is Nothing, DBNull.Value, CType(m_strCreditInvoiceNum, Object))
        scCommand.Parameters(27).Value = If(m_strCreditNote Is Nothing, DBNull.Value, CType(m_strCreditNote, Object))
        scCommand.Parameters(28).Value = If(m_intCreditReasonID.HasValue, CType(m_intCreditReasonID, Object), DBNull.Value)
        scCommand.Parameters(29).Value = If(m_intSalesRepID.HasValue, CType(m_intSalesRepID, Object), DBNull.Value)
        scCommand.Parameters(30).Value = If(m_intFreightCompanyID.HasValue, CType(m_intFreightCompanyID, Object), DBNull.Value)
        scCommand.Parameters(31).Value = If(m_decOrderDiscount.HasValue, CType(m_decOrderDiscount, Object), DBNull.Value)
        scCommand.Parameters(32).Value = If(m_intOrdersLocationID.HasValue, CType(m_intOrdersLocationID, Object), DBNull.Value)
        scCommand.Parameters(33).Value = If(m_blnOrderPrinted.HasValue, CType(m_blnOrderPrinted, Object), DBNull.Value)
        scCommand.Parameters(34).Value = If(m_dOrderExportedDate.HasValue, CType(m_dOrderExportedDate, Object), DBNull.Value)
        scCommand.Parameters(35).Value = If(m_strOrderSource Is Nothing, DBNull.Value, CType(m_strOrderSource, Object))
        scCommand.Parameters(36).Value = If(m_decOrderTotalInc.HasValue, CType(m_decOrderTotalInc, Object), DBNull.Value)
        scCommand.Parameters(37).Value = If(m_decOrderCreditID.HasValue, CType(m_decOrderCreditID, Object), DBNull.Value)
        scCommand.Parameters(38).Value = If(m_intOrderFreshCarton.HasValue, CType(m_intOrderFreshCarton, Object), DBNull.Value)
        scCommand.Parameters(39).Value = If(m_intOrderFrozenCarton.HasValue, CType(m_intOrderFrozenCarton, Object), DBNull.Value)
        scCommand.Parameters(40).Value = If(m_intOrderPalletCount.HasValue, CType(m_intOrderPalletCount, Object), DBNull.Value)
        scCommand.Parameters(41).Value = If(m_blnOrderIsFromStore.HasValue, CType(m_blnOrderIsFromStore, Object), DBNull.Value)
        scCommand.Parameters(42).Value = If(m_strOrderCreatedSource Is Nothing, DBNull.Value, CType(m_strOrderCreatedSource, Object))
        scCommand.Parameters(43).Value = If(m_blnOrderIsSync.HasValue, CType(m_blnOrderIsSync, Object), DBNull.Value)
        scCommand.Parameters(44).Value = If(m_blnOrderExportedProDoc.HasValue, CType(m_blnOrderExportedProDoc, Object), DBNull.Value)
        scCommand.Parameters(45).Value = If(m_dOrderExportedDateProDoc.HasValue, CType(m_dOrderExportedDateProDoc, Object), DBNull.Value)
        scCommand.Parameters(46).Value = If(m_blnOrderExportedSalesForce.HasValue, CType(m_blnOrderExportedSalesForce, Object), DBNull.Value)
        scCommand.Parameters(47).Value = If(m_dOrderExportedDateSalesForce.HasValue, CType(m_dOrderExportedDateSalesForce, Object), DBNull.Value)
        scCommand.Parameters(48).Value = If(m_dOrderFirstPrintedDateTime.HasValue, CType(m_dOrderFirstPrintedDateTime, Object), DBNull.Value)
        scCommand.Parameters(49).Value = If(m_strSalesForceOrderSFID Is Nothing, DBNull.Value, CType(m_strSalesForceOrderSFID, Object))
        scCommand.Parameters(50).Value = If(m_blnIsGroupInvoicing.HasValue, CType(m_blnIsGroupInvoicing, Object), DBNull.Value)
        scCommand.Parameters(51).Value = If(m_strOrderMYOBInv Is Nothing, DBNull.Value, CType(m_strOrderMYOBInv, Object))
        ' When the remote GUID has no value, the column receives NULL, not Guid.Empty.
        scCommand.Parameters(52).Value = If(m_gOrderRemoteID.HasValue, CType(m_gOrderRemoteID, Object), DBNull.Value)
        scCommand.Parameters(53).Value = If(m_decOrderCompanyDiscount.HasValue, CType(m_decOrderCompanyDiscount, Object), DBNull.Value)
        scCommand.Parameters(54).Value = If(m_dOrderPrintedDate.HasValue, CType(m_dOrderPrintedDate, Object), DBNull.Value)
        scCommand.Parameters(55).Value = If(m_decOrderWeightPicked.HasValue, CType(m_decOrderWeightPicked, Object), DBNull.Value)
        scCommand.Parameters(56).Value = If(m_strOrderPurchaseOrderNo Is Nothing, DBNull.Value, CType(m_strOrderPurchaseOrderNo, Object))
        scCommand.Parameters(57).Value = If(m_strOrderConNoteNo Is Nothing, DBNull.Value, CType(m_strOrderConNoteNo, Object))
        scCommand.Parameters(58).Value = If(m_blnOrderPOAUploaded.HasValue, CType(m_blnOrderPOAUploaded, Object), DBNull.Value)
        scCommand.Parameters(59).Value = If(m_blnOrderASNUploaded.HasValue, CType(m_blnOrderASNUploaded, Object), DBNull.Value)
        scCommand.Parameters(60).Value = If(m_dOrderEmailedDate.HasValue, CType(m_dOrderEmailedDate, Object), DBNull.Value)
        scCommand.Parameters(61).Value = If(m_dOrderUpdatedDate.HasValue, CType(m_dOrderUpdatedDate, Object), DBNull.Value)
        scCommand.Parameters(62).Value = If(m_strOrderCurrencyCode Is Nothing, DBNull.Value, CType(m_strOrderCurrencyCode, Object))
        scCommand.Parameters(63).Value = If(m_decOrderExchangeRate.HasValue, CType(m_decOrderExchangeRate, Object), DBNull.Value)
        scCommand.Parameters(64).Value = If(m_dOrderExchangeRateDate.HasValue, CType(m_dOrderExchangeRateDate, Object), DBNull.Value)
        scCommand.Parameters(65).Value = If(m_strOrderExchangeRateDealNumber Is Nothing, DBNull.Value, CType(m_strOrderExchangeRateDealNumber, Object))
        scCommand.Parameters(66).Value = If(m_blnOrderExchangeRateLocked.HasValue, CType(m_blnOrderExchangeRateLocked, Object), DBNull.Value)
        scCommand.Parameters(67).Value = If(m_blnOrderPOReceiveConfirmed.HasValue, CType(m_blnOrderPOReceiveConfirmed, Object), DBNull.Value)
        scCommand.Parameters(68).Value = If(m_blnOrderProcessed.HasValue, CType(m_blnOrderProcessed, Object), DBNull.Value)
        scCommand.Parameters(69).Value = If(m_dOrderProcessedDate.HasValue, CType(m_dOrderProcessedDate, Object), DBNull.Value)
        scCommand.Parameters(70).Value = If(m_blnOrderEmailed.HasValue, CType(m_blnOrderEmailed, Object), DBNull.Value)
        scCommand.Parameters(71).Value = If(m_strOrderASNNumber Is Nothing, DBNull.Value, CType(m_strOrderASNNumber, Object))
        scCommand.Parameters(72).Value = If(m_intIncotermID.HasValue, CType(m_intIncotermID, Object), DBNull.Value)
        scCommand.Parameters(73).Value = If(m_blnOrderEmailNotified.HasValue, CType(m_blnOrderEmailNotified, Object), DBNull.Value)
        scCommand.Parameters(74).Value = If(m_dOrderEmailNotifiedDate.HasValue, CType(m_dOrderEmailNotifiedDate, Object), DBNull.Value)
        scCommand.Parameters(75).Value = If(m_blnOrderApplyFreight.HasValue, CType(m_blnOrderApplyFreight, Object), DBNull.Value)
        scCommand.Parameters(76).Value = If(m_strOrderBuyerCode Is Nothing, DBNull.Value, CType(m_strOrderBuyerCode, Object))
        scCommand.Parameters(77).Value = If(m_strOrderSupplierCode Is Nothing, DBNull.Value, CType(m_strOrderSupplierCode, Object))
        scCommand.Parameters(78).Value = If(m_strOrderShipToDCCode Is Nothing, DBNull.Value, CType(m_strOrderShipToDCCode, Object))
        scCommand.Parameters(79).Value = If(m_strOrderVersionNo Is Nothing, DBNull.Value, CType(m_strOrderVersionNo, Object))
        scCommand.Parameters(80).Value = If(m_dOrderDeliveryDate.HasValue, CType(m_dOrderDeliveryDate, Object), DBNull.Value)
        scCommand.Parameters(81).Value = If(m_strOrderLockMachine Is Nothing, DBNull.Value, CType(m_strOrderLockMachine, Object))
        scCommand.Parameters(82).Value = If(m_strOrderLockBy Is Nothing, DBNull.Value, CType(m_strOrderLockBy, Object))
        scCommand.Parameters(83).Value = If(m_intPaymentTermID.HasValue, CType(m_intPaymentTermID, Object), DBNull.Value)
        ' This is the last index, 84. A new column needs a field and a line here at the same
        ' position it takes in the command's parameter list.
        scCommand.Parameters(84).Value = If(m_strOrderCreditDays Is Nothing, DBNull.Value, CType(m_strOrderCreditDays, Object))
	End Sub
	
	''' <summary>
	''' Delete needs only the key, so the delete command's first parameter must be the order ID. Any
	''' other parameters on the command are left as they are.
	''' </summary>
	Protected Sub SetParamsDelete(ByVal scCommand As System.Data.SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_intOrderID
	End Sub

End Class
