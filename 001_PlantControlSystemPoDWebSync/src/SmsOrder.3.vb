Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class SmsOrder
    Implements INotifyPropertyChanged

#Region " Constructors "
    ''' <summary>
    ''' Fills an order from the current row of drReader. Read must already have returned True,
    ''' and oOrdinals must come from the same query; otherwise the reader throws or values land
    ''' in the wrong fields. Backing fields are assigned directly, so this code raises no
    ''' PropertyChanged while the object is built.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        'This constructor initialises from a data reader
        With oOrdinals
            ' An ordinal of -1 means the column was not selected, and the field then keeps its
            ' default. The test is > -1 rather than > 0 because 0 is a valid ordinal for the
            ' first column in the result.
            If .FieldOrderID > -1 Then
                ' This column and the others up to the half-packaged flag, plus the order note
                ' and the delivery flag, are read with no DBNull check. A NULL in any of them
                ' makes the conversion throw InvalidCastException, so the query must return a
                ' value for each of them.
                m_intOrderID = CInt(drReader(.FieldOrderID))
            End If
            If .FieldEmployeeID > -1 Then
                m_intEmployeeID = CInt(drReader(.FieldEmployeeID))
            End If
            If .FieldOrderedDate > -1 Then
                m_dOrderedDate = CDate(drReader(.FieldOrderedDate))
            End If
            If .FieldOrderInstructions > -1 Then
                m_strOrderInstructions = CStr(drReader(.FieldOrderInstructions))
            End If
            If .FieldOrderPackaged > -1 Then
                ' CBool accepts a bit column or a number. Any nonzero number, such as 2,
                ' becomes True, and 0 becomes False.
                m_blnOrderPackaged = CBool(drReader(.FieldOrderPackaged))
            End If
            If .FieldOrderPickup > -1 Then
                m_blnOrderPickup = CBool(drReader(.FieldOrderPickup))
            End If
            If .FieldOrderCheckoutDate > -1 Then
                m_dOrderCheckoutDate = CDate(drReader(.FieldOrderCheckoutDate))
            End If
            If .FieldOrderInactive > -1 Then
                m_blnOrderInactive = CBool(drReader(.FieldOrderInactive))
            End If
            If .FieldOrderNo > -1 Then
                m_strOrderNo = CStr(drReader(.FieldOrderNo))
            End If
            If .FieldOrderHalfPackaged > -1 Then
                m_blnOrderHalfPackaged = CBool(drReader(.FieldOrderHalfPackaged))
            End If
            If .FieldCompanyID > -1 Then
                ' The explicit cast to Integer? is required. With a bare Nothing, If() would
                ' type the result as Integer, and a NULL company would become 0 instead of
                ' missing. Every nullable Boolean, Date, Decimal and Guid read below uses the
                ' same cast for the same reason.
                m_intCompanyID = If(drReader.IsDBNull(.FieldCompanyID), CType(Nothing, Integer?), CInt(drReader(.FieldCompanyID)))
            End If
            If .FieldOrderNote > -1 Then
                m_strOrderNote = CStr(drReader(.FieldOrderNote))
            End If
            If .FieldOrderDelivery > -1 Then
                m_blnOrderDelivery = CBool(drReader(.FieldOrderDelivery))
            End If
            If .FieldOrderAccountID > -1 Then
                ' Here If() yields Object, and CStr of Nothing gives Nothing rather than an
                ' empty string, so a NULL account ID stays missing. Every nullable text column
                ' below follows this pattern.
                m_strOrderAccountID = CStr(If(drReader.IsDBNull(.FieldOrderAccountID), Nothing, drReader(.FieldOrderAccountID)))
            End If
            If .FieldOrderReady > -1 Then
                ' A NULL flag is kept as missing, not as False. Code that reads these nullable
                ' flags must treat missing and False as different cases.
                m_blnOrderReady = If(drReader.IsDBNull(.FieldOrderReady), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderReady)))
            End If
            If .FieldOrderExported > -1 Then
                m_blnOrderExported = If(drReader.IsDBNull(.FieldOrderExported), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderExported)))
            End If
            If .FieldOrderHookCount > -1 Then
                ' A NULL count is kept as missing, not as 0. A count of 0 therefore means the
                ' database held a real zero.
                m_intOrderHookCount = If(drReader.IsDBNull(.FieldOrderHookCount), CType(Nothing, Integer?), CInt(drReader(.FieldOrderHookCount)))
            End If
            If .FieldOrderCartonCount > -1 Then
                m_intOrderCartonCount = If(drReader.IsDBNull(.FieldOrderCartonCount), CType(Nothing, Integer?), CInt(drReader(.FieldOrderCartonCount)))
            End If
            If .FieldOrderSlip > -1 Then
                m_blnOrderSlip = If(drReader.IsDBNull(.FieldOrderSlip), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderSlip)))
            End If
            If .FieldOrderLockDateTime > -1 Then
                m_dOrderLockDateTime = If(drReader.IsDBNull(.FieldOrderLockDateTime), CType(Nothing, Date?), CDate(drReader(.FieldOrderLockDateTime)))
            End If
            If .FieldOrderLocked > -1 Then
                m_blnOrderLocked = If(drReader.IsDBNull(.FieldOrderLocked), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderLocked)))
            End If
            If .FieldOrderUploaded > -1 Then
                m_blnOrderUploaded = If(drReader.IsDBNull(.FieldOrderUploaded), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderUploaded)))
            End If
            If .FieldOrderUpdatePackedDate > -1 Then
                m_dOrderUpdatePackedDate = If(drReader.IsDBNull(.FieldOrderUpdatePackedDate), CType(Nothing, Date?), CDate(drReader(.FieldOrderUpdatePackedDate)))
            End If
            If .FieldOrderItemsOrdered > -1 Then
                ' CDec converts a decimal or money value exactly, so an amount such as 12.345
                ' keeps all its digits.
                m_decOrderItemsOrdered = If(drReader.IsDBNull(.FieldOrderItemsOrdered), CType(Nothing, Decimal?), CDec(drReader(.FieldOrderItemsOrdered)))
            End If
            If .FieldOrderItemsPicked > -1 Then
                m_decOrderItemsPicked = If(drReader.IsDBNull(.FieldOrderItemsPicked), CType(Nothing, Decimal?), CDec(drReader(.FieldOrderItemsPicked)))
            End If
            If .FieldOrderTotal > -1 Then
                m_decOrderTotal = If(drReader.IsDBNull(.FieldOrderTotal), CType(Nothing, Decimal?), CDec(drReader(.FieldOrderTotal)))
            End If
            If .FieldCreditInvoiceNum > -1 Then
                m_strCreditInvoiceNum = CStr(If(drReader.IsDBNull(.FieldCreditInvoiceNum), Nothing, drReader(.FieldCreditInvoiceNum)))
            End If
            If .FieldCreditNote > -1 Then
                m_strCreditNote = CStr(If(drReader.IsDBNull(.FieldCreditNote), Nothing, drReader(.FieldCreditNote)))
            End If
            If .FieldCreditReasonID > -1 Then
                m_intCreditReasonID = If(drReader.IsDBNull(.FieldCreditReasonID), CType(Nothing, Integer?), CInt(drReader(.FieldCreditReasonID)))
            End If
            If .FieldSalesRepID > -1 Then
                m_intSalesRepID = If(drReader.IsDBNull(.FieldSalesRepID), CType(Nothing, Integer?), CInt(drReader(.FieldSalesRepID)))
            End If
            If .FieldFreightCompanyID > -1 Then
                m_intFreightCompanyID = If(drReader.IsDBNull(.FieldFreightCompanyID), CType(Nothing, Integer?), CInt(drReader(.FieldFreightCompanyID)))
            End If
            If .FieldOrderDiscount > -1 Then
                m_decOrderDiscount = If(drReader.IsDBNull(.FieldOrderDiscount), CType(Nothing, Decimal?), CDec(drReader(.FieldOrderDiscount)))
            End If
            If .FieldOrdersLocationID > -1 Then
                m_intOrdersLocationID = If(drReader.IsDBNull(.FieldOrdersLocationID), CType(Nothing, Integer?), CInt(drReader(.FieldOrdersLocationID)))
            End If
            If .FieldOrderPrinted > -1 Then
                m_blnOrderPrinted = If(drReader.IsDBNull(.FieldOrderPrinted), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderPrinted)))
            End If
            If .FieldOrderExportedDate > -1 Then
                m_dOrderExportedDate = If(drReader.IsDBNull(.FieldOrderExportedDate), CType(Nothing, Date?), CDate(drReader(.FieldOrderExportedDate)))
            End If
            If .FieldOrderSource > -1 Then
                m_strOrderSource = CStr(If(drReader.IsDBNull(.FieldOrderSource), Nothing, drReader(.FieldOrderSource)))
            End If
            If .FieldOrderTotalInc > -1 Then
                m_decOrderTotalInc = If(drReader.IsDBNull(.FieldOrderTotalInc), CType(Nothing, Decimal?), CDec(drReader(.FieldOrderTotalInc)))
            End If
            If .FieldOrderCreditID > -1 Then
                m_decOrderCreditID = If(drReader.IsDBNull(.FieldOrderCreditID), CType(Nothing, Decimal?), CDec(drReader(.FieldOrderCreditID)))
            End If
            If .FieldOrderFreshCarton > -1 Then
                m_intOrderFreshCarton = If(drReader.IsDBNull(.FieldOrderFreshCarton), CType(Nothing, Integer?), CInt(drReader(.FieldOrderFreshCarton)))
            End If
            If .FieldOrderFrozenCarton > -1 Then
                m_intOrderFrozenCarton = If(drReader.IsDBNull(.FieldOrderFrozenCarton), CType(Nothing, Integer?), CInt(drReader(.FieldOrderFrozenCarton)))
            End If
            If .FieldOrderPalletCount > -1 Then
                m_intOrderPalletCount = If(drReader.IsDBNull(.FieldOrderPalletCount), CType(Nothing, Integer?), CInt(drReader(.FieldOrderPalletCount)))
            End If
            If .FieldOrderIsFromStore > -1 Then
                m_blnOrderIsFromStore = If(drReader.IsDBNull(.FieldOrderIsFromStore), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderIsFromStore)))
            End If
            If .FieldOrderCreatedSource > -1 Then
                m_strOrderCreatedSource = CStr(If(drReader.IsDBNull(.FieldOrderCreatedSource), Nothing, drReader(.FieldOrderCreatedSource)))
            End If
            If .FieldOrderIsSync > -1 Then
                m_blnOrderIsSync = If(drReader.IsDBNull(.FieldOrderIsSync), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderIsSync)))
            End If
            If .FieldOrderExportedProDoc > -1 Then
                m_blnOrderExportedProDoc = If(drReader.IsDBNull(.FieldOrderExportedProDoc), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderExportedProDoc)))
            End If
            If .FieldOrderExportedDateProDoc > -1 Then
                m_dOrderExportedDateProDoc = If(drReader.IsDBNull(.FieldOrderExportedDateProDoc), CType(Nothing, Date?), CDate(drReader(.FieldOrderExportedDateProDoc)))
            End If
            If .FieldOrderExportedSalesForce > -1 Then
                m_blnOrderExportedSalesForce = If(drReader.IsDBNull(.FieldOrderExportedSalesForce), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderExportedSalesForce)))
            End If
            If .FieldOrderExportedDateSalesForce > -1 Then
                m_dOrderExportedDateSalesForce = If(drReader.IsDBNull(.FieldOrderExportedDateSalesForce), CType(Nothing, Date?), CDate(drReader(.FieldOrderExportedDateSalesForce)))
            End If
            If .FieldOrderFirstPrintedDateTime > -1 Then
                m_dOrderFirstPrintedDateTime = If(drReader.IsDBNull(.FieldOrderFirstPrintedDateTime), CType(Nothing, Date?), CDate(drReader(.FieldOrderFirstPrintedDateTime)))
            End If
            If .FieldSalesForceOrderSFID > -1 Then
                m_strSalesForceOrderSFID = CStr(If(drReader.IsDBNull(.FieldSalesForceOrderSFID), Nothing, drReader(.FieldSalesForceOrderSFID)))
            End If
            If .FieldIsGroupInvoicing > -1 Then
                m_blnIsGroupInvoicing = If(drReader.IsDBNull(.FieldIsGroupInvoicing), CType(Nothing, Boolean?), CBool(drReader(.FieldIsGroupInvoicing)))
            End If
            If .FieldOrderMYOBInv > -1 Then
                m_strOrderMYOBInv = CStr(If(drReader.IsDBNull(.FieldOrderMYOBInv), Nothing, drReader(.FieldOrderMYOBInv)))
            End If
            If .FieldOrderRemoteID > -1 Then
                ' CType here unboxes the value, so the column must hold a uniqueidentifier. A
                ' text column holding a GUID string would throw rather than be parsed.
                m_gOrderRemoteID = If(drReader.IsDBNull(.FieldOrderRemoteID), CType(Nothing, Guid?), CType(drReader(.FieldOrderRemoteID), Guid))
            End If
            If .FieldOrderCompanyDiscount > -1 Then
                m_decOrderCompanyDiscount = If(drReader.IsDBNull(.FieldOrderCompanyDiscount), CType(Nothing, Decimal?), CDec(drReader(.FieldOrderCompanyDiscount)))
            End If
            If .FieldOrderPrintedDate > -1 Then
                m_dOrderPrintedDate = If(drReader.IsDBNull(.FieldOrderPrintedDate), CType(Nothing, Date?), CDate(drReader(.FieldOrderPrintedDate)))
            End If
            If .FieldOrderWeightPicked > -1 Then
                m_decOrderWeightPicked = If(drReader.IsDBNull(.FieldOrderWeightPicked), CType(Nothing, Decimal?), CDec(drReader(.FieldOrderWeightPicked)))
            End If
            If .FieldOrderPurchaseOrderNo > -1 Then
                m_strOrderPurchaseOrderNo = CStr(If(drReader.IsDBNull(.FieldOrderPurchaseOrderNo), Nothing, drReader(.FieldOrderPurchaseOrderNo)))
            End If
            If .FieldOrderConNoteNo > -1 Then
                m_strOrderConNoteNo = CStr(If(drReader.IsDBNull(.FieldOrderConNoteNo), Nothing, drReader(.FieldOrderConNoteNo)))
            End If
            If .FieldOrderPOAUploaded > -1 Then
                m_blnOrderPOAUploaded = If(drReader.IsDBNull(.FieldOrderPOAUploaded), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderPOAUploaded)))
            End If
            If .FieldOrderASNUploaded > -1 Then
                m_blnOrderASNUploaded = If(drReader.IsDBNull(.FieldOrderASNUploaded), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderASNUploaded)))
            End If
            If .FieldOrderEmailedDate > -1 Then
                m_dOrderEmailedDate = If(drReader.IsDBNull(.FieldOrderEmailedDate), CType(Nothing, Date?), CDate(drReader(.FieldOrderEmailedDate)))
            End If
            If .FieldOrderUpdatedDate > -1 Then
                m_dOrderUpdatedDate = If(drReader.IsDBNull(.FieldOrderUpdatedDate), CType(Nothing, Date?), CDate(drReader(.FieldOrderUpdatedDate)))
            End If
            If .FieldOrderCurrencyCode > -1 Then
                m_strOrderCurrencyCode = CStr(If(drReader.IsDBNull(.FieldOrderCurrencyCode), Nothing, drReader(.FieldOrderCurrencyCode)))
            End If
            If .FieldOrderExchangeRate > -1 Then
                m_decOrderExchangeRate = If(drReader.IsDBNull(.FieldOrderExchangeRate), CType(Nothing, Decimal?), CDec(drReader(.FieldOrderExchangeRate)))
            End If
            If .FieldOrderExchangeRateDate > -1 Then
                m_dOrderExchangeRateDate = If(drReader.IsDBNull(.FieldOrderExchangeRateDate), CType(Nothing, Date?), CDate(drReader(.FieldOrderExchangeRateDate)))
            End If
            If .FieldOrderExchangeRateDealNumber > -1 Then
                m_strOrderExchangeRateDealNumber = CStr(If(drReader.IsDBNull(.FieldOrderExchangeRateDealNumber), Nothing, drReader(.FieldOrderExchangeRateDealNumber)))
            End If
            If .FieldOrderExchangeRateLocked > -1 Then
                m_blnOrderExchangeRateLocked = If(drReader.IsDBNull(.FieldOrderExchangeRateLocked), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderExchangeRateLocked)))
            End If
            If .FieldOrderPOReceiveConfirmed > -1 Then
                m_blnOrderPOReceiveConfirmed = If(drReader.IsDBNull(.FieldOrderPOReceiveConfirmed), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderPOReceiveConfirmed)))
            End If
            If .FieldOrderProcessed > -1 Then
                m_blnOrderProcessed = If(drReader.IsDBNull(.FieldOrderProcessed), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderProcessed)))
            End If
            If .FieldOrderProcessedDate > -1 Then
                m_dOrderProcessedDate = If(drReader.IsDBNull(.FieldOrderProcessedDate), CType(Nothing, Date?), CDate(drReader(.FieldOrderProcessedDate)))
            End If
            If .FieldOrderEmailed > -1 Then
                m_blnOrderEmailed = If(drReader.IsDBNull(.FieldOrderEmailed), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderEmailed)))
            End If
            If .FieldOrderASNNumber > -1 Then
                m_strOrderASNNumber = CStr(If(drReader.IsDBNull(.FieldOrderASNNumber), Nothing, drReader(.FieldOrderASNNumber)))
            End If
            If .FieldIncotermID > -1 Then
                m_intIncotermID = If(drReader.IsDBNull(.FieldIncotermID), CType(Nothing, Integer?), CInt(drReader(.FieldIncotermID)))
            End If
            If .FieldOrderEmailNotified > -1 Then
                m_blnOrderEmailNotified = If(drReader.IsDBNull(.FieldOrderEmailNotified), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderEmailNotified)))
            End If
            If .FieldOrderEmailNotifiedDate > -1 Then
                m_dOrderEmailNotifiedDate = If(drReader.IsDBNull(.FieldOrderEmailNotifiedDate), CType(Nothing, Date?), CDate(drReader(.FieldOrderEmailNotifiedDate)))
            End If
            If .FieldOrderApplyFreight > -1 Then
                m_blnOrderApplyFreight = If(drReader.IsDBNull(.FieldOrderApplyFreight), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderApplyFreight)))
            End If
            If .FieldOrderBuyerCode > -1 Then
                m_strOrderBuyerCode = CStr(If(drReader.IsDBNull(.FieldOrderBuyerCode), Nothing, drReader(.FieldOrderBuyerCode)))
            End If
            If .FieldOrderSupplierCode > -1 Then
                m_strOrderSupplierCode = CStr(If(drReader.IsDBNull(.FieldOrderSupplierCode), Nothing, drReader(.FieldOrderSupplierCode)))
            End If
            If .FieldOrderShipToDCCode > -1 Then
                m_strOrderShipToDCCode = CStr(If(drReader.IsDBNull(.FieldOrderShipToDCCode), Nothing, drReader(.FieldOrderShipToDCCode)))
            End If
            If .FieldOrderVersionNo > -1 Then
                m_strOrderVersionNo = CStr(If(drReader.IsDBNull(.FieldOrderVersionNo), Nothing, drReader(.FieldOrderVersionNo)))
            End If
            If .FieldOrderDeliveryDate > -1 Then
                m_dOrderDeliveryDate = If(drReader.IsDBNull(.FieldOrderDeliveryDate), CType(Nothing, Date?), CDate(drReader(.FieldOrderDeliveryDate)))
            End If
            If .FieldOrderLockMachine > -1 Then
                m_strOrderLockMachine = CStr(If(drReader.IsDBNull(.FieldOrderLockMachine), Nothing, drReader(.FieldOrderLockMachine)))
            End If
            If .FieldOrderLockBy > -1 Then
                m_strOrderLockBy = CStr(If(drReader.IsDBNull(.FieldOrderLockBy), Nothing, drReader(.FieldOrderLockBy)))
            End If
            If .FieldPaymentTermID > -1 Then
                m_intPaymentTermID = If(drReader.IsDBNull(.FieldPaymentTermID), CType(Nothing, Integer?), CInt(drReader(.FieldPaymentTermID)))
            End If
            If .FieldOrderCreditDays > -1 Then
                ' Credit days are stored as text whatever the column type, so a numeric 30 is
                ' kept as "30".
                m_strOrderCreditDays = CStr(If(drReader.IsDBNull(.FieldOrderCreditDays), Nothing, drReader(.FieldOrderCreditDays)))
            End If
        End With
    End Sub
#End Region

End Class
