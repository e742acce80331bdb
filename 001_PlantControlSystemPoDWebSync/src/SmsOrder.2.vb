Option Explicit On
Option Strict On
Imports System.Data.SqlClient

Partial Public Class SmsOrder
    Implements ComponentModel.INotifyPropertyChanged

#Region " Declarations "

#End Region

#Region " Methods "
#Region " General "

    ''' <summary>
    ''' Fills every field from the current row of an open reader that is already positioned on a
    ''' row. Columns are read by ordinal 0 to 84, so the query must return them in exactly this
    ''' order. If a column is added, removed or reordered, the later fields shift, and a mismatch
    ''' shows up only as a cast failure or a value in the wrong field. Only backing fields are
    ''' assigned here, so no PropertyChanged notification is raised while the record loads.
    ''' Protected means instances come from this class's own members or from derived classes.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)

        ' Columns 0 to 9, 11 and 12 are read without a DBNull check and are assumed to be NOT
        ' NULL. A NULL in any of them makes CType throw an InvalidCastException, and the object is
        ' not built.
        m_intOrderID = CType(drReader.Item(0), Integer)
        m_intEmployeeID = CType(drReader.Item(1), Integer)
        m_dOrderedDate = CType(drReader.Item(2), Date)
        ' The instructions, order number and note strings (columns 3, 8 and 11) have no NULL guard
        ' either, unlike the optional strings further down.
        m_strOrderInstructions = CType(drReader.Item(3), String)
        m_blnOrderPackaged = CType(drReader.Item(4), Boolean)
        m_blnOrderPickup = CType(drReader.Item(5), Boolean)
        m_dOrderCheckoutDate = CType(drReader.Item(6), Date)
        m_blnOrderInactive = CType(drReader.Item(7), Boolean)
        m_strOrderNo = CType(drReader.Item(8), String)
        m_blnOrderHalfPackaged = CType(drReader.Item(9), Boolean)
        ' From here on, nullable columns map to a Nullable with no value when NULL. The If()
        ' result type is Integer?, so New Integer? gives HasValue = False rather than 0.
        m_intCompanyID = If(Not drReader.IsDBNull(10), CType(drReader.Item(10), Integer), New Integer?)
        m_strOrderNote = CType(drReader.Item(11), String)
        m_blnOrderDelivery = CType(drReader.Item(12), Boolean)
        ' NULL text becomes vbNullString, which is Nothing, not "". Callers should test with
        ' String.IsNullOrEmpty rather than comparing to "".
        m_strOrderAccountID = CType(If(drReader.IsDBNull(13), vbNullString, drReader.Item(13)), String)
        ' A NULL flag stays unset and is not read as False. Code that needs a definite answer has
        ' to decide how to treat an unset flag, for example with GetValueOrDefault.
        m_blnOrderReady = If(Not drReader.IsDBNull(14), CType(drReader.Item(14), Boolean), New Boolean?)
        m_blnOrderExported = If(Not drReader.IsDBNull(15), CType(drReader.Item(15), Boolean), New Boolean?)
        m_intOrderHookCount = If(Not drReader.IsDBNull(16), CType(drReader.Item(16), Integer), New Integer?)
        m_intOrderCartonCount = If(Not drReader.IsDBNull(17), CType(drReader.Item(17), Integer), New Integer?)
        m_blnOrderSlip = If(Not drReader.IsDBNull(18), CType(drReader.Item(18), Boolean), New Boolean?)
        ' The lock timestamp, locked flag, lock machine and lock user (columns 19, 20, 81 and 82)
        ' are loaded independently. Any of them can be unset while the others hold values.
        m_dOrderLockDateTime = If(Not drReader.IsDBNull(19), CType(drReader.Item(19), Date), New Date?)
        m_blnOrderLocked = If(Not drReader.IsDBNull(20), CType(drReader.Item(20), Boolean), New Boolean?)
        m_blnOrderUploaded = If(Not drReader.IsDBNull(21), CType(drReader.Item(21), Boolean), New Boolean?)
        m_dOrderUpdatePackedDate = If(Not drReader.IsDBNull(22), CType(drReader.Item(22), Date), New Date?)
        m_decOrderItemsOrdered = If(Not drReader.IsDBNull(23), CType(drReader.Item(23), Decimal), New Decimal?)
        m_decOrderItemsPicked = If(Not drReader.IsDBNull(24), CType(drReader.Item(24), Decimal), New Decimal?)
        m_decOrderTotal = If(Not drReader.IsDBNull(25), CType(drReader.Item(25), Decimal), New Decimal?)
        m_strCreditInvoiceNum = CType(If(drReader.IsDBNull(26), vbNullString, drReader.Item(26)), String)
        m_strCreditNote = CType(If(drReader.IsDBNull(27), vbNullString, drReader.Item(27)), String)
        m_intCreditReasonID = If(Not drReader.IsDBNull(28), CType(drReader.Item(28), Integer), New Integer?)
        m_intSalesRepID = If(Not drReader.IsDBNull(29), CType(drReader.Item(29), Integer), New Integer?)
        m_intFreightCompanyID = If(Not drReader.IsDBNull(30), CType(drReader.Item(30), Integer), New Integer?)
        m_decOrderDiscount = If(Not drReader.IsDBNull(31), CType(drReader.Item(31), Decimal), New Decimal?)
        m_intOrdersLocationID = If(Not drReader.IsDBNull(32), CType(drReader.Item(32), Integer), New Integer?)
        m_blnOrderPrinted = If(Not drReader.IsDBNull(33), CType(drReader.Item(33), Boolean), New Boolean?)
        m_dOrderExportedDate = If(Not drReader.IsDBNull(34), CType(drReader.Item(34), Date), New Date?)
        m_strOrderSource = CType(If(drReader.IsDBNull(35), vbNullString, drReader.Item(35)), String)
        m_decOrderTotalInc = If(Not drReader.IsDBNull(36), CType(drReader.Item(36), Decimal), New Decimal?)
        ' This credit column is read as Decimal?, not Integer?, so the query must return a type
        ' that CType can convert to Decimal.
        m_decOrderCreditID = If(Not drReader.IsDBNull(37), CType(drReader.Item(37), Decimal), New Decimal?)
        m_intOrderFreshCarton = If(Not drReader.IsDBNull(38), CType(drReader.Item(38), Integer), New Integer?)
        m_intOrderFrozenCarton = If(Not drReader.IsDBNull(39), CType(drReader.Item(39), Integer), New Integer?)
        m_intOrderPalletCount = If(Not drReader.IsDBNull(40), CType(drReader.Item(40), Integer), New Integer?)
        m_blnOrderIsFromStore = If(Not drReader.IsDBNull(41), CType(drReader.Item(41), Boolean), New Boolean?)
        m_strOrderCreatedSource = CType(If(drReader.IsDBNull(42), vbNullString, drReader.Item(42)), String)
        m_blnOrderIsSync = If(Not drReader.IsDBNull(43), CType(drReader.Item(43), Boolean), New Boolean?)
        m_blnOrderExportedProDoc = If(Not drReader.IsDBNull(44), CType(drReader.Item(44), Boolean), New Boolean?)
        m_dOrderExportedDateProDoc = If(Not drReader.IsDBNull(45), CType(drReader.Item(45), Date), New Date?)
        m_blnOrderExportedSalesForce = If(Not drReader.IsDBNull(46), CType(drReader.Item(46), Boolean), New Boolean?)
        m_dOrderExportedDateSalesForce = If(Not drReader.IsDBNull(47), CType(drReader.Item(47), Date), New Date?)
        m_dOrderFirstPrintedDateTime = If(Not drReader.IsDBNull(48), CType(drReader.Item(48), Date), New Date?)
        m_strSalesForceOrderSFID = CType(If(drReader.IsDBNull(49), vbNullString, drReader.Item(49)), String)
        m_blnIsGroupInvoicing = If(Not drReader.IsDBNull(50), CType(drReader.Item(50), Boolean), New Boolean?)
        m_strOrderMYOBInv = CType(If(drReader.IsDBNull(51), vbNullString, drReader.Item(51)), String)
        ' The column must come back as uniqueidentifier so that the boxed value converts to Guid.
        ' A NULL leaves the remote ID without a value.
        m_gOrderRemoteID = If(Not drReader.IsDBNull(52), CType(drReader.Item(52), Guid), New Guid?)
        m_decOrderCompanyDiscount = If(Not drReader.IsDBNull(53), CType(drReader.Item(53), Decimal), New Decimal?)
        m_dOrderPrintedDate = If(Not drReader.IsDBNull(54), CType(drReader.Item(54), Date), New Date?)
        m_decOrderWeightPicked = If(Not drReader.IsDBNull(55), CType(drReader.Item(55), Decimal), New Decimal?)
        m_strOrderPurchaseOrderNo = CType(If(drReader.IsDBNull(56), vbNullString, drReader.Item(56)), String)
        m_strOrderConNoteNo = CType(If(drReader.IsDBNull(57), vbNullString, drReader.Item(57)), String)
        m_blnOrderPOAUploaded = If(Not drReader.IsDBNull(58), CType(drReader.Item(58), Boolean), New Boolean?)
        m_blnOrderASNUploaded = If(Not drReader.IsDBNull(59), CType(drReader.Item(59), Boolean), New Boolean?)
        m_dOrderEmailedDate = If(Not drReader.IsDBNull(60), CType(drReader.Item(60), Date), New Date?)
        m_dOrderUpdatedDate = If(Not drReader.IsDBNull(61), CType(drReader.Item(61), Date), New Date?)
        m_strOrderCurrencyCode = CType(If(drReader.IsDBNull(62), vbNullString, drReader.Item(62)), String)
        ' The exchange rate, its date, deal number and locked flag (columns 63 to 66) are copied
        ' as stored. No relation between them is checked here.
        m_decOrderExchangeRate = If(Not drReader.IsDBNull(63), CType(drReader.Item(63), Decimal), New Decimal?)
        m_dOrderExchangeRateDate = If(Not drReader.IsDBNull(64), CType(drReader.Item(64), Date), New Date?)
        m_strOrderExchangeRateDealNumber = CType(If(drReader.IsDBNull(65), vbNullString, drReader.Item(65)), String)
        m_blnOrderExchangeRateLocked = If(Not drReader.IsDBNull(66), CType(drReader.Item(66), Boolean), New Boolean?)
        m_blnOrderPOReceiveConfirmed = If(Not drReader.IsDBNull(67), CType(drReader.Item(67), Boolean), New Boolean?)
        m_blnOrderProcessed = If(Not drReader.IsDBNull(68), CType(drReader.Item(68), Boolean), New Boolean?)
        m_dOrderProcessedDate = If(Not drReader.IsDBNull(69), CType(drReader.Item(69), Date), New Date?)
        m_blnOrderEmailed = If(Not drReader.IsDBNull(70), CType(drReader.Item(70), Boolean), New Boolean?)
        m_strOrderASNNumber = CType(If(drReader.IsDBNull(71), vbNullString, drReader.Item(71)), String)
        m_intIncotermID = If(Not drReader.IsDBNull(72), CType(drReader.Item(72), Integer), New Integer?)
        m_blnOrderEmailNotified = If(Not drReader.IsDBNull(73), CType(drReader.Item(73), Boolean), New Boolean?)
        m_dOrderEmailNotifiedDate = If(Not drReader.IsDBNull(74), CType(drReader.Item(74), Date), New Date?)
        m_blnOrderApplyFreight = If(Not drReader.IsDBNull(75), CType(drReader.Item(75), Boolean), New Boolean?)
        m_strOrderBuyerCode = CType(If(drReader.IsDBNull(76), vbNullString, drReader.Item(76)), String)
        m_strOrderSupplierCode = CType(If(drReader.IsDBNull(77), vbNullString, drReader.Item(77)), String)
        m_strOrderShipToDCCode = CType(If(drReader.IsDBNull(78), vbNullString, drReader.Item(78)), String)
        m_strOrderVersionNo = CType(If(drReader.IsDBNull(79), vbNullString, drReader.Item(79)), String)
        m_dOrderDeliveryDate = If(Not drReader.IsDBNull(80), CType(drReader.Item(80), Date), New Date?)
        m_strOrderLockMachine = CType(If(drReader.IsDBNull(81), vbNullString, drReader.Item(81)), String)
        m_strOrderLockBy = CType(If(drReader.IsDBNull(82), vbNullString, drReader.Item(82)), String)
        m_intPaymentTermID = If(Not drReader.IsDBNull(83), CType(drReader.Item(83), Integer), New Integer?)
        ' The last column, 84, is the credit days value, read as text. The query must return at
        ' least 85 columns, or reading this ordinal throws IndexOutOfRangeException.
        m_strOrderCreditDays = CType(If(drReader.IsDBNull(84), vbNullString, drReader.Item(84)), String)

    End Sub

#End Region
#End Region

End Class
