#Region " Imports "

Imports System
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.ComponentModel
Imports Newtonsoft.Json


#End Region

Partial Public Class SmsOrder
    Implements INotifyPropertyChanged

#Region " Class Member Declarations "

    ''' <summary>
    ''' Starts True, so a freshly built instance counts as new until something sets it otherwise.
    ''' </summary>
    Private m_blnIsNew As Boolean = True

#End Region

#Region " Public Properties "

    Public Property OrderExchangeRateDealNumber() As String
        Get
            Return Me.m_strOrderExchangeRateDealNumber
        End Get
        Set(ByVal Value As String)
            ' Object.Equals compares strings by value, ordinal and case-sensitive, so "abc" to
            ' "ABC" counts as a change; Nothing and "" also differ, so blanking an unset field
            ' marks it dirty.
            If Not Object.Equals(Me.m_strOrderExchangeRateDealNumber, Value) Then
                ' The field is stored before the flag and the notice, so any handler that reads
                ' the property back during the notice sees the new value.
                Me.m_strOrderExchangeRateDealNumber = Value
                Me.m_blnIsDirty = True
                ' The name passed must match the property name exactly; renaming the property
                ' without this string breaks the match for anything listening by name.
                RaisePropertyChanged("OrderExchangeRateDealNumber")
            End If
        End Set
    End Property

    Public Property OrderExchangeRateLocked() As Boolean?
        Get
            Return Me.m_blnOrderExchangeRateLocked
        End Get
        Set(ByVal Value As Boolean?)
            ' Nothing and False are distinct here, so setting False on an unset flag marks the
            ' order dirty and notifies, while setting Nothing on Nothing does neither.
            If Not Object.Equals(Me.m_blnOrderExchangeRateLocked, Value) Then
                Me.m_blnOrderExchangeRateLocked = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRateLocked")
            End If
        End Set
    End Property

    Public Property OrderPOReceiveConfirmed() As Boolean?
        Get
            Return Me.m_blnOrderPOReceiveConfirmed
        End Get
        Set(ByVal Value As Boolean?)
            If Not Object.Equals(Me.m_blnOrderPOReceiveConfirmed, Value) Then
                Me.m_blnOrderPOReceiveConfirmed = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderPOReceiveConfirmed")
            End If
        End Set
    End Property

    Public Property OrderProcessed() As Boolean?
        Get
            Return Me.m_blnOrderProcessed
        End Get
        Set(ByVal Value As Boolean?)
            If Not Object.Equals(Me.m_blnOrderProcessed, Value) Then
                Me.m_blnOrderProcessed = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderProcessed")
            End If
        End Set
    End Property

    Public Property OrderProcessedDate() As Date?
        Get
            Return Me.m_dOrderProcessedDate
        End Get
        Set(ByVal Value As Date?)
            ' Date equality compares ticks only and ignores DateTimeKind, so replacing a Local
            ' value with a Utc value of the same ticks raises no change and leaves the dirty flag
            ' alone.
            If Not Object.Equals(Me.m_dOrderProcessedDate, Value) Then
                Me.m_dOrderProcessedDate = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderProcessedDate")
            End If
        End Set
    End Property

    Public Property OrderEmailed() As Boolean?
        Get
            Return Me.m_blnOrderEmailed
        End Get
        Set(ByVal Value As Boolean?)
            If Not Object.Equals(Me.m_blnOrderEmailed, Value) Then
                Me.m_blnOrderEmailed = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderEmailed")
            End If
        End Set
    End Property

    Public Property OrderASNNumber() As String
        Get
            Return Me.m_strOrderASNNumber
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me.m_strOrderASNNumber, Value) Then
                Me.m_strOrderASNNumber = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderASNNumber")
            End If
        End Set
    End Property

    Public Property IncotermID() As Integer?
        Get
            Return Me.m_intIncotermID
        End Get
        Set(ByVal Value As Integer?)
            ' Nullable integers compare by underlying value, so 5 to 5 is no change, while Nothing
            ' to 0 counts as one.
            If Not Object.Equals(Me.m_intIncotermID, Value) Then
                Me.m_intIncotermID = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("IncotermID")
            End If
        End Set
    End Property

    Public Property OrderEmailNotified() As Boolean?
        Get
            Return Me.m_blnOrderEmailNotified
        End Get
        Set(ByVal Value As Boolean?)
            If Not Object.Equals(Me.m_blnOrderEmailNotified, Value) Then
                Me.m_blnOrderEmailNotified = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderEmailNotified")
            End If
        End Set
    End Property

    Public Property OrderEmailNotifiedDate() As Date?
        Get
            Return Me.m_dOrderEmailNotifiedDate
        End Get
        Set(ByVal Value As Date?)
            If Not Object.Equals(Me.m_dOrderEmailNotifiedDate, Value) Then
                Me.m_dOrderEmailNotifiedDate = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderEmailNotifiedDate")
            End If
        End Set
    End Property

    Public Property OrderApplyFreight() As Boolean?
        Get
            Return Me.m_blnOrderApplyFreight
        End Get
        Set(ByVal Value As Boolean?)
            If Not Object.Equals(Me.m_blnOrderApplyFreight, Value) Then
                Me.m_blnOrderApplyFreight = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderApplyFreight")
            End If
        End Set
    End Property

    Public Property OrderBuyerCode() As String
        Get
            Return Me.m_strOrderBuyerCode
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me.m_strOrderBuyerCode, Value) Then
                Me.m_strOrderBuyerCode = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderBuyerCode")
            End If
        End Set
    End Property

    Public Property OrderSupplierCode() As String
        Get
            Return Me.m_strOrderSupplierCode
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me.m_strOrderSupplierCode, Value) Then
                Me.m_strOrderSupplierCode = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderSupplierCode")
            End If
        End Set
    End Property

    Public Property OrderShipToDCCode() As String
        Get
            Return Me.m_strOrderShipToDCCode
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me.m_strOrderShipToDCCode, Value) Then
                Me.m_strOrderShipToDCCode = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderShipToDCCode")
            End If
        End Set
    End Property

    Public Property OrderVersionNo() As String
        Get
            Return Me.m_strOrderVersionNo
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me.m_strOrderVersionNo, Value) Then
                Me.m_strOrderVersionNo = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderVersionNo")
            End If
        End Set
    End Property

    Public Property OrderDeliveryDate() As Date?
        Get
            Return Me.m_dOrderDeliveryDate
        End Get
        Set(ByVal Value As Date?)
            If Not Object.Equals(Me.m_dOrderDeliveryDate, Value) Then
                Me.m_dOrderDeliveryDate = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderDeliveryDate")
            End If
        End Set
    End Property

    Public Property OrderLockMachine() As String
        Get
            Return Me.m_strOrderLockMachine
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me.m_strOrderLockMachine, Value) Then
                Me.m_strOrderLockMachine = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderLockMachine")
            End If
        End Set
    End Property

    Public Property OrderLockBy() As String
        Get
            Return Me.m_strOrderLockBy
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me.m_strOrderLockBy, Value) Then
                Me.m_strOrderLockBy = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderLockBy")
            End If
        End Set
    End Property

    Public Property PaymentTermID() As Integer?
        Get
            Return Me.m_intPaymentTermID
        End Get
        Set(ByVal Value As Integer?)
            If Not Object.Equals(Me.m_intPaymentTermID, Value) Then
                Me.m_intPaymentTermID = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("PaymentTermID")
            End If
        End Set
    End Property

    Public Property OrderCreditDays() As String
        Get
            Return Me.m_strOrderCreditDays
        End Get
        Set(ByVal Value As String)
            ' Credit days compare as text, so "30" to "030" counts as a change even though the
            ' numbers agree.
            If Not Object.Equals(Me.m_strOrderCreditDays, Value) Then
                Me.m_strOrderCreditDays = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderCreditDays")
            End If
        End Set
    End Property

#End Region

End Class
