Partial Public Class SmsOrder
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Raising this event with no subscribers does nothing, so a plain instance that is not bound
    ''' to a form needs no handler attached.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region "Members"

#End Region

#Region "Methods"

    ''' <summary>
    ''' The name passed must match the property name exactly, since bound controls look the property
    ''' up by this string. Me is always the sender.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

    ''' <summary>
    ''' Parameters are filled by position, not by name, so the command must already contain at least
    ''' 84 parameters (indexes 0 to 83) in exactly this order. A command with only 83 fails at index
    ''' 83. Adding, removing or reordering a field means shifting every index after it to match the
    ''' insert statement. Only values are set here; parameter types and sizes come from whoever
    ''' built the command.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As System.Data.SqlClient.SqlCommand)

        ' Indexes 0 to 11, other than 9, come from non-nullable fields or strings passed without a
        ' check. They always send whatever the field holds, including a type default such as 0 or
        ' False.
        scCommand.Parameters.Item(0).Value = Me.m_intEmployeeID
        scCommand.Parameters.Item(1).Value = Me.m_dOrderedDate
        ' This string goes in as it stands, without the Nothing-to-null mapping used from index 12
        ' onward. The same holds for indexes 7 and 10.
        scCommand.Parameters.Item(2).Value = Me.m_strOrderInstructions
        scCommand.Parameters.Item(3).Value = Me.m_blnOrderPackaged
        scCommand.Parameters.Item(4).Value = Me.m_blnOrderPickup
        scCommand.Parameters.Item(5).Value = Me.m_dOrderCheckoutDate
        scCommand.Parameters.Item(6).Value = Me.m_blnOrderInactive
        scCommand.Parameters.Item(7).Value = Me.m_strOrderNo
        scCommand.Parameters.Item(8).Value = Me.m_blnOrderHalfPackaged
        ' Both branches of If widen to Object, so the chosen value is boxed before assignment.
        ' DBNull.Value makes the column receive SQL NULL. Leaving Value as Nothing would instead
        ' mark the parameter as not supplied.
        scCommand.Parameters.Item(9).Value = If(Me.m_intCompanyID.HasValue, Me.m_intCompanyID.Value, DBNull.Value)
        scCommand.Parameters.Item(10).Value = Me.m_strOrderNote
        scCommand.Parameters.Item(11).Value = Me.m_blnOrderDelivery
        ' Only Nothing becomes a database null. An empty string is sent as an empty string, so ""
        ' and a missing account ID stay distinct in the table.
        scCommand.Parameters.Item(12).Value = If(Me.m_strOrderAccountID IsNot Nothing, Me.m_strOrderAccountID, DBNull.Value)
        scCommand.Parameters.Item(13).Value = If(Me.m_blnOrderReady.HasValue, Me.m_blnOrderReady.Value, DBNull.Value)
        scCommand.Parameters.Item(14).Value = If(Me.m_blnOrderExported.HasValue, Me.m_blnOrderExported.Value, DBNull.Value)
        scCommand.Parameters.Item(15).Value = If(Me.m_intOrderHookCount.HasValue, Me.m_intOrderHookCount.Value, DBNull.Value)
        scCommand.Parameters.Item(16).Value = If(Me.m_intOrderCartonCount.HasValue, Me.m_intOrderCartonCount.Value, DBNull.Value)
        scCommand.Parameters.Item(17).Value = If(Me.m_blnOrderSlip.HasValue, Me.m_blnOrderSlip.Value, DBNull.Value)
        ' The lock fields at indexes 18, 19, 80 and 81 are each mapped on their own. A locked flag
        ' can be written without a lock time, machine or user.
        scCommand.Parameters.Item(18).Value = If(Me.m_dOrderLockDateTime.HasValue, Me.m_dOrderLockDateTime.Value, DBNull.Value)
        scCommand.Parameters.Item(19).Value = If(Me.m_blnOrderLocked.HasValue, Me.m_blnOrderLocked.Value, DBNull.Value)
        scCommand.Parameters.Item(20).Value = If(Me.m_blnOrderUploaded.HasValue, Me.m_blnOrderUploaded.Value, DBNull.Value)
        scCommand.Parameters.Item(21).Value = If(Me.m_dOrderUpdatePackedDate.HasValue, Me.m_dOrderUpdatePackedDate.Value, DBNull.Value)
        scCommand.Parameters.Item(22).Value = If(Me.m_decOrderItemsOrdered.HasValue, Me.m_decOrderItemsOrdered.Value, DBNull.Value)
        scCommand.Parameters.Item(23).Value = If(Me.m_decOrderItemsPicked.HasValue, Me.m_decOrderItemsPicked.Value, DBNull.Value)
        scCommand.Parameters.Item(24).Value = If(Me.m_decOrderTotal.HasValue, Me.m_decOrderTotal.Value, DBNull.Value)
        scCommand.Parameters.Item(25).Value = If(Me.m_strCreditInvoiceNum IsNot Nothing, Me.m_strCreditInvoiceNum, DBNull.Value)
        scCommand.Parameters.Item(26).Value = If(Me.m_strCreditNote IsNot Nothing, Me.m_strCreditNote, DBNull.Value)
        scCommand.Parameters.Item(27).Value = If(Me.m_intCreditReasonID.HasValue, Me.m_intCreditReasonID.Value, DBNull.Value)
        scCommand.Parameters.Item(28).Value = If(Me.m_intSalesRepID.HasValue, Me.m_intSalesRepID.Value, DBNull.Value)
        scCommand.Parameters.Item(29).Value = If(Me.m_intFreightCompanyID.HasValue, Me.m_intFreightCompanyID.Value, DBNull.Value)
        scCommand.Parameters.Item(30).Value = If(Me.m_decOrderDiscount.HasValue, Me.m_decOrderDiscount.Value, DBNull.Value)
        scCommand.Parameters.Item(31).Value = If(Me.m_intOrdersLocationID.HasValue, Me.m_intOrdersLocationID.Value, DBNull.Value)
        scCommand.Parameters.Item(32).Value = If(Me.m_blnOrderPrinted.HasValue, Me.m_blnOrderPrinted.Value, DBNull.Value)
        scCommand.Parameters.Item(33).Value = If(Me.m_dOrderExportedDate.HasValue, Me.m_dOrderExportedDate.Value, DBNull.Value)
        scCommand.Parameters.Item(34).Value = If(Me.m_strOrderSource IsNot Nothing, Me.m_strOrderSource, DBNull.Value)
        scCommand.Parameters.Item(35).Value = If(Me.m_decOrderTotalInc.HasValue, Me.m_decOrderTotalInc.Value, DBNull.Value)
        scCommand.Parameters.Item(36).Value = If(Me.m_decOrderCreditID.HasValue, Me.m_decOrderCreditID.Value, DBNull.Value)
        scCommand.Parameters.Item(37).Value = If(Me.m_intOrderFreshCarton.HasValue, Me.m_intOrderFreshCarton.Value, DBNull.Value)
        scCommand.Parameters.Item(38).Value = If(Me.m_intOrderFrozenCarton.HasValue, Me.m_intOrderFrozenCarton.Value, DBNull.Value)
        scCommand.Parameters.Item(39).Value = If(Me.m_intOrderPalletCount.HasValue, Me.m_intOrderPalletCount.Value, DBNull.Value)
        scCommand.Parameters.Item(40).Value = If(Me.m_blnOrderIsFromStore.HasValue, Me.m_blnOrderIsFromStore.Value, DBNull.Value)
        scCommand.Parameters.Item(41).Value = If(Me.m_strOrderCreatedSource IsNot Nothing, Me.m_strOrderCreatedSource, DBNull.Value)
        scCommand.Parameters.Item(42).Value = If(Me.m_blnOrderIsSync.HasValue, Me.m_blnOrderIsSync.Value, DBNull.Value)
        scCommand.Parameters.Item(43).Value = If(Me.m_blnOrderExportedProDoc.HasValue, Me.m_blnOrderExportedProDoc.Value, DBNull.Value)
        scCommand.Parameters.Item(44).Value = If(Me.m_dOrderExportedDateProDoc.HasValue, Me.m_dOrderExportedDateProDoc.Value, DBNull.Value)
        scCommand.Parameters.Item(45).Value = If(Me.m_blnOrderExportedSalesForce.HasValue, Me.m_blnOrderExportedSalesForce.Value, DBNull.Value)
        scCommand.Parameters.Item(46).Value = If(Me.m_dOrderExportedDateSalesForce.HasValue, Me.m_dOrderExportedDateSalesForce.Value, DBNull.Value)
        scCommand.Parameters.Item(47).Value = If(Me.m_dOrderFirstPrintedDateTime.HasValue, Me.m_dOrderFirstPrintedDateTime.Value, DBNull.Value)
        scCommand.Parameters.Item(48).Value = If(Me.m_strSalesForceOrderSFID IsNot Nothing, Me.m_strSalesForceOrderSFID, DBNull.Value)
        scCommand.Parameters.Item(49).Value = If(Me.m_blnIsGroupInvoicing.HasValue, Me.m_blnIsGroupInvoicing.Value, DBNull.Value)
        scCommand.Parameters.Item(50).Value = If(Me.m_strOrderMYOBInv IsNot Nothing, Me.m_strOrderMYOBInv, DBNull.Value)
        scCommand.Parameters.Item(51).Value = If(Me.m_gOrderRemoteID.HasValue, Me.m_gOrderRemoteID.Value, DBNull.Value)
        scCommand.Parameters.Item(52).Value = If(Me.m_decOrderCompanyDiscount.HasValue, Me.m_decOrderCompanyDiscount.Value, DBNull.Value)
        scCommand.Parameters.Item(53).Value = If(Me.m_dOrderPrintedDate.HasValue, Me.m_dOrderPrintedDate.Value, DBNull.Value)
        scCommand.Parameters.Item(54).Value = If(Me.m_decOrderWeightPicked.HasValue, Me.m_decOrderWeightPicked.Value, DBNull.Value)
        scCommand.Parameters.Item(55).Value = If(Me.m_strOrderPurchaseOrderNo IsNot Nothing, Me.m_strOrderPurchaseOrderNo, DBNull.Value)
        scCommand.Parameters.Item(56).Value = If(Me.m_strOrderConNoteNo IsNot Nothing, Me.m_strOrderConNoteNo, DBNull.Value)
        scCommand.Parameters.Item(57).Value = If(Me.m_blnOrderPOAUploaded.HasValue, Me.m_blnOrderPOAUploaded.Value, DBNull.Value)
        scCommand.Parameters.Item(58).Value = If(Me.m_blnOrderASNUploaded.HasValue, Me.m_blnOrderASNUploaded.Value, DBNull.Value)
        scCommand.Parameters.Item(59).Value = If(Me.m_dOrderEmailedDate.HasValue, Me.m_dOrderEmailedDate.Value, DBNull.Value)
        scCommand.Parameters.Item(60).Value = If(Me.m_dOrderUpdatedDate.HasValue, Me.m_dOrderUpdatedDate.Value, DBNull.Value)
        scCommand.Parameters.Item(61).Value = If(Me.m_strOrderCurrencyCode IsNot Nothing, Me.m_strOrderCurrencyCode, DBNull.Value)
        ' The exchange rate, its date, deal number and locked flag are written as four separate
        ' values, with no check that they agree. A rate with a null date is inserted as given.
        scCommand.Parameters.Item(62).Value = If(Me.m_decOrderExchangeRate.HasValue, Me.m_decOrderExchangeRate.Value, DBNull.Value)
        scCommand.Parameters.Item(63).Value = If(Me.m_dOrderExchangeRateDate.HasValue, Me.m_dOrderExchangeRateDate.Value, DBNull.Value)
        scCommand.Parameters.Item(64).Value = If(Me.m_strOrderExchangeRateDealNumber IsNot Nothing, Me.m_strOrderExchangeRateDealNumber, DBNull.Value)
        scCommand.Parameters.Item(65).Value = If(Me.m_blnOrderExchangeRateLocked.HasValue, Me.m_blnOrderExchangeRateLocked.Value, DBNull.Value)
        scCommand.Parameters.Item(66).Value = If(Me.m_blnOrderPOReceiveConfirmed.HasValue, Me.m_blnOrderPOReceiveConfirmed.Value, DBNull.Value)
        scCommand.Parameters.Item(67).Value = If(Me.m_blnOrderProcessed.HasValue, Me.m_blnOrderProcessed.Value, DBNull.Value)
        scCommand.Parameters.Item(68).Value = If(Me.m_dOrderProcessedDate.HasValue, Me.m_dOrderProcessedDate.Value, DBNull.Value)
        scCommand.Parameters.Item(69).Value = If(Me.m_blnOrderEmailed.HasValue, Me.m_blnOrderEmailed.Value, DBNull.Value)
        scCommand.Parameters.Item(70).Value = If(Me.m_strOrderASNNumber IsNot Nothing, Me.m_strOrderASNNumber, DBNull.Value)
        scCommand.Parameters.Item(71).Value = If(Me.m_intIncotermID.HasValue, Me.m_intIncotermID.Value, DBNull.Value)
        scCommand.Parameters.Item(72).Value = If(Me.m_blnOrderEmailNotified.HasValue, Me.m_blnOrderEmailNotified.Value, DBNull.Value)
        scCommand.Parameters.Item(73).Value = If(Me.m_dOrderEmailNotifiedDate.HasValue, Me.m_dOrderEmailNotifiedDate.Value, DBNull.Value)
        scCommand.Parameters.Item(74).Value = If(Me.m_blnOrderApplyFreight.HasValue, Me.m_blnOrderApplyFreight.Value, DBNull.Value)
        scCommand.Parameters.Item(75).Value = If(Me.m_strOrderBuyerCode IsNot Nothing, Me.m_strOrderBuyerCode, DBNull.Value)
        scCommand.Parameters.Item(76).Value = If(Me.m_strOrderSupplierCode IsNot Nothing, Me.m_strOrderSupplierCode, DBNull.Value)
        scCommand.Parameters.Item(77).Value = If(Me.m_strOrderShipToDCCode IsNot Nothing, Me.m_strOrderShipToDCCode, DBNull.Value)
        scCommand.Parameters.Item(78).Value = If(Me.m_strOrderVersionNo IsNot Nothing, Me.m_strOrderVersionNo, DBNull.Value)
        scCommand.Parameters.Item(79).Value = If(Me.m_dOrderDeliveryDate.HasValue, Me.m_dOrderDeliveryDate.Value, DBNull.Value)
        scCommand.Parameters.Item(80).Value = If(Me.m_strOrderLockMachine IsNot Nothing, Me.m_strOrderLockMachine, DBNull.Value)
        scCommand.Parameters.Item(81).Value = If(Me.m_strOrderLockBy IsNot Nothing, Me.m_strOrderLockBy, DBNull.Value)
        scCommand.Parameters.Item(82).Value = If(Me.m_intPaymentTermID.HasValue, Me.m_intPaymentTermID.Value, DBNull.Value)
        ' This is the last position. Index 83 means the command's 84th parameter.
        scCommand.Parameters.Item(83).Value = If(Me.m_strOrderCreditDays IsNot Nothing, Me.m_strOrderCreditDays, DBNull.Value)

    End Sub

#End Region

End Class
