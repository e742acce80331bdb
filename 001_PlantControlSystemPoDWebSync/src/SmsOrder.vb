Imports System.ComponentModel

Partial Public Class SmsOrder
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' As a Public Const, this value is copied into every assembly that uses it at compile time.
    ''' Changing it takes effect in another assembly only after that assembly is rebuilt.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' A Protected Const, so only this class and types derived from it can see it. Its text is
    ''' compiled into each use in the same way as SQLTIMEOUT.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"
#Region "Member vars and properties"
    ''' <summary>
    ''' Each entry is a column name in square brackets, the SQL Server quoting style, so the list
    ''' can be joined into a SELECT clause unchanged, e.g. String.Join(", ", EscapedSelectFields).
    ''' Each name matches a property here, or a backing field with its prefix removed. ReadOnly only
    ''' fixes the array reference, so any code can still overwrite an element. Because the array is
    ''' Shared, such a change reaches every later use in the process. A column added here also needs
    ''' a matching member, and a member renamed in the class needs its entry renamed too.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields() As String = {"[OrderID]", "[EmployeeID]", "[OrderedDate]", "[OrderInstructions]", "[OrderPackaged]", "[OrderPickup]", "[OrderCheckoutDate]", _
         "[OrderInactive]", "[OrderNo]", "[OrderHalfPackaged]", "[CompanyID]", "[OrderNote]", "[OrderDelivery]", "[OrderAccountID]", "[OrderReady]", "[OrderExported]", _
         "[OrderHookCount]", "[OrderCartonCount]", "[OrderSlip]", "[OrderLockDateTime]", "[OrderLocked]", "[OrderUploaded]", "[OrderUpdatePackedDate]", "[OrderItemsOrdered]", _
         "[OrderItemsPicked]", "[OrderTotal]", "[CreditInvoiceNum]", "[CreditNote]", "[CreditReasonID]", "[SalesRepID]", "[FreightCompanyID]", "[OrderDiscount]", "[OrdersLocationID]", _
         "[OrderPrinted]", "[OrderExportedDate]", "[OrderSource]", "[OrderTotalInc]", "[OrderCreditID]", "[OrderFreshCarton]", "[OrderFrozenCarton]", "[OrderPalletCount]", _
         "[OrderIsFromStore]", "[OrderCreatedSource]", "[OrderIsSync]", "[OrderExportedProDoc]", "[OrderExportedDateProDoc]", "[OrderExportedSalesForce]", "[OrderExportedDateSalesForce]", _
         "[OrderFirstPrintedDateTime]", "[SalesForceOrderSFID]", "[IsGroupInvoicing]", "[OrderMYOBInv]", "[OrderRemoteID]", "[OrderCompanyDiscount]", "[OrderPrintedDate]", _
         "[OrderWeightPicked]", "[OrderPurchaseOrderNo]", "[OrderConNoteNo]", "[OrderPOAUploaded]", "[OrderASNUploaded]", "[OrderEmailedDate]", "[OrderUpdatedDate]", "[OrderCurrencyCode]", _
         "[OrderExchangeRate]", "[OrderExchangeRateDate]", "[OrderExchangeRateDealNumber]", "[OrderExchangeRateLocked]", _
         "[OrderPOReceiveConfirmed]", "[OrderProcessed]", "[OrderProcessedDate]", "[OrderEmailed]", "[OrderASNNumber]", "[IncotermID]", _
         "[OrderEmailNotified]", "[OrderEmailNotifiedDate]", "[OrderApplyFreight]", "[OrderBuyerCode]", "[OrderSupplierCode]", "[OrderShipToDCCode]", _
         "[OrderVersionNo]", "[OrderDeliveryDate]", "[OrderLockMachine]", "[OrderLockBy]", "[PaymentTermID]", "[OrderCreditDays]"}

    ''' <summary>
    ''' Setters raise this only after the backing field already holds the new value, so a handler
    ''' that reads the property sees the new value. Handlers also run after m_blnIsDirty is set, so
    ''' a handler that checks the dirty state sees True. A setter that compares equal raises
    ''' nothing.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Defaults to 0. Because the equality check runs before the assignment, setting 0 on a fresh
    ''' instance raises no event.
    ''' </summary>
    Private m_intOrderID As Integer
    Public Property OrderID As Integer
        Get
            Return m_intOrderID
        End Get
        Set(value As Integer)
            ' OrderID is the only setter here that never touches m_blnIsDirty. Assigning the key,
            ' for example from 0 to 1234, raises PropertyChanged("OrderID") but leaves the order
            ' counted as unchanged. Any new setter copied from this one would inherit that
            ' behaviour, so copy one of the others if the value should count as an edit.
            If Not Object.Equals(m_intOrderID, value) Then
                m_intOrderID = value
                ' The string passed must match the property name exactly. Bound listeners use it
                ' to decide which value to refresh, so renaming a property without renaming its
                ' literal leaves listeners refreshing a name that no longer exists.
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property
    Private m_intEmployeeID As Integer
    Public Property EmployeeID As Integer
        Get
            Return m_intEmployeeID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intEmployeeID, value) Then
                m_intEmployeeID = value
                ' The flag is set before the event is raised so that a handler reacting to the
                ' change already finds the order marked as modified.
                m_blnIsDirty = True
                RaisePropertyChanged("EmployeeID")
            End If
        End Set
    End Property
    Private m_dOrderedDate As Date
    Public Property OrderedDate As Date
        Get
            Return m_dOrderedDate
        End Get
        Set(value As Date)
            ' Date equality compares ticks only and ignores Kind. Replacing a Local value with the
            ' same ticks marked Utc is not a change: no event, and the old Kind stays stored. This
            ' Date is not nullable, so until assigned it holds Date.MinValue, and assigning
            ' Date.MinValue to a fresh instance leaves it clean.
            If Not Object.Equals(m_dOrderedDate, value) Then
                m_dOrderedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderedDate")
            End If
        End Set
    End Property
    Private m_strOrderInstructions As String
    Public Property OrderInstructions As String
        Get
            Return m_strOrderInstructions
        End Get
        Set(value As String)
            ' Object.Equals compares string contents ordinally and with case. Nothing and "" are
            ' different values, so replacing Nothing with "" marks the order dirty and raises the
            ' event. Changing "abc" to "ABC" also counts as a change.
            If Not Object.Equals(m_strOrderInstructions, value) Then
                m_strOrderInstructions = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderInstructions")
            End If
        End Set
    End Property
    Private m_blnOrderPackaged As Boolean
    Public Property OrderPackaged As Boolean
        Get
            Return m_blnOrderPackaged
        End Get
        Set(value As Boolean)
            ' Non-nullable Boolean, default False. Assigning False to a fresh instance raises
            ' nothing and leaves it clean. Only True is a change from the default.
            If Not Object.Equals(m_blnOrderPackaged, value) Then
                m_blnOrderPackaged = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPackaged")
            End If
        End Set
    End Property
    Private m_blnOrderPickup As Boolean
    Public Property OrderPickup As Boolean
        Get
            Return m_blnOrderPickup
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderPickup, value) Then
                m_blnOrderPickup = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickup")
            End If
        End Set
    End Property
    Private m_dOrderCheckoutDate As Date
    Public Property OrderCheckoutDate As Date
        Get
            Return m_dOrderCheckoutDate
        End Get
        Set(value As Date)
            ' The same tick-only comparison as OrderedDate applies, and the same Date.MinValue
            ' default before assignment. This field cannot hold Nothing.
            If Not Object.Equals(m_dOrderCheckoutDate, value) Then
                m_dOrderCheckoutDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCheckoutDate")
            End If
        End Set
    End Property
    Private m_blnOrderInactive As Boolean
    Public Property OrderInactive As Boolean
        Get
            Return m_blnOrderInactive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderInactive, value) Then
                m_blnOrderInactive = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderInactive")
            End If
        End Set
    End Property
    Private m_strOrderNo As String
    Public Property OrderNo As String
        Get
            Return m_strOrderNo
        End Get
        Set(value As String)
            ' OrderNo uses the same ordinal, case-sensitive comparison. A value differing only by
            ' trailing spaces, such as "1001 " against "1001", counts as a change.
            If Not Object.Equals(m_strOrderNo, value) Then
                m_strOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderNo")
            End If
        End Set
    End Property
    Private m_blnOrderHalfPackaged As Boolean
    Public Property OrderHalfPackaged As Boolean
        Get
            Return m_blnOrderHalfPackaged
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderHalfPackaged, value) Then
                m_blnOrderHalfPackaged = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderHalfPackaged")
            End If
        End Set
    End Property
    Private m_intCompanyID As Nullable(Of Integer)
    Public Property CompanyID As Nullable(Of Integer)
        Get
            Return m_intCompanyID
        End Get
        Set(value As Nullable(Of Integer))
            ' A Nullable with no value boxes to Nothing, so Object.Equals treats Nothing against
            ' Nothing as equal and raises nothing. Nothing to 0 is a change, and so is 0 back to
            ' Nothing.
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property
    Private m_strOrderNote As String
    Public Property OrderNote As String
        Get
            Return m_strOrderNote
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderNote, value) Then
                m_strOrderNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderNote")
            End If
        End Set
    End Property
    Private m_blnOrderDelivery As Boolean
    Public Property OrderDelivery As Boolean
        Get
            Return m_blnOrderDelivery
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderDelivery, value) Then
                m_blnOrderDelivery = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderDelivery")
            End If
        End Set
    End Property
    Private m_strOrderAccountID As String
    Public Property OrderAccountID As String
        Get
            Return m_strOrderAccountID
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderAccountID, value) Then
                m_strOrderAccountID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderAccountID")
            End If
        End Set
    End Property
    Private m_blnOrderReady As Nullable(Of Boolean)
    Public Property OrderReady As Nullable(Of Boolean)
        Get
            Return m_blnOrderReady
        End Get
        Set(value As Nullable(Of Boolean))
            ' Three states: Nothing, False and True. False to Nothing counts as a change and marks
            ' the order dirty, even though both may read as "not ready" to some callers.
            If Not Object.Equals(m_blnOrderReady, value) Then
                m_blnOrderReady = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderReady")
            End If
        End Set
    End Property
    Private m_blnOrderExported As Nullable(Of Boolean)
    Public Property OrderExported As Nullable(Of Boolean)
        Get
            Return m_blnOrderExported
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderExported, value) Then
                m_blnOrderExported = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExported")
            End If
        End Set
    End Property
    Private m_intOrderHookCount As Nullable(Of Integer)
    Public Property OrderHookCount As Nullable(Of Integer)
        Get
            Return m_intOrderHookCount
        End Get
        Set(value As Nullable(Of Integer))
            ' Counts are nullable Integers. Nothing and 0 are distinct, so a count cleared to
            ' Nothing and a count set to 0 are separate changes.
            If Not Object.Equals(m_intOrderHookCount, value) Then
                m_intOrderHookCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderHookCount")
            End If
        End Set
    End Property
    Private m_intOrderCartonCount As Nullable(Of Integer)
    Public Property OrderCartonCount As Nullable(Of Integer)
        Get
            Return m_intOrderCartonCount
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intOrderCartonCount, value) Then
                m_intOrderCartonCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCartonCount")
            End If
        End Set
    End Property
    Private m_blnOrderSlip As Nullable(Of Boolean)
    Public Property OrderSlip As Nullable(Of Boolean)
        Get
            Return m_blnOrderSlip
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderSlip, value) Then
                m_blnOrderSlip = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderSlip")
            End If
        End Set
    End Property
    Private m_dOrderLockDateTime As Nullable(Of Date)
    Public Property OrderLockDateTime As Nullable(Of Date)
        Get
            Return m_dOrderLockDateTime
        End Get
        Set(value As Nullable(Of Date))
            ' Two rules combine here: Nothing equals only Nothing, and two dates with values
            ' compare by ticks alone. Nothing to Date.MinValue is a change, while Local to Utc
            ' with equal ticks is not.
            If Not Object.Equals(m_dOrderLockDateTime, value) Then
                m_dOrderLockDateTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLockDateTime")
            End If
        End Set
    End Property
    Private m_blnOrderLocked As Nullable(Of Boolean)
    Public Property OrderLocked As Nullable(Of Boolean)
        Get
            Return m_blnOrderLocked
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderLocked, value) Then
                m_blnOrderLocked = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLocked")
            End If
        End Set
    End Property
    Private m_blnOrderUploaded As Nullable(Of Boolean)
    Public Property OrderUploaded As Nullable(Of Boolean)
        Get
            Return m_blnOrderUploaded
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderUploaded, value) Then
                m_blnOrderUploaded = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderUploaded")
            End If
        End Set
    End Property
    Private m_dOrderUpdatePackedDate As Nullable(Of Date)
    Public Property OrderUpdatePackedDate As Nullable(Of Date)
        Get
            Return m_dOrderUpdatePackedDate
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderUpdatePackedDate, value) Then
                m_dOrderUpdatePackedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderUpdatePackedDate")
            End If
        End Set
    End Property
    Private m_decOrderItemsOrdered As Nullable(Of Decimal)
    Public Property OrderItemsOrdered As Nullable(Of Decimal)
        Get
            Return m_decOrderItemsOrdered
        End Get
        Set(value As Nullable(Of Decimal))
            ' Decimal equality compares value, not scale. Replacing 5.0 with 5.00 is not a change:
            ' no event, the order stays clean, and the stored value keeps the scale of 5.0. Any
            ' caller that formats this value will still show it with one decimal place.
            If Not Object.Equals(m_decOrderItemsOrdered, value) Then
                m_decOrderItemsOrdered = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemsOrdered")
            End If
        End Set
    End Property
    Private m_decOrderItemsPicked As Nullable(Of Decimal)
    Public Property OrderItemsPicked As Nullable(Of Decimal)
        Get
            Return m_decOrderItemsPicked
        End Get
        Set(value As Nullable(Of Decimal))
            If Not Object.Equals(m_decOrderItemsPicked, value) Then
                m_decOrderItemsPicked = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemsPicked")
            End If
        End Set
    End Property
    Private m_decOrderTotal As Nullable(Of Decimal)
    Public Property OrderTotal As Nullable(Of Decimal)
        Get
            Return m_decOrderTotal
        End Get
        Set(value As Nullable(Of Decimal))
            ' Follows the same value-only rule as OrderItemsOrdered. A total of 120.50 replaced by
            ' 120.5 raises nothing.
            If Not Object.Equals(m_decOrderTotal, value) Then
                m_decOrderTotal = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTotal")
            End If
        End Set
    End Property
    Private m_strCreditInvoiceNum As String
    Public Property CreditInvoiceNum As String
        Get
            Return m_strCreditInvoiceNum
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCreditInvoiceNum, value) Then
                m_strCreditInvoiceNum = value
                m_blnIsDirty = True
                RaisePropertyChanged("CreditInvoiceNum")
            End If
        End Set
    End Property
    Private m_strCreditNote As String
    Public Property CreditNote As String
        Get
            Return m_strCreditNote
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCreditNote, value) Then
                m_strCreditNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("CreditNote")
            End If
        End Set
    End Property
    Private m_intCreditReasonID As Nullable(Of Integer)
    Public Property CreditReasonID As Nullable(Of Integer)
        Get
            Return m_intCreditReasonID
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intCreditReasonID, value) Then
                m_intCreditReasonID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CreditReasonID")
            End If
        End Set
    End Property
    Private m_intSalesRepID As Nullable(Of Integer)
    Public Property SalesRepID As Nullable(Of Integer)
        Get
            Return m_intSalesRepID
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intSalesRepID, value) Then
                m_intSalesRepID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SalesRepID")
            End If
        End Set
    End Property
    Private m_intFreightCompanyID As Nullable(Of Integer)
    Public Property FreightCompanyID As Nullable(Of Integer)
        Get
            Return m_intFreightCompanyID
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intFreightCompanyID, value) Then
                m_intFreightCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("FreightCompanyID")
            End If
        End Set
    End Property
    Private m_decOrderDiscount As Nullable(Of Decimal)
    Public Property OrderDiscount As Nullable(Of Decimal)
        Get
            Return m_decOrderDiscount
        End Get
        Set(value As Nullable(Of Decimal))
            If Not Object.Equals(m_decOrderDiscount, value) Then
                m_decOrderDiscount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderDiscount")
            End If
        End Set
    End Property
    Private m_intOrdersLocationID As Nullable(Of Integer)
    Public Property OrdersLocationID As Nullable(Of Integer)
        Get
            Return m_intOrdersLocationID
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intOrdersLocationID, value) Then
                m_intOrdersLocationID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersLocationID")
            End If
        End Set
    End Property
    Private m_blnOrderPrinted As Nullable(Of Boolean)
    Public Property OrderPrinted As Nullable(Of Boolean)
        Get
            Return m_blnOrderPrinted
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderPrinted, value) Then
                m_blnOrderPrinted = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPrinted")
            End If
        End Set
    End Property
    Private m_dOrderExportedDate As Nullable(Of Date)
    Public Property OrderExportedDate As Nullable(Of Date)
        Get
            Return m_dOrderExportedDate
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderExportedDate, value) Then
                m_dOrderExportedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedDate")
            End If
        End Set
    End Property
    Private m_strOrderSource As String
    Public Property OrderSource As String
        Get
            Return m_strOrderSource
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderSource, value) Then
                m_strOrderSource = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderSource")
            End If
        End Set
    End Property
    Private m_decOrderTotalInc As Nullable(Of Decimal)
    Public Property OrderTotalInc As Nullable(Of Decimal)
        Get
            Return m_decOrderTotalInc
        End Get
        Set(value As Nullable(Of Decimal))
            If Not Object.Equals(m_decOrderTotalInc, value) Then
                m_decOrderTotalInc = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTotalInc")
            End If
        End Set
    End Property
    Private m_decOrderCreditID As Nullable(Of Decimal)
    Public Property OrderCreditID As Nullable(Of Decimal)
        Get
            Return m_decOrderCreditID
        End Get
        Set(value As Nullable(Of Decimal))
            If Not Object.Equals(m_decOrderCreditID, value) Then
                m_decOrderCreditID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCreditID")
            End If
        End Set
    End Property
    Private m_intOrderFreshCarton As Nullable(Of Integer)
    Public Property OrderFreshCarton As Nullable(Of Integer)
        Get
            Return m_intOrderFreshCarton
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intOrderFreshCarton, value) Then
                m_intOrderFreshCarton = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderFreshCarton")
            End If
        End Set
    End Property
    Private m_intOrderFrozenCarton As Nullable(Of Integer)
    Public Property OrderFrozenCarton As Nullable(Of Integer)
        Get
            Return m_intOrderFrozenCarton
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intOrderFrozenCarton, value) Then
                m_intOrderFrozenCarton = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderFrozenCarton")
            End If
        End Set
    End Property
    Private m_intOrderPalletCount As Nullable(Of Integer)
    Public Property OrderPalletCount As Nullable(Of Integer)
        Get
            Return m_intOrderPalletCount
        End Get
        Set(value As Nullable(Of Integer))
            ' Same Nothing-versus-0 rule as OrderHookCount. Setting 0 on an order that has never
            ' had a pallet count is a change.
            If Not Object.Equals(m_intOrderPalletCount, value) Then
                m_intOrderPalletCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPalletCount")
            End If
        End Set
    End Property
    Private m_blnOrderIsFromStore As Nullable(Of Boolean)
    Public Property OrderIsFromStore As Nullable(Of Boolean)
        Get
            Return m_blnOrderIsFromStore
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderIsFromStore, value) Then
                m_blnOrderIsFromStore = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderIsFromStore")
            End If
        End Set
    End Property
    Private m_strOrderCreatedSource As String
    Public Property OrderCreatedSource As String
        Get
            Return m_strOrderCreatedSource
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderCreatedSource, value) Then
                m_strOrderCreatedSource = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCreatedSource")
            End If
        End Set
    End Property
    Private m_blnOrderIsSync As Nullable(Of Boolean)
    Public Property OrderIsSync As Nullable(Of Boolean)
        Get
            Return m_blnOrderIsSync
        End Get
        Set(value As Nullable(Of Boolean))
            ' A Nullable Boolean like OrderReady. Each move between Nothing, False and True raises
            ' the event once and marks the order dirty.
            If Not Object.Equals(m_blnOrderIsSync, value) Then
                m_blnOrderIsSync = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderIsSync")
            End If
        End Set
    End Property
    Private m_blnOrderExportedProDoc As Nullable(Of Boolean)
    Public Property OrderExportedProDoc As Nullable(Of Boolean)
        Get
            Return m_blnOrderExportedProDoc
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderExportedProDoc, value) Then
                m_blnOrderExportedProDoc = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedProDoc")
            End If
        End Set
    End Property
    Private m_dOrderExportedDateProDoc As Nullable(Of Date)
    Public Property OrderExportedDateProDoc As Nullable(Of Date)
        Get
            Return m_dOrderExportedDateProDoc
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderExportedDateProDoc, value) Then
                m_dOrderExportedDateProDoc = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedDateProDoc")
            End If
        End Set
    End Property
    Private m_blnOrderExportedSalesForce As Nullable(Of Boolean)
    Public Property OrderExportedSalesForce As Nullable(Of Boolean)
        Get
            Return m_blnOrderExportedSalesForce
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderExportedSalesForce, value) Then
                m_blnOrderExportedSalesForce = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedSalesForce")
            End If
        End Set
    End Property
    Private m_dOrderExportedDateSalesForce As Nullable(Of Date)
    Public Property OrderExportedDateSalesForce As Nullable(Of Date)
        Get
            Return m_dOrderExportedDateSalesForce
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderExportedDateSalesForce, value) Then
                m_dOrderExportedDateSalesForce = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedDateSalesForce")
            End If
        End Set
    End Property
    Private m_dOrderFirstPrintedDateTime As Nullable(Of Date)
    Public Property OrderFirstPrintedDateTime As Nullable(Of Date)
        Get
            Return m_dOrderFirstPrintedDateTime
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderFirstPrintedDateTime, value) Then
                m_dOrderFirstPrintedDateTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderFirstPrintedDateTime")
            End If
        End Set
    End Property
    Private m_strSalesForceOrderSFID As String
    Public Property SalesForceOrderSFID As String
        Get
            Return m_strSalesForceOrderSFID
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSalesForceOrderSFID, value) Then
                m_strSalesForceOrderSFID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SalesForceOrderSFID")
            End If
        End Set
    End Property
    Private m_blnIsGroupInvoicing As Nullable(Of Boolean)
    Public Property IsGroupInvoicing As Nullable(Of Boolean)
        Get
            Return m_blnIsGroupInvoicing
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnIsGroupInvoicing, value) Then
                m_blnIsGroupInvoicing = value
                m_blnIsDirty = True
                RaisePropertyChanged("IsGroupInvoicing")
            End If
        End Set
    End Property
    Private m_strOrderMYOBInv As String
    Public Property OrderMYOBInv As String
        Get
            Return m_strOrderMYOBInv
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderMYOBInv, value) Then
                m_strOrderMYOBInv = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderMYOBInv")
            End If
        End Set
    End Property
    Private m_gOrderRemoteID As Nullable(Of Guid)
    Public Property OrderRemoteID As Nullable(Of Guid)
        Get
            Return m_gOrderRemoteID
        End Get
        Set(value As Nullable(Of Guid))
            ' Guid.Empty and Nothing are different values. Assigning Guid.Empty to an unset
            ' OrderRemoteID marks the order dirty and raises the event, and assigning Nothing
            ' afterwards does so again.
            If Not Object.Equals(m_gOrderRemoteID, value) Then
                m_gOrderRemoteID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderRemoteID")
            End If
        End Set
    End Property
    Private m_decOrderCompanyDiscount As Nullable(Of Decimal)
    Public Property OrderCompanyDiscount As Nullable(Of Decimal)
        Get
            Return m_decOrderCompanyDiscount
        End Get
        Set(value As Nullable(Of Decimal))
            If Not Object.Equals(m_decOrderCompanyDiscount, value) Then
                m_decOrderCompanyDiscount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCompanyDiscount")
            End If
        End Set
    End Property
    Private m_dOrderPrintedDate As Nullable(Of Date)
    Public Property OrderPrintedDate As Nullable(Of Date)
        Get
            Return m_dOrderPrintedDate
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderPrintedDate, value) Then
                m_dOrderPrintedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPrintedDate")
            End If
        End Set
    End Property
    Private m_decOrderWeightPicked As Nullable(Of Decimal)
    Public Property OrderWeightPicked As Nullable(Of Decimal)
        Get
            Return m_decOrderWeightPicked
        End Get
        Set(value As Nullable(Of Decimal))
            If Not Object.Equals(m_decOrderWeightPicked, value) Then
                m_decOrderWeightPicked = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderWeightPicked")
            End If
        End Set
    End Property
    Private m_strOrderPurchaseOrderNo As String
    Public Property OrderPurchaseOrderNo As String
        Get
            Return m_strOrderPurchaseOrderNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPurchaseOrderNo, value) Then
                m_strOrderPurchaseOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPurchaseOrderNo")
            End If
        End Set
    End Property
    Private m_strOrderConNoteNo As String
    Public Property OrderConNoteNo As String
        Get
            Return m_strOrderConNoteNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderConNoteNo, value) Then
                m_strOrderConNoteNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderConNoteNo")
            End If
        End Set
    End Property
    Private m_blnOrderPOAUploaded As Nullable(Of Boolean)
    Public Property OrderPOAUploaded As Nullable(Of Boolean)
        Get
            Return m_blnOrderPOAUploaded
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderPOAUploaded, value) Then
                m_blnOrderPOAUploaded = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPOAUploaded")
            End If
        End Set
    End Property
    Private m_blnOrderASNUploaded As Nullable(Of Boolean)
    Public Property OrderASNUploaded As Nullable(Of Boolean)
        Get
            Return m_blnOrderASNUploaded
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderASNUploaded, value) Then
                m_blnOrderASNUploaded = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderASNUploaded")
            End If
        End Set
    End Property
    Private m_dOrderEmailedDate As Nullable(Of Date)
    Public Property OrderEmailedDate As Nullable(Of Date)
        Get
            Return m_dOrderEmailedDate
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderEmailedDate, value) Then
                m_dOrderEmailedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderEmailedDate")
            End If
        End Set
    End Property
    Private m_dOrderUpdatedDate As Nullable(Of Date)
    Public Property OrderUpdatedDate As Nullable(Of Date)
        Get
            Return m_dOrderUpdatedDate
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderUpdatedDate, value) Then
                m_dOrderUpdatedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderUpdatedDate")
            End If
        End Set
    End Property
    Private m_strOrderCurrencyCode As String
    Public Property OrderCurrencyCode As String
        Get
            Return m_strOrderCurrencyCode
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderCurrencyCode, value) Then
                m_strOrderCurrencyCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCurrencyCode")
            End If
        End Set
    End Property
    Private m_decOrderExchangeRate As Nullable(Of Decimal)
    Public Property OrderExchangeRate As Nullable(Of Decimal)
        Get
            Return m_decOrderExchangeRate
        End Get
        Set(value As Nullable(Of Decimal))
            ' A rate of 1.5 replaced by 1.5000 is equal under Decimal comparison, so the stored
            ' rate keeps its old scale and no listener hears about it. A rate of Nothing replaced
            ' by 0 is a change.
            If Not Object.Equals(m_decOrderExchangeRate, value) Then
                m_decOrderExchangeRate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRate")
            End If
        End Set
    End Property
    Private m_dOrderExchangeRateDate As Nullable(Of Date)
    Public Property OrderExchangeRateDate As Nullable(Of Date)
        Get
            Return m_dOrderExchangeRateDate
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderExchangeRateDate, value) Then
                m_dOrderExchangeRateDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRateDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The fields from here down have no property in this file, but their columns are still listed
    ''' in EscapedSelectFields. Writing one of them directly skips both m_blnIsDirty and
    ''' PropertyChanged. Such a write is invisible to change tracking and to every listener unless
    ''' that code raises and flags it itself.
    ''' </summary>
    Private m_strOrderExchangeRateDealNumber As String
    Private m_blnOrderExchangeRateLocked As Nullable(Of Boolean)
    Private m_blnOrderPOReceiveConfirmed As Nullable(Of Boolean)
    Private m_blnOrderProcessed As Nullable(Of Boolean)
    Private m_dOrderProcessedDate As Nullable(Of Date)
    Private m_blnOrderEmailed As Nullable(Of Boolean)
    Private m_strOrderASNNumber As String
    ''' <summary>
    ''' Nullable, and not reachable through a property in this file. Nothing and 0 here can only be
    ''' told apart by code that reads the field directly.
    ''' </summary>
    Private m_intIncotermID As Nullable(Of Integer)
    Private m_blnOrderEmailNotified As Nullable(Of Boolean)
    Private m_dOrderEmailNotifiedDate As Nullable(Of Date)
    Private m_blnOrderApplyFreight As Nullable(Of Boolean)
    Private m_strOrderBuyerCode As String
    Private m_strOrderSupplierCode As String
    Private m_strOrderShipToDCCode As String
    Private m_strOrderVersionNo As String
    Private m_dOrderDeliveryDate As Nullable(Of Date)
    Private m_strOrderLockMachine As String
    Private m_strOrderLockBy As String
    Private m_intPaymentTermID As Nullable(Of Integer)
    Private m_strOrderCreditDays As String

#End Region
#Region "Private variables"
    ''' <summary>
    ''' Starts False. Every setter except OrderID sets it to True on a real change, and no setter
    ''' sets it back. Changing OrderNote from "A" to "B" and then back to "A" therefore still leaves
    ''' the order dirty, even though the final value matches the original.
    ''' </summary>
    Private m_blnIsDirty As Boolean
#End Region


End Class
