' Maps one row of the [Orders] table to an observable object and moves it to and from SQL Server,
' either one row at a time or in bulk. Values come in from a data reader, read either by fixed
' column position or by name through Ordinals. They go out through positional command parameters
' or a DataRow. Setters raise PropertyChanged and set m_blnIsDirty, while m_blnIsNew decides
' between insert and update. Bulk save, sync and delete stage rows in the session temp table
' [#Source] with SqlBulkCopy, run one MERGE or DELETE join against [Orders], map generated keys
' back through a row index, and drop the temp table in a Finally block.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System
Imports System.Data
Imports System.IO
Imports System.Linq
Imports Valtatia.PropertyGridEditors
Imports System.Threading.Tasks
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json

Partial Public Class SmsOrder
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Command timeout in seconds, applied to every SqlCommand this class builds, including the
    ''' temp table create and drop statements. The SqlBulkCopy instances are not given this value
    ''' and keep their own default timeout.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30
    ''' <summary>
    ''' Name of the extra staging column that carries each record's dirty flag. It is the last
    ''' column of both the DataTable from CreateBulkMergeTable and the merge version of [#Source],
    ''' and the MERGE built by CreateBulkMerge updates a matched row only where it is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"
#Region "Member vars and properties"
    ''' <summary>
    ''' Bracketed names of the 85 [Orders] columns, in the same order as the select list in
    ''' CreateSelect. That is also the order in which the protected positional constructor reads
    ''' columns by index, so both lists must change together.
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
    ''' Raised through RaisePropertyChanged by the setters, and only when the stored value actually
    ''' changes, so bound listeners see one notification per real change.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Key of the row, which stays 0 on a new object until an insert or merge assigns the server's
    ''' value. It is index 0 for reading, for the update command and for the merge row. It is never
    ''' sent to the insert command because the server supplies it.
    ''' </summary>
    Private m_intOrderID As Integer
    Public Property OrderID As Integer
        Get
            Return m_intOrderID
        End Get
        Set(value As Integer)
            ' Unlike the other setters, this one leaves m_blnIsDirty alone. Writing back a
            ' server-generated key after Save or a bulk merge therefore does not queue the record
            ' for another update, but it still notifies listeners of the new key.
            If Not Object.Equals(m_intOrderID, value) Then
                m_intOrderID = value
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 1 for reading, updating and merging, and index 0 in the insert command. In every
    ''' column below, the update and merge index equals the reader index and the insert index is one
    ''' lower, because OrderID is left out of the insert. Read without a DBNull check, so the column
    ''' is expected to be non-NULL.
    ''' </summary>
    Private m_intEmployeeID As Integer
    Public Property EmployeeID As Integer
        Get
            Return m_intEmployeeID
        End Get
        Set(value As Integer)
            ' Object.Equals compares the boxed old and new values, so assigning an equal value
            ' neither marks the record dirty nor raises PropertyChanged. Every setter below
            ' repeats this check, then sets the dirty flag and notifies under the property's own
            ' name.
            If Not Object.Equals(m_intEmployeeID, value) Then
                m_intEmployeeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmployeeID")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 2 for reading, updating and merging, 1 in the insert command. Sent and staged as
    ''' DATETIME. An unset Date holds Date.MinValue, which is below the lowest value DATETIME
    ''' accepts, so this must be set before any save. Fractional seconds are rounded to DATETIME's
    ''' coarser steps on the way in.
    ''' </summary>
    Private m_dOrderedDate As Date
    Public Property OrderedDate As Date
        Get
            Return m_dOrderedDate
        End Get
        Set(value As Date)
            If Not Object.Equals(m_dOrderedDate, value) Then
                m_dOrderedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderedDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 3 for reading, updating and merging, 2 in the insert command, VARCHAR. It is read with
    ''' a plain cast and written without null mapping: Nothing is handed to the parameter as is
    ''' rather than turned into DBNull.Value, unlike the nullable string columns further down.
    ''' </summary>
    Private m_strOrderInstructions As String
    Public Property OrderInstructions As String
        Get
            Return m_strOrderInstructions
        End Get
        Set(value As String)
            ' Strings compare by value here, so assigning equal text held in a different instance
            ' changes nothing. Nothing and an empty string count as different, so switching
            ' between them does flag the record.
            If Not Object.Equals(m_strOrderInstructions, value) Then
                m_strOrderInstructions = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderInstructions")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 4 for reading, updating and merging, 3 in the insert command, BIT. Non-nullable, so a
    ''' new object holds False until it is set, and False is what an insert writes if nobody sets
    ''' it.
    ''' </summary>
    Private m_blnOrderPackaged As Boolean
    Public Property OrderPackaged As Boolean
        Get
            Return m_blnOrderPackaged
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderPackaged, value) Then
                m_blnOrderPackaged = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPackaged")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 5 for reading, updating and merging, 4 in the insert command, BIT. Read without a
    ''' DBNull check by both constructors, so the column is expected to be non-NULL.
    ''' </summary>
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
    ''' <summary>
    ''' Index 6 for reading, updating and merging, 5 in the insert command, DATETIME. Non-nullable
    ''' like OrderedDate, so the same Date.MinValue limit applies when it is left unset on a new
    ''' record.
    ''' </summary>
    Private m_dOrderCheckoutDate As Date
    Public Property OrderCheckoutDate As Date
        Get
            Return m_dOrderCheckoutDate
        End Get
        Set(value As Date)
            If Not Object.Equals(m_dOrderCheckoutDate, value) Then
                m_dOrderCheckoutDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCheckoutDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 7 for reading, updating and merging, 6 in the insert command, BIT. Expected non-NULL
    ''' by both constructors, and always written as True or False.
    ''' </summary>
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
    ''' <summary>
    ''' Index 8 for reading, updating and merging, 7 in the insert command, VARCHAR. Read with a
    ''' plain cast, so the column is expected to be non-NULL. Written without DBNull mapping, like
    ''' OrderInstructions.
    ''' </summary>
    Private m_strOrderNo As String
    Public Property OrderNo As String
        Get
            Return m_strOrderNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderNo, value) Then
                m_strOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderNo")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 9 for reading, updating and merging, 8 in the insert command, BIT. Non-nullable and
    ''' read without a DBNull check.
    ''' </summary>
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
    ''' <summary>
    ''' Index 10 for reading, updating and merging, 9 in the insert command, INT. This is the first
    ''' nullable column: DBNull reads as an empty Integer? and an empty value is written back as
    ''' DBNull.Value, so a NULL survives a load and save round trip unchanged.
    ''' </summary>
    Private m_intCompanyID As Nullable(Of Integer)
    Public Property CompanyID As Nullable(Of Integer)
        Get
            Return m_intCompanyID
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 11 for reading, updating and merging, 10 in the insert command, VARCHAR. Read and
    ''' written without null mapping, the same as OrderInstructions and OrderNo.
    ''' </summary>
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
    ''' <summary>
    ''' Index 12 for reading, updating and merging, 11 in the insert command, BIT. This is the last
    ''' column the positional constructor reads without a DBNull check.
    ''' </summary>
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
    ''' <summary>
    ''' Index 13 for reading, updating and merging, 12 in the insert command, VARCHAR. DBNull reads
    ''' as Nothing and Nothing is written as DBNull.Value, the pattern every nullable string column
    ''' from here on follows.
    ''' </summary>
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
    ''' <summary>
    ''' Index 14 for reading, updating and merging, 13 in the insert command. A three-state BIT
    ''' where an empty value stands for NULL.
    ''' </summary>
    Private m_blnOrderReady As Nullable(Of Boolean)
    Public Property OrderReady As Nullable(Of Boolean)
        Get
            Return m_blnOrderReady
        End Get
        Set(value As Nullable(Of Boolean))
            ' Boxing an empty Nullable yields Nothing, so Object.Equals treats two empty values as
            ' equal. For example, going from Nothing to False or from True to Nothing flags the
            ' record, while assigning Nothing over Nothing does not.
            If Not Object.Equals(m_blnOrderReady, value) Then
                m_blnOrderReady = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderReady")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 15 for reading, updating and merging, 14 in the insert command. Nullable BIT, with an
    ''' empty value written as NULL.
    ''' </summary>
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
    ''' <summary>
    ''' Index 16 for reading, updating and merging, 15 in the insert command. Nullable INT, read
    ''' with CInt on the name-based path and with a direct cast on the positional path.
    ''' </summary>
    Private m_intOrderHookCount As Nullable(Of Integer)
    Public Property OrderHookCount As Nullable(Of Integer)
        Get
            Return m_intOrderHookCount
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intOrderHookCount, value) Then
                m_intOrderHookCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderHookCount")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 17 for reading, updating and merging, 16 in the insert command. Nullable INT, with an
    ''' empty value written as NULL.
    ''' </summary>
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
    ''' <summary>
    ''' Index 18 for reading, updating and merging, 17 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 19 for reading, updating and merging, 18 in the insert command, DATETIME. Being
    ''' nullable, it can stay empty on a new record, unlike OrderedDate, and is then written as
    ''' NULL.
    ''' </summary>
    Private m_dOrderLockDateTime As Nullable(Of Date)
    Public Property OrderLockDateTime As Nullable(Of Date)
        Get
            Return m_dOrderLockDateTime
        End Get
        Set(value As Nullable(Of Date))
            If Not Object.Equals(m_dOrderLockDateTime, value) Then
                m_dOrderLockDateTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLockDateTime")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 20 for reading, updating and merging, 19 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 21 for reading, updating and merging, 20 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 22 for reading, updating and merging, 21 in the insert command. Nullable DATETIME.
    ''' </summary>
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
    ''' <summary>
    ''' Index 23 for reading, updating and merging, 22 in the insert command. Decimal? sent as
    ''' SqlDbType.Decimal on the single-row path, and staged in [#Source] as DECIMAL(29,9), up to 20
    ''' integer and 9 fractional digits, on the bulk path.
    ''' </summary>
    Private m_decOrderItemsOrdered As Nullable(Of Decimal)
    Public Property OrderItemsOrdered As Nullable(Of Decimal)
        Get
            Return m_decOrderItemsOrdered
        End Get
        Set(value As Nullable(Of Decimal))
            If Not Object.Equals(m_decOrderItemsOrdered, value) Then
                m_decOrderItemsOrdered = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemsOrdered")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 24 for reading, updating and merging, 23 in the insert command. Nullable decimal,
    ''' staged as DECIMAL(29,9) for bulk merges.
    ''' </summary>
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
    ''' <summary>
    ''' Index 25 for reading, updating and merging, 24 in the insert command. Nullable decimal,
    ''' staged as DECIMAL(29,9) for bulk merges.
    ''' </summary>
    Private m_decOrderTotal As Nullable(Of Decimal)
    Public Property OrderTotal As Nullable(Of Decimal)
        Get
            Return m_decOrderTotal
        End Get
        Set(value As Nullable(Of Decimal))
            If Not Object.Equals(m_decOrderTotal, value) Then
                m_decOrderTotal = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTotal")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 26 for reading, updating and merging, 25 in the insert command. Nullable VARCHAR
    ''' string: Nothing maps to NULL in both directions.
    ''' </summary>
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
    ''' <summary>
    ''' Index 27 for reading, updating and merging, 26 in the insert command. Nullable VARCHAR
    ''' string.
    ''' </summary>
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
    ''' <summary>
    ''' Index 28 for reading, updating and merging, 27 in the insert command. Nullable INT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 29 for reading, updating and merging, 28 in the insert command. Nullable INT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 30 for reading, updating and merging, 29 in the insert command. Nullable INT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 31 for reading, updating and merging, 30 in the insert command. The only SMALLMONEY
    ''' column, both as a parameter and in [#Source]. Values outside that type's range fail on
    ''' write, and digits beyond four decimal places do not survive.
    ''' </summary>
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
    ''' <summary>
    ''' Index 32 for reading, updating and merging, 31 in the insert command. Nullable INT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 33 for reading, updating and merging, 32 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 34 for reading, updating and merging, 33 in the insert command. Nullable DATETIME.
    ''' </summary>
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
    ''' <summary>
    ''' Index 35 for reading, updating and merging, 34 in the insert command. The first NVARCHAR
    ''' column, so it keeps Unicode text; the VARCHAR columns are sent as non-Unicode.
    ''' </summary>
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
    ''' <summary>
    ''' Index 36 for reading, updating and merging, 35 in the insert command. Nullable decimal,
    ''' staged as DECIMAL(29,9).
    ''' </summary>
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
    ''' <summary>
    ''' Index 37 for reading, updating and merging, 36 in the insert command. Held as Decimal?
    ''' despite its name, and staged as DECIMAL(29,9) like the amounts.
    ''' </summary>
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
    ''' <summary>
    ''' Index 38 for reading, updating and merging, 37 in the insert command. Nullable INT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 39 for reading, updating and merging, 38 in the insert command. Nullable INT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 40 for reading, updating and merging, 39 in the insert command. Nullable INT.
    ''' </summary>
    Private m_intOrderPalletCount As Nullable(Of Integer)
    Public Property OrderPalletCount As Nullable(Of Integer)
        Get
            Return m_intOrderPalletCount
        End Get
        Set(value As Nullable(Of Integer))
            If Not Object.Equals(m_intOrderPalletCount, value) Then
                m_intOrderPalletCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPalletCount")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 41 for reading, updating and merging, 40 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 42 for reading, updating and merging, 41 in the insert command. Nullable NVARCHAR
    ''' string.
    ''' </summary>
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
    ''' <summary>
    ''' Index 43 for reading, updating and merging, 42 in the insert command. Nullable BIT.
    ''' </summary>
    Private m_blnOrderIsSync As Nullable(Of Boolean)
    Public Property OrderIsSync As Nullable(Of Boolean)
        Get
            Return m_blnOrderIsSync
        End Get
        Set(value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnOrderIsSync, value) Then
                m_blnOrderIsSync = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderIsSync")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 44 for reading, updating and merging, 43 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 45 for reading, updating and merging, 44 in the insert command. Nullable DATETIME.
    ''' </summary>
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
    ''' <summary>
    ''' Index 46 for reading, updating and merging, 45 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 47 for reading, updating and merging, 46 in the insert command. Nullable DATETIME.
    ''' </summary>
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
    ''' <summary>
    ''' Index 48 for reading, updating and merging, 47 in the insert command. Nullable DATETIME.
    ''' </summary>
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
    ''' <summary>
    ''' Index 49 for reading, updating and merging, 48 in the insert command. Nullable NVARCHAR
    ''' string.
    ''' </summary>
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
    ''' <summary>
    ''' Index 50 for reading, updating and merging, 49 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 51 for reading, updating and merging, 50 in the insert command. Nullable NVARCHAR
    ''' string.
    ''' </summary>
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
    ''' <summary>
    ''' Index 52 for reading, updating and merging, 51 in the insert command. Guid? mapped to
    ''' UNIQUEIDENTIFIER, with an empty value written as NULL.
    ''' </summary>
    Private m_gOrderRemoteID As Nullable(Of Guid)
    Public Property OrderRemoteID As Nullable(Of Guid)
        Get
            Return m_gOrderRemoteID
        End Get
        Set(value As Nullable(Of Guid))
            If Not Object.Equals(m_gOrderRemoteID, value) Then
                m_gOrderRemoteID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderRemoteID")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 53 for reading, updating and merging, 52 in the insert command. Sent as Decimal and
    ''' staged as DECIMAL(29,9), unlike OrderDiscount, which goes through SMALLMONEY.
    ''' </summary>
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
    ''' <summary>
    ''' Index 54 for reading, updating and merging, 53 in the insert command. Nullable DATETIME.
    ''' </summary>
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
    ''' <summary>
    ''' Index 55 for reading, updating and merging, 54 in the insert command. Nullable decimal,
    ''' staged as DECIMAL(29,9).
    ''' </summary>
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
    ''' <summary>
    ''' Index 56 for reading, updating and merging, 55 in the insert command. Nullable NVARCHAR
    ''' string.
    ''' </summary>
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
    ''' <summary>
    ''' Index 57 for reading, updating and merging, 56 in the insert command. Nullable NVARCHAR
    ''' string.
    ''' </summary>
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
    ''' <summary>
    ''' Index 58 for reading, updating and merging, 57 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 59 for reading, updating and merging, 58 in the insert command. Nullable BIT.
    ''' </summary>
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
    ''' <summary>
    ''' Index 60 for reading, updating and merging, 59 in the insert command. Nullable DATETIME.
    ''' </summary>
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
    ''' <summary>
    ''' Index 61 for reading, updating and merging, 60 in the insert command. Nullable DATETIME,
    ''' written only from this field; nothing in this class stamps it automatically on save.
    ''' </summary>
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
    ''' <summary>
    ''' Index 62 for reading, updating and merging, 61 in the insert command. Nullable VARCHAR
    ''' string.
    ''' </summary>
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
    ''' <summary>
    ''' Index 63 for reading, updating and merging, 62 in the insert command. Nullable decimal,
    ''' staged as DECIMAL(29,9).
    ''' </summary>
    Private m_decOrderExchangeRate As Nullable(Of Decimal)
    Public Property OrderExchangeRate As Nullable(Of Decimal)
        Get
            Return m_decOrderExchangeRate
        End Get
        Set(value As Nullable(Of Decimal))
            If Not Object.Equals(m_decOrderExchangeRate, value) Then
                m_decOrderExchangeRate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Index 64 for reading, updating and merging, 63 in the insert command. Nullable DATETIME.
    ''' </summary>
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
    ''' Backing fields for reader columns 65 to 84, which are insert indexes 64 to 83. Their
    ''' properties sit further down in the class and follow the same change check, dirty flag and
    ''' notification pattern as the ones above.
    ''' </summary>
    Private m_strOrderExchangeRateDealNumber As String
    Private m_blnOrderExchangeRateLocked As Nullable(Of Boolean)
    Private m_blnOrderPOReceiveConfirmed As Nullable(Of Boolean)
    Private m_blnOrderProcessed As Nullable(Of Boolean)
    Private m_dOrderProcessedDate As Nullable(Of Date)
    Private m_blnOrderEmailed As Nullable(Of Boolean)
    Private m_strOrderASNNumber As String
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
    ''' Set by every property setter except OrderID's when a value changes. It is cleared after a
    ''' successful Save, SaveAsync or bulk merge. Save skips the update while it is False, and
    ''' SetRowMerge copies it into the __MODIFIED__ column so the bulk MERGE updates only flagged
    ''' rows.
    ''' </summary>
    Private m_blnIsDirty As Boolean
#End Region



#Region " Declarations "

#End Region

#Region " Methods "
#Region " General "

    ''' <summary>
    ''' Positional loader used by LoadFromCommand, LoadFromCommandList and their async forms: column
    ''' i of the current row must be the i-th name in CreateSelect's column list. Columns 0 to 12,
    ''' apart from CompanyID, are cast directly and expected non-NULL. Every later column is tested
    ''' with IsDBNull first, so NULL becomes Nothing or an empty nullable. The reader must already
    ''' be positioned on a row.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)

        m_intOrderID = CType(drReader.Item(0), Integer)
        m_intEmployeeID = CType(drReader.Item(1), Integer)
        m_dOrderedDate = CType(drReader.Item(2), Date)
        m_strOrderInstructions = CType(drReader.Item(3), String)
        m_blnOrderPackaged = CType(drReader.Item(4), Boolean)
        m_blnOrderPickup = CType(drReader.Item(5), Boolean)
        m_dOrderCheckoutDate = CType(drReader.Item(6), Date)
        m_blnOrderInactive = CType(drReader.Item(7), Boolean)
        m_strOrderNo = CType(drReader.Item(8), String)
        m_blnOrderHalfPackaged = CType(drReader.Item(9), Boolean)
        ' CompanyID is the one nullable column inside the leading block, hence the IsDBNull test
        ' in the middle of the direct casts.
        m_intCompanyID = If(Not drReader.IsDBNull(10), CType(drReader.Item(10), Integer), New Integer?)
        m_strOrderNote = CType(drReader.Item(11), String)
        m_blnOrderDelivery = CType(drReader.Item(12), Boolean)
        ' vbNullString is Nothing, so a NULL string column loads as Nothing rather than an empty
        ' string, and the writers turn Nothing back into DBNull.
        m_strOrderAccountID = CType(If(drReader.IsDBNull(13), vbNullString, drReader.Item(13)), String)
        m_blnOrderReady = If(Not drReader.IsDBNull(14), CType(drReader.Item(14), Boolean), New Boolean?)
        m_blnOrderExported = If(Not drReader.IsDBNull(15), CType(drReader.Item(15), Boolean), New Boolean?)
        m_intOrderHookCount = If(Not drReader.IsDBNull(16), CType(drReader.Item(16), Integer), New Integer?)
        m_intOrderCartonCount = If(Not drReader.IsDBNull(17), CType(drReader.Item(17), Integer), New Integer?)
        m_blnOrderSlip = If(Not drReader.IsDBNull(18), CType(drReader.Item(18), Boolean), New Boolean?)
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
        ' SqlDataReader returns a UNIQUEIDENTIFIER column as a boxed Guid, so the cast only
        ' unboxes it.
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
        m_strOrderCreditDays = CType(If(drReader.IsDBNull(84), vbNullString, drReader.Item(84)), String)

    End Sub

#End Region
#End Region


#Region " Constructors "
    ''' <summary>
    ''' Name-based loader. Ordinals holds each column's position in this reader, or -1 when the
    ''' reader lacks the column, and any field whose ordinal is -1 is skipped and keeps its default
    ''' (0, False, Date.MinValue, Nothing or an empty nullable). This lets a query return a subset
    ''' of the columns, in any order or under a name prefix.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        'This constructor initialises from a data reader
        With oOrdinals
            If .FieldOrderID > -1 Then
                ' CInt and the other conversion keywords convert rather than only unbox, so a
                ' column of a different numeric type is still accepted. A DBNull in one of these
                ' non-nullable columns cannot be converted, so those columns are expected to hold
                ' values.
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
                ' CType(Nothing, Integer?) gives an empty nullable. A bare Nothing in this If
                ' would take the Integer type of the other branch and become 0, losing the NULL.
                m_intCompanyID = If(drReader.IsDBNull(.FieldCompanyID), CType(Nothing, Integer?), CInt(drReader(.FieldCompanyID)))
            End If
            If .FieldOrderNote > -1 Then
                m_strOrderNote = CStr(drReader(.FieldOrderNote))
            End If
            If .FieldOrderDelivery > -1 Then
                m_blnOrderDelivery = CBool(drReader(.FieldOrderDelivery))
            End If
            If .FieldOrderAccountID > -1 Then
                ' For strings a bare Nothing is enough, since CStr(Nothing) stays Nothing.
                m_strOrderAccountID = CStr(If(drReader.IsDBNull(.FieldOrderAccountID), Nothing, drReader(.FieldOrderAccountID)))
            End If
            If .FieldOrderReady > -1 Then
                m_blnOrderReady = If(drReader.IsDBNull(.FieldOrderReady), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderReady)))
            End If
            If .FieldOrderExported > -1 Then
                m_blnOrderExported = If(drReader.IsDBNull(.FieldOrderExported), CType(Nothing, Boolean?), CBool(drReader(.FieldOrderExported)))
            End If
            If .FieldOrderHookCount > -1 Then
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
                ' Guid has no conversion keyword of its own, so CType unboxes the reader value
                ' directly.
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
                m_strOrderCreditDays = CStr(If(drReader.IsDBNull(.FieldOrderCreditDays), Nothing, drReader(.FieldOrderCreditDays)))
            End If
        End With
    End Sub
#End Region



#Region "Members"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Shared by every setter. Handlers attached to PropertyChanged run synchronously on the
    ''' caller's thread before the setter returns.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

    ''' <summary>
    ''' Fills the command built by CreateInsert by position, so index n must be the n-th parameter
    ''' added there. OrderID is left out, so each index is one below the column's reader index:
    ''' EmployeeID is 0 and OrderCreditDays is 83. Empty nullables and Nothing in nullable string
    ''' columns become DBNull.Value, so the INSERT writes NULL for them.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As System.Data.SqlClient.SqlCommand)

        scCommand.Parameters.Item(0).Value = Me.m_intEmployeeID
        scCommand.Parameters.Item(1).Value = Me.m_dOrderedDate
        ' Non-nullable string columns are assigned directly, so Nothing reaches the parameter
        ' without being converted to DBNull.
        scCommand.Parameters.Item(2).Value = Me.m_strOrderInstructions
        scCommand.Parameters.Item(3).Value = Me.m_blnOrderPackaged
        scCommand.Parameters.Item(4).Value = Me.m_blnOrderPickup
        scCommand.Parameters.Item(5).Value = Me.m_dOrderCheckoutDate
        scCommand.Parameters.Item(6).Value = Me.m_blnOrderInactive
        scCommand.Parameters.Item(7).Value = Me.m_strOrderNo
        scCommand.Parameters.Item(8).Value = Me.m_blnOrderHalfPackaged
        ' An If that mixes a value branch with DBNull.Value types its result as Object, so the
        ' parameter receives the plain boxed Integer from .Value.
        scCommand.Parameters.Item(9).Value = If(Me.m_intCompanyID.HasValue, Me.m_intCompanyID.Value, DBNull.Value)
        scCommand.Parameters.Item(10).Value = Me.m_strOrderNote
        scCommand.Parameters.Item(11).Value = Me.m_blnOrderDelivery
        ' String columns test for Nothing instead of HasValue; an empty string is a value and is
        ' written as an empty string, not as NULL.
        scCommand.Parameters.Item(12).Value = If(Me.m_strOrderAccountID IsNot Nothing, Me.m_strOrderAccountID, DBNull.Value)
        scCommand.Parameters.Item(13).Value = If(Me.m_blnOrderReady.HasValue, Me.m_blnOrderReady.Value, DBNull.Value)
        scCommand.Parameters.Item(14).Value = If(Me.m_blnOrderExported.HasValue, Me.m_blnOrderExported.Value, DBNull.Value)
        scCommand.Parameters.Item(15).Value = If(Me.m_intOrderHookCount.HasValue, Me.m_intOrderHookCount.Value, DBNull.Value)
        scCommand.Parameters.Item(16).Value = If(Me.m_intOrderCartonCount.HasValue, Me.m_intOrderCartonCount.Value, DBNull.Value)
        scCommand.Parameters.Item(17).Value = If(Me.m_blnOrderSlip.HasValue, Me.m_blnOrderSlip.Value, DBNull.Value)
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
        scCommand.Parameters.Item(83).Value = If(Me.m_strOrderCreditDays IsNot Nothing, Me.m_strOrderCreditDays, DBNull.Value)

    End Sub

#End Region


	Protected Sub SetParamsUpdate(ByVal scCommand As System.Data.SqlClient.SqlCommand)
        ' The key feeds the WHERE clause of the UPDATE; the columns that follow overwrite every
        ' column of that row.
        scCommand.Parameters(0).Value = m_intOrderID
        scCommand.Parameters(1).Value = m_intEmployeeID
        scCommand.Parameters(2).Value = m_dOrderedDate
        scCommand.Parameters(3).Value = m_strOrderInstructions
        scCommand.Parameters(4).Value = m_blnOrderPackaged
        scCommand.Parameters(5).Value = m_blnOrderPickup
        scCommand.Parameters(6).Value = m_dOrderCheckoutDate
        scCommand.Parameters(7).Value = m_blnOrderInactive
        scCommand.Parameters(8).Value = m_strOrderNo
        scCommand.Parameters(9).Value = m_blnOrderHalfPackaged
        ' Boxing a Nullable that has a value stores the underlying Integer, so the parameter
        ' receives the same value SetParamsInsert passes through .Value.
        scCommand.Parameters(10).Value = If(m_intCompanyID.HasValue, CType(m_intCompanyID, Object), DBNull.Value)
        scCommand.Parameters(11).Value = m_strOrderNote
        scCommand.Parameters(12).Value = m_blnOrderDelivery
        ' Nothing is written as NULL, and any other string, empty ones included, is sent as text.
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
        scCommand.Parameters(84).Value = If(m_strOrderCreditDays Is Nothing, DBNull.Value, CType(m_strOrderCreditDays, Object))
	End Sub
	
	Protected Sub SetParamsDelete(ByVal scCommand As System.Data.SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_intOrderID
	End Sub


#Region "Methods"

  ''' <summary>
  ''' Writes this record into a row laid out by CreateBulkMergeTable: columns 0 to 84 follow the
  ''' reader order, empty values become DBNull, and column 85 is the __MODIFIED__ flag taken from
  ''' m_blnIsDirty. OrderID is always written, so an unsaved record stages 0, which the MERGE
  ''' inserts unless [Orders] holds a row keyed 0.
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
    ' DataRow fields take DBNull.Value for NULL; the If yields Object, so either the Integer or
    ' DBNull is stored.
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
    ' [__MODIFIED__] is NOT NULL in [#Source], and a Boolean always supplies a value. The MERGE's
    ' matched branch updates only rows where it is True.
    drRow(85) = m_blnIsDirty
  End Sub

  ''' <summary>
  ''' Fills the single key column of the CreateBulkDeleteTable layout; the bulk delete joins on
  ''' nothing else.
  ''' </summary>
  Protected Sub SetRowDelete(drRow As DataRow)
    drRow(0) = m_intOrderID
  End Sub

  ''' <summary>
  ''' Runs SELECT COUNT(*) over the whole table. ExecuteScalar returns the count as the first column
  ''' of the only row, and CInt unboxes it.
  ''' </summary>
  Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
    Using cmCommand As SqlCommand = CreateCount(scConnection:=scConnection, stTransaction:=stTransaction)
      Return CInt(LoadFromScalar(cmCommand))
    End Using
  End Function


  ''' <summary>
  ''' Returns every row of [Orders] with no filter and no ORDER BY, so the row order is whatever the
  ''' server returns.
  ''' </summary>
  Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of SmsOrder)
    Using cmCommand As SqlCommand = CreateSelect(scConnection:=scConnection, stTransaction:=stTransaction)
      Return LoadFromCommandList(cmCommand)
    End Using
  End Function

  ''' <summary>
  ''' The key is passed as a typed INT parameter. Nothing comes back when no row has that OrderID,
  ''' and only the first row would be read if several matched.
  ''' </summary>
  Public Shared Function LoadByID(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As SmsOrder
    Using cmCommand As SqlCommand = CreateSelect(New String() {"[OrderID] = @OrderID"},
                                                 New SqlParameter() {CreateParam("@OrderID", SqlDbType.Int, intOrderID)},
                                                 scConnection:=scConnection, stTransaction:=stTransaction)
      Return LoadFromCommand(cmCommand)
    End Using
  End Function

  ''' <summary>
  ''' Inserts while m_blnIsNew is True, otherwise updates only when m_blnIsDirty is True, and does
  ''' nothing for a clean saved record. The flags are cleared only after the command returns, so a
  ''' failed insert or update leaves them as they were and the next Save tries again.
  ''' </summary>
  Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
    If m_blnIsNew Then
      Using cmCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(cmCommand)
        ' ExecuteScalar returns the first column of the first row of SELECT * FROM @Output, which
        ' is the key the server generated. Assigning it through the property raises
        ' PropertyChanged for OrderID without marking the record dirty.
        Me.OrderID = CInt(cmCommand.ExecuteScalar())
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using cmCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(cmCommand)
        cmCommand.ExecuteNonQuery()
        ' m_blnIsNew is already False on this branch; clearing it again keeps both branches ending
        ' in the same state.
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Skips records still flagged new, since there is no stored row to remove by their key. It
  ''' leaves m_blnIsNew and m_blnIsDirty unchanged after the delete.
  ''' </summary>
  Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
    If Not m_blnIsNew Then
      Using dmCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(dmCommand)
        dmCommand.ExecuteNonQuery()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Collects only the new or dirty records, in list order, and merges them with insert and update
  ''' enabled and delete off, so rows not in the list stay untouched. With nothing to save, the temp
  ''' table is still created, an empty MERGE runs and the returned Changes are all zero.
  ''' </summary>
  Public Shared Function Save(lstRecords As List(Of SmsOrder),
                              scConnection As SqlConnection,
                              Optional stTransaction As SqlTransaction = Nothing) As Changes
    Dim llDirtyItems As New LinkedList(Of SmsOrder)
    For Each rcTemp As SmsOrder In lstRecords
      ' Both flags count: a new record needs an insert even if no setter ran, and a saved record
      ' is sent only once a setter has flagged it.
      If rcTemp.m_blnIsNew OrElse rcTemp.m_blnIsDirty Then
        llDirtyItems.AddLast(rcTemp)
      End If
    Next

    ' The array order fixes each record's __RecordIndex__ in [#Source], which ProcessMerge uses to
    ' write new keys back to the right object.
    Return BulkMerge(llDirtyItems.ToArray, True, True, False, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Sends every record, dirty or not, with insert, update and delete all enabled and no partition
  ''' fields. Afterwards [Orders] holds only rows matching the listed records: unlisted rows are
  ''' deleted, clean listed rows are matched but left as stored, and new or dirty ones are written.
  ''' </summary>
  Public Shared Function Sync(lstRecords As List(Of SmsOrder),
                              scConnection As SqlConnection,
                              Optional stTransaction As SqlTransaction = Nothing) As Changes
    Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Deletes by key in one statement and returns the number of rows removed. Records never saved
  ''' stage their OrderID of 0, and no record's flags are changed.
  ''' </summary>
  Public Shared Function Delete(lstRecords As List(Of SmsOrder),
                                scConnection As SqlConnection,
                                Optional stTransaction As SqlTransaction = Nothing) As Integer
    Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Creates [#Source] before the Try, so a failed create leaves nothing to drop; once the table
  ''' exists, the Finally drops it even if the upload or MERGE fails. The record flags are cleared
  ''' only when everything succeeded, so after a failure the records can be sent again. Because the
  ''' temp table name is fixed, bulk operations cannot overlap on one connection.
  ''' </summary>
  Private Shared Function BulkMerge(atRecords() As SmsOrder,
                                    blnInsert As Boolean,
                                    blnUpdate As Boolean,
                                    blnDelete As Boolean,
                                    scConnection As SqlConnection,
                                    stTransaction As SqlTransaction) As Changes
    'create the source Temp table
    CreateMergeSourceTempTable(scConnection, stTransaction)
    ' Assigned only inside the Try; reaching the Return means ProcessMerge completed.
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
      ' Temp tables last as long as the session, so without this drop a later bulk call on the
      ' same open connection could not create [#Source] again.
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    'set the state of the objects
    For Each rcTemp As SmsOrder In atRecords
      ' Runs for every record passed in, including the clean ones Sync sends, so after a merge
      ' none is flagged new or dirty.
      rcTemp.m_blnIsNew = False
      rcTemp.m_blnIsDirty = False
    Next

    Return chResult
  End Function

  ''' <summary>
  ''' Stages only the keys in a one-column [#Source], then deletes every [Orders] row that joins to
  ''' them. The result counts rows actually removed, so keys without a matching row add nothing.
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
          ' The same temp table name the merge uses. Here it holds only the OrderID column created
          ' by CreateDeleteSourceTempTable.
          cMerge.DestinationTableName = "#Source"

          'set the column mappings
          For Each dcColumn As DataColumn In dtDeletes.Columns
            ' Mapping by name makes the copy independent of column positions; the names in the
            ' DataTable must match the temp table's.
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
      ' Dropped here as well, even when the copy or the delete fails, so the connection can run
      ' another bulk operation.
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    Return intAffected
  End Function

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
          ' Deleted rows come back with NULL in both the key and index columns, because they have
          ' no source row and no inserted image. The IsDBNull test on the index skips them for key
          ' assignment, but the action is still counted below.
          Do While .Read
            'set the new ID into the record
            If Not .IsDBNull(2) Then atRecords(CInt(.Item(2))).OrderID = CInt(.Item(0))

            'get the merge action performed
            Select Case CStr(.Item(1)).ToLower
              ' $action yields INSERT, UPDATE or DELETE in upper case; lowering it makes the
              ' comparison independent of case. Any other text is ignored.
              Case "insert" : intInserted += 1
              Case "update" : intUpdated += 1
              Case "delete" : intDeleted += 1
            End Select
          Loop
        Finally
          .Close()
        End Try
      End With
    End Using

    ' The Changes constructor also fills Total with the sum of the three counts.
    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

#End Region


#Region "		Bulk Merge"

	''' <summary>
	''' Builds an in-memory table in the merge layout, one row per record in array order, and
	''' streams it into [#Source] within the caller's transaction. [__RecordIndex__] has no
	''' DataTable column, so the identity fills it; every other column is matched by name.
	''' </summary>
	Private Shared Sub UploadMergeRecordsToTemp(atRecords As SmsOrder(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Using dtTable As DataTable = CreateBulkMergeTable()
			For Each rcRecord As SmsOrder In atRecords
				Dim drRow As DataRow = dtTable.NewRow()
				rcRecord.SetRowMerge(drRow)
				dtTable.Rows.Add(drRow)
			Next
			' Passing stTransaction keeps the copy inside the caller's transaction; with Nothing
			' the copy runs without one.
			Using bcCopier As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
				bcCopier.DestinationTableName = "#Source"
				For Each dcColumn As DataColumn In dtTable.Columns
					bcCopier.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				' WriteToServer sends the rows in DataTable order, which is the order the identity
				' numbers them.
				bcCopier.WriteToServer(dtTable)
			End Using
		End Using
	End Sub

	''' <summary>
	''' Staging layout for the merge: the 85 [Orders] columns, all nullable, then [__RecordIndex__],
	''' an IDENTITY starting at 0 and stepping by 1 that numbers rows in copy order, then the NOT
	''' NULL [__MODIFIED__] flag. Staged values pass through these types on their way into [Orders]:
	''' OrderDiscount goes through SMALLMONEY, and the other decimals through DECIMAL(29,9).
	''' </summary>
	Private Const SQL_CREATE_MERGE_SOURCE As String = "CREATE TABLE [#Source] ([OrderID] INT, [EmployeeID] INT, [OrderedDate] DATETIME, [OrderInstructions] VARCHAR(MAX), [OrderPackaged] BIT, [OrderPickup] BIT, [OrderCheckoutDate] DATETIME, [OrderInactive] BIT, [OrderNo] VARCHAR(MAX), [OrderHalfPackaged] BIT, [CompanyID] INT, [OrderNote] VARCHAR(MAX), [OrderDelivery] BIT, [OrderAccountID] VARCHAR(MAX), [OrderReady] BIT, [OrderExported] BIT, [OrderHookCount] INT, [OrderCartonCount] INT, [OrderSlip] BIT, [OrderLockDateTime] DATETIME, [OrderLocked] BIT, [OrderUploaded] BIT, [OrderUpdatePackedDate] DATETIME, [OrderItemsOrdered] DECIMAL(29,9), [OrderItemsPicked] DECIMAL(29,9), [OrderTotal] DECIMAL(29,9), [CreditInvoiceNum] VARCHAR(MAX), [CreditNote] VARCHAR(MAX), [CreditReasonID] INT, [SalesRepID] INT, [FreightCompanyID] INT, [OrderDiscount] SMALLMONEY, [OrdersLocationID] INT, [OrderPrinted] BIT, [OrderExportedDate] DATETIME, [OrderSource] NVARCHAR(MAX), [OrderTotalInc] DECIMAL(29,9), [OrderCreditID] DECIMAL(29,9), [OrderFreshCarton] INT, [OrderFrozenCarton] INT, [OrderPalletCount] INT, [OrderIsFromStore] BIT, [OrderCreatedSource] NVARCHAR(MAX), [OrderIsSync] BIT, [OrderExportedProDoc] BIT, [OrderExportedDateProDoc] DATETIME, [OrderExportedSalesForce] BIT, [OrderExportedDateSalesForce] DATETIME, [OrderFirstPrintedDateTime] DATETIME, [SalesForceOrderSFID] NVARCHAR(MAX), [IsGroupInvoicing] BIT, [OrderMYOBInv] NVARCHAR(MAX), [OrderRemoteID] UNIQUEIDENTIFIER, [OrderCompanyDiscount] DECIMAL(29,9), [OrderPrintedDate] DATETIME, [OrderWeightPicked] DECIMAL(29,9), [OrderPurchaseOrderNo] NVARCHAR(MAX), [OrderConNoteNo] NVARCHAR(MAX), [OrderPOAUploaded] BIT, [OrderASNUploaded] BIT, [OrderEmailedDate] DATETIME, [OrderUpdatedDate] DATETIME, [OrderCurrencyCode] VARCHAR(MAX), [OrderExchangeRate] DECIMAL(29,9), [OrderExchangeRateDate] DATETIME, [OrderExchangeRateDealNumber] VARCHAR(MAX), [OrderExchangeRateLocked] BIT, [OrderPOReceiveConfirmed] BIT, [OrderProcessed] BIT, [OrderProcessedDate] DATETIME, [OrderEmailed] BIT, [OrderASNNumber] VARCHAR(MAX), [IncotermID] INT, [OrderEmailNotified] BIT, [OrderEmailNotifiedDate] DATETIME, [OrderApplyFreight] BIT, [OrderBuyerCode] VARCHAR(MAX), [OrderSupplierCode] VARCHAR(MAX), [OrderShipToDCCode] VARCHAR(MAX), [OrderVersionNo] VARCHAR(MAX), [OrderDeliveryDate] DATETIME, [OrderLockMachine] VARCHAR(MAX), [OrderLockBy] VARCHAR(MAX), [PaymentTermID] INT, [OrderCreditDays] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

	''' <summary>
	''' Runs the staging DDL on the caller's connection and transaction. The # prefix makes the
	''' table visible only to that session.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Using scCommand As New SqlClient.SqlCommand(SQL_CREATE_MERGE_SOURCE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' The delete version of [#Source] holds only the key column, matching CreateBulkDeleteTable.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Const SQL_CREATE_TABLE As String = "CREATE TABLE [#Source] ([OrderID] INT)"
		Using scCommand As New SqlClient.SqlCommand(SQL_CREATE_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Used by both the merge and delete paths, sync and async, and always called from a Finally
	''' block. It fails if [#Source] does not exist.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
		Const SQL_DROP_TABLE As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlClient.SqlCommand(SQL_DROP_TABLE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Client-side counterpart of [#Source]. Column names must match the temp table's, because the
	''' bulk copy maps by name, and each column's position must match the index SetRowMerge writes
	''' to. The table name Orders is only a label; the copy targets DestinationTableName instead.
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
			' Added last so that its index is 85, the slot SetRowMerge fills from m_blnIsDirty.
			.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		End With
		Return dtTable
	End Function

	''' <summary>
	''' Single key column, written by SetRowDelete and copied into the one-column delete version of
	''' [#Source].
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
	''' ExecuteScalar returns Nothing for an empty result and DBNull for a NULL value; COUNT(*)
	''' always yields exactly one row.
	''' </summary>
	Protected Shared Function LoadFromScalar(scCommand As SqlClient.SqlCommand) As Object
		Return scCommand.ExecuteScalar()
	End Function

	''' <summary>
	''' Returns Nothing when the command yields no rows. Otherwise it builds the object from the
	''' first row with the positional constructor and ignores any further rows.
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
	''' Creates one object per row, in reader order. An empty result gives an empty list, not
	''' Nothing.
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
	''' Awaited form of LoadFromScalar with the same Nothing and DBNull behaviour.
	''' </summary>
	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlClient.SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync()
	End Function

	''' <summary>
	''' Awaited form of LoadFromCommand: Nothing when there are no rows, otherwise the first row
	''' only.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlClient.SqlCommand) As Task(Of SmsOrder)
		Dim rcRecord As SmsOrder = Nothing
		Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then
					rcRecord = New SmsOrder(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return rcRecord
	End Function

	''' <summary>
	''' Awaited form of LoadFromCommandList; rows are read one await at a time in reader order.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlClient.SqlCommand) As Task(Of List(Of SmsOrder))
		Dim arList As New List(Of SmsOrder)
		Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync()
					arList.Add(New SmsOrder(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using
		Return arList
	End Function

	''' <summary>
	''' Async twin of CreateMergeSourceTempTable, sharing the same DDL constant, so both paths stage
	''' the same layout.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
		Using scCommand As New SqlClient.SqlCommand(SQL_CREATE_MERGE_SOURCE, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Same DDL as CreateDeleteSourceTempTable, written inline here.
	''' </summary>
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
		Using scCommand As New SqlClient.SqlCommand("CREATE TABLE [#Source] ([OrderID] INT)", scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Same rows and mappings as UploadMergeRecordsToTemp. The DataTable is built synchronously and
	''' only the write to the server is awaited.
	''' </summary>
	Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords As SmsOrder(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
		Using dtTable As DataTable = CreateBulkMergeTable()
			For Each rcRecord As SmsOrder In atRecords
				Dim drRow As DataRow = dtTable.NewRow()
				rcRecord.SetRowMerge(drRow)
				dtTable.Rows.Add(drRow)
			Next
			Using bcCopier As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
				bcCopier.DestinationTableName = "#Source"
				For Each dcColumn As DataColumn In dtTable.Columns
					bcCopier.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				Await bcCopier.WriteToServerAsync(dtTable)
			End Using
		End Using
	End Function

	''' <summary>
	''' Creates a typed parameter and sets its value in one step. The name must match the
	''' placeholder used in the caller's WHERE fragment.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlClient.SqlParameter
		Return New SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	Protected Shared Function CreateCount(Optional astrWhere As String() = Nothing, Optional aspParams As SqlClient.SqlParameter() = Nothing, Optional scConnection As SqlClient.SqlConnection = Nothing, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As SqlClient.SqlCommand
		Const SQL_SELECT_COUNT As String = "SELECT COUNT(*)" & vbCrLf & "FROM [Orders]"
		Dim strSql As String = SQL_SELECT_COUNT
		' Nothing and an empty array both leave the count unfiltered.
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If
		Dim scCommand As New SqlClient.SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand
	End Function

	''' <summary>
	''' Optional-argument form that passes -1 for intLimit, meaning no TOP clause.
	''' </summary>
	Protected Shared Function CreateSelect(Optional astrWhere As String() = Nothing, Optional aspParams As SqlClient.SqlParameter() = Nothing, Optional astrSort As String() = Nothing, Optional scConnection As SqlClient.SqlConnection = Nothing, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As SqlClient.SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Builds SELECT, optionally TOP (n), with the fixed column list, then an optional WHERE and
	''' ORDER BY. That column order is the one the positional constructor reads, so callers can
	''' filter, sort and limit but cannot change the columns.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlClient.SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		Dim strSelect As String = "SELECT "
		' Any non-negative limit adds TOP. A limit of 0 yields TOP (0), which returns no rows,
		' while -1 or any other negative value leaves the result unbounded.
		If intLimit >= 0 Then
			strSelect = "SELECT TOP (" & intLimit & ") "
		End If
		Const SQL_SELECT_COLUMNS As String = "[OrderID], [EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderAccountID], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrdersLocationID], [OrderPrinted], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderCreatedSource], [OrderIsSync], [OrderExportedProDoc], [OrderExportedDateProDoc], [OrderExportedSalesForce], [OrderExportedDateSalesForce], [OrderFirstPrintedDateTime], [SalesForceOrderSFID], [IsGroupInvoicing], [OrderMYOBInv], [OrderRemoteID], [OrderCompanyDiscount], [OrderPrintedDate], [OrderWeightPicked], [OrderPurchaseOrderNo], [OrderConNoteNo], [OrderPOAUploaded], [OrderASNUploaded], [OrderEmailedDate], [OrderUpdatedDate], [OrderCurrencyCode], [OrderExchangeRate], [OrderExchangeRateDate], [OrderExchangeRateDealNumber], [OrderExchangeRateLocked], [OrderPOReceiveConfirmed], [OrderProcessed], [OrderProcessedDate], [OrderEmailed], [OrderASNNumber], [IncotermID], [OrderEmailNotified], [OrderEmailNotifiedDate], [OrderApplyFreight], [OrderBuyerCode], [OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo], [OrderDeliveryDate], [OrderLockMachine], [OrderLockBy], [PaymentTermID], [OrderCreditDays]"
		Const SQL_FROM_TABLE As String = "FROM [Orders]"
		Dim strSql As String = strSelect & SQL_SELECT_COLUMNS & vbNewLine & SQL_FROM_TABLE
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Sort entries are raw expressions such as "[OrderedDate] DESC", joined by commas in
			' the order given.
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
		Const SQL_INSERT As String = "DECLARE @Output TABLE([OrderID] INT);" & vbCrLf &
			"INSERT INTO [Orders] ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderAccountID], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrdersLocationID], [OrderPrinted], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderCreatedSource], [OrderIsSync], [OrderExportedProDoc], [OrderExportedDateProDoc], [OrderExportedSalesForce], [OrderExportedDateSalesForce], [OrderFirstPrintedDateTime], [SalesForceOrderSFID], [IsGroupInvoicing], [OrderMYOBInv], [OrderRemoteID], [OrderCompanyDiscount], [OrderPrintedDate], [OrderWeightPicked], [OrderPurchaseOrderNo], [OrderConNoteNo], [OrderPOAUploaded], [OrderASNUploaded], [OrderEmailedDate], [OrderUpdatedDate], [OrderCurrencyCode], [OrderExchangeRate], [OrderExchangeRateDate], [OrderExchangeRateDealNumber], [OrderExchangeRateLocked], [OrderPOReceiveConfirmed], [OrderProcessed], [OrderProcessedDate], [OrderEmailed], [OrderASNNumber], [IncotermID], [OrderEmailNotified], [OrderEmailNotifiedDate], [OrderApplyFreight], [OrderBuyerCode], [OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo], [OrderDeliveryDate], [OrderLockMachine], [OrderLockBy], [PaymentTermID], [OrderCreditDays])" & vbCrLf &
			"OUTPUT INSERTED.[OrderID] INTO @Output" & vbCrLf &
			"VALUES (@EmployeeID, @OrderedDate, @OrderInstructions, @OrderPackaged, @OrderPickup, @OrderCheckoutDate, @OrderInactive, @OrderNo, @OrderHalfPackaged, @CompanyID, @OrderNote, @OrderDelivery, @OrderAccountID, @OrderReady, @OrderExported, @OrderHookCount, @OrderCartonCount, @OrderSlip, @OrderLockDateTime, @OrderLocked, @OrderUploaded, @OrderUpdatePackedDate, @OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @CreditInvoiceNum, @CreditNote, @CreditReasonID, @SalesRepID, @FreightCompanyID, @OrderDiscount, @OrdersLocationID, @OrderPrinted, @OrderExportedDate, @OrderSource, @OrderTotalInc, @OrderCreditID, @OrderFreshCarton, @OrderFrozenCarton, @OrderPalletCount, @OrderIsFromStore, @OrderCreatedSource, @OrderIsSync, @OrderExportedProDoc, @OrderExportedDateProDoc, @OrderExportedSalesForce, @OrderExportedDateSalesForce, @OrderFirstPrintedDateTime, @SalesForceOrderSFID, @IsGroupInvoicing, @OrderMYOBInv, @OrderRemoteID, @OrderCompanyDiscount, @OrderPrintedDate, @OrderWeightPicked, @OrderPurchaseOrderNo, @OrderConNoteNo, @OrderPOAUploaded, @OrderASNUploaded, @OrderEmailedDate, @OrderUpdatedDate, @OrderCurrencyCode, @OrderExchangeRate, @OrderExchangeRateDate, @OrderExchangeRateDealNumber, @OrderExchangeRateLocked, @OrderPOReceiveConfirmed, @OrderProcessed, @OrderProcessedDate, @OrderEmailed, @OrderASNNumber, @IncotermID, @OrderEmailNotified, @OrderEmailNotifiedDate, @OrderApplyFreight, @OrderBuyerCode, @OrderSupplierCode, @OrderShipToDCCode, @OrderVersionNo, @OrderDeliveryDate, @OrderLockMachine, @OrderLockBy, @PaymentTermID, @OrderCreditDays);" & vbCrLf &
			"SELECT * FROM @Output"
		Dim scCommand As New SqlClient.SqlCommand(SQL_INSERT, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		With scCommand.Parameters
			' Parameters are created without size or precision, so SqlClient infers those from
			' each value at execution.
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
			' The only SmallMoney parameter, matching the SMALLMONEY staging column for the same
			' field.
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


#Region " CRUD Command Creation "

    ''' <summary>
    ''' Creates a command to update an existing SmsOrder object in the server.
    ''' </summary>
    ''' <param name="scConnection">The connection used.</param>
    ''' <param name="stTransaction">The transaction used.</param>
    ''' <returns>The update command.</returns>
    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

        ' Every column except the key is overwritten from the object, changed or not, and the
        ' WHERE on @OrderID limits the statement to one row. If no row has that key, nothing
        ' changes and no error is raised.
        Dim scCommand As New SqlCommand("UPDATE [Orders]
SET [EmployeeID] = @EmployeeID, [OrderedDate] = @OrderedDate, [OrderInstructions] = @OrderInstructions, [OrderPackaged] = @OrderPackaged, [OrderPickup] = @OrderPickup, [OrderCheckoutDate] = @OrderCheckoutDate, [OrderInactive] = @OrderInactive, [OrderNo] = @OrderNo, [OrderHalfPackaged] = @OrderHalfPackaged, [CompanyID] = @CompanyID, [OrderNote] = @OrderNote, [OrderDelivery] = @OrderDelivery, [OrderAccountID] = @OrderAccountID, [OrderReady] = @OrderReady, [OrderExported] = @OrderExported, [OrderHookCount] = @OrderHookCount, [OrderCartonCount] = @OrderCartonCount, [OrderSlip] = @OrderSlip, [OrderLockDateTime] = @OrderLockDateTime, [OrderLocked] = @OrderLocked, [OrderUploaded] = @OrderUploaded, [OrderUpdatePackedDate] = @OrderUpdatePackedDate, [OrderItemsOrdered] = @OrderItemsOrdered, [OrderItemsPicked] = @OrderItemsPicked, [OrderTotal] = @OrderTotal, [CreditInvoiceNum] = @CreditInvoiceNum, [CreditNote] = @CreditNote, [CreditReasonID] = @CreditReasonID, [SalesRepID] = @SalesRepID, [FreightCompanyID] = @FreightCompanyID, [OrderDiscount] = @OrderDiscount, [OrdersLocationID] = @OrdersLocationID, [OrderPrinted] = @OrderPrinted, [OrderExportedDate] = @OrderExportedDate, [OrderSource] = @OrderSource, [OrderTotalInc] = @OrderTotalInc, [OrderCreditID] = @OrderCreditID, [OrderFreshCarton] = @OrderFreshCarton, [OrderFrozenCarton] = @OrderFrozenCarton, [OrderPalletCount] = @OrderPalletCount, [OrderIsFromStore] = @OrderIsFromStore, [OrderCreatedSource] = @OrderCreatedSource, [OrderIsSync] = @OrderIsSync, [OrderExportedProDoc] = @OrderExportedProDoc, [OrderExportedDateProDoc] = @OrderExportedDateProDoc, [OrderExportedSalesForce] = @OrderExportedSalesForce, [OrderExportedDateSalesForce] = @OrderExportedDateSalesForce, [OrderFirstPrintedDateTime] = @OrderFirstPrintedDateTime, [SalesForceOrderSFID] = @SalesForceOrderSFID, [IsGroupInvoicing] = @IsGroupInvoicing, [OrderMYOBInv] = @OrderMYOBInv, [OrderRemoteID] = @OrderRemoteID, [OrderCompanyDiscount] = @OrderCompanyDiscount, [OrderPrintedDate] = @OrderPrintedDate, [OrderWeightPicked] = @OrderWeightPicked, [OrderPurchaseOrderNo] = @OrderPurchaseOrderNo, [OrderConNoteNo] = @OrderConNoteNo, [OrderPOAUploaded] = @OrderPOAUploaded, [OrderASNUploaded] = @OrderASNUploaded, [OrderEmailedDate] = @OrderEmailedDate, [OrderUpdatedDate] = @OrderUpdatedDate, [OrderCurrencyCode] = @OrderCurrencyCode, [OrderExchangeRate] = @OrderExchangeRate, [OrderExchangeRateDate] = @OrderExchangeRateDate, [OrderExchangeRateDealNumber] = @OrderExchangeRateDealNumber, [OrderExchangeRateLocked] = @OrderExchangeRateLocked, [OrderPOReceiveConfirmed] = @OrderPOReceiveConfirmed, [OrderProcessed] = @OrderProcessed, [OrderProcessedDate] = @OrderProcessedDate, [OrderEmailed] = @OrderEmailed, [OrderASNNumber] = @OrderASNNumber, [IncotermID] = @IncotermID, [OrderEmailNotified] = @OrderEmailNotified, [OrderEmailNotifiedDate] = @OrderEmailNotifiedDate, [OrderApplyFreight] = @OrderApplyFreight, [OrderBuyerCode] = @OrderBuyerCode, [OrderSupplierCode] = @OrderSupplierCode, [OrderShipToDCCode] = @OrderShipToDCCode, [OrderVersionNo] = @OrderVersionNo, [OrderDeliveryDate] = @OrderDeliveryDate, [OrderLockMachine] = @OrderLockMachine, [OrderLockBy] = @OrderLockBy, [PaymentTermID] = @PaymentTermID, [OrderCreditDays] = @OrderCreditDays
WHERE ([OrderID] = @OrderID)", scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        ' @OrderID is added first so parameter indexes line up with SetParamsUpdate, although it
        ' appears last in the SQL text. SqlClient binds parameters by name, not by their position
        ' in the text.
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

        ' Single-row delete by key; a key with no matching row is not an error and affects
        ' nothing.
        Dim scCommand As New SqlCommand("DELETE FROM [Orders]
WHERE [OrderID] = @OrderID", scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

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
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, Optional ByVal astrPartitionFields As String() = Nothing, Optional ByVal scConnection As SqlConnection = Nothing, Optional ByVal stTransaction As SqlTransaction = Nothing) As SqlCommand

        ' Matches staged and target rows on OrderID and also counts two NULL keys as a match,
        ' since plain equality never matches NULLs. Staged rows never carry a NULL key, because
        ' SetRowMerge always writes an Integer there.
        Dim strSQL As String = "DECLARE @Output TABLE([OrderID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);
MERGE INTO [Orders] AS d
USING [#Source] AS s
ON (((d.[OrderID] IS NOT NULL AND s.[OrderID] IS NOT NULL AND d.[OrderID] = s.[OrderID]) OR (d.[OrderID] IS NULL AND s.[OrderID] IS NULL)))
"

        ' Partition fields narrow the match to rows that also agree on each listed column. Both
        ' callers in this class pass none, so this part is skipped there.
        If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
            strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")
"
        End If

        ' Insert branch. OrderID is absent from the column list, so the server generates new keys;
        ' the staged OrderID, 0 for unsaved records, only serves the match.
        If blnInsert Then
            strSQL &= "WHEN NOT MATCHED BY TARGET
"

            ' The column list and the VALUES list that follows must stay aligned one to one, in
            ' the same order as CreateInsert.
            strSQL &= "    THEN INSERT ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderAccountID], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrdersLocationID], [OrderPrinted], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderCreatedSource], [OrderIsSync], [OrderExportedProDoc], [OrderExportedDateProDoc], [OrderExportedSalesForce], [OrderExportedDateSalesForce], [OrderFirstPrintedDateTime], [SalesForceOrderSFID], [IsGroupInvoicing], [OrderMYOBInv], [OrderRemoteID], [OrderCompanyDiscount], [OrderPrintedDate], [OrderWeightPicked], [OrderPurchaseOrderNo], [OrderConNoteNo], [OrderPOAUploaded], [OrderASNUploaded], [OrderEmailedDate], [OrderUpdatedDate], [OrderCurrencyCode], [OrderExchangeRate], [OrderExchangeRateDate], [OrderExchangeRateDealNumber], [OrderExchangeRateLocked], [OrderPOReceiveConfirmed], [OrderProcessed], [OrderProcessedDate], [OrderEmailed], [OrderASNNumber], [IncotermID], [OrderEmailNotified], [OrderEmailNotifiedDate], [OrderApplyFreight], [OrderBuyerCode], [OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo], [OrderDeliveryDate], [OrderLockMachine], [OrderLockBy], [PaymentTermID], [OrderCreditDays])
"
            strSQL &= "    VALUES (s.[EmployeeID], s.[OrderedDate], s.[OrderInstructions], s.[OrderPackaged], s.[OrderPickup], s.[OrderCheckoutDate], s.[OrderInactive], s.[OrderNo], s.[OrderHalfPackaged], s.[CompanyID], s.[OrderNote], s.[OrderDelivery], s.[OrderAccountID], s.[OrderReady], s.[OrderExported], s.[OrderHookCount], s.[OrderCartonCount], s.[OrderSlip], s.[OrderLockDateTime], s.[OrderLocked], s.[OrderUploaded], s.[OrderUpdatePackedDate], s.[OrderItemsOrdered], s.[OrderItemsPicked], s.[OrderTotal], s.[CreditInvoiceNum], s.[CreditNote], s.[CreditReasonID], s.[SalesRepID], s.[FreightCompanyID], s.[OrderDiscount], s.[OrdersLocationID], s.[OrderPrinted], s.[OrderExportedDate], s.[OrderSource], s.[OrderTotalInc], s.[OrderCreditID], s.[OrderFreshCarton], s.[OrderFrozenCarton], s.[OrderPalletCount], s.[OrderIsFromStore], s.[OrderCreatedSource], s.[OrderIsSync], s.[OrderExportedProDoc], s.[OrderExportedDateProDoc], s.[OrderExportedSalesForce], s.[OrderExportedDateSalesForce], s.[OrderFirstPrintedDateTime], s.[SalesForceOrderSFID], s.[IsGroupInvoicing], s.[OrderMYOBInv], s.[OrderRemoteID], s.[OrderCompanyDiscount], s.[OrderPrintedDate], s.[OrderWeightPicked], s.[OrderPurchaseOrderNo], s.[OrderConNoteNo], s.[OrderPOAUploaded], s.[OrderASNUploaded], s.[OrderEmailedDate], s.[OrderUpdatedDate], s.[OrderCurrencyCode], s.[OrderExchangeRate], s.[OrderExchangeRateDate], s.[OrderExchangeRateDealNumber], s.[OrderExchangeRateLocked], s.[OrderPOReceiveConfirmed], s.[OrderProcessed], s.[OrderProcessedDate], s.[OrderEmailed], s.[OrderASNNumber], s.[IncotermID], s.[OrderEmailNotified], s.[OrderEmailNotifiedDate], s.[OrderApplyFreight], s.[OrderBuyerCode], s.[OrderSupplierCode], s.[OrderShipToDCCode], s.[OrderVersionNo], s.[OrderDeliveryDate], s.[OrderLockMachine], s.[OrderLockBy], s.[PaymentTermID], s.[OrderCreditDays])
"
        End If

        ' Delete branch. With no partition fields, every [Orders] row whose key is absent from
        ' [#Source] is deleted, which is what makes Sync replace the whole table's contents. With
        ' partition fields, the delete is limited by equality against @-parameters named after
        ' those fields, which must then exist on the command before it runs.
        If blnDelete Then
            If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")
"
            Else
                strSQL &= "WHEN NOT MATCHED BY SOURCE
"
            End If

            strSQL &= "    THEN DELETE
"
        End If

        ' Update branch, which runs only for matched rows whose staged [__MODIFIED__] is 1. The
        ' name is unqualified, but only [#Source] has that column, so it resolves to the source.
        ' Clean matched rows produce no output row and are not counted.
        If blnUpdate Then
            strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1
"
            ' Every column except the key is overwritten from the staged row, changed or not.
            strSQL &= "    THEN UPDATE SET d.[EmployeeID] = s.[EmployeeID], d.[OrderedDate] = s.[OrderedDate], d.[OrderInstructions] = s.[OrderInstructions], d.[OrderPackaged] = s.[OrderPackaged], d.[OrderPickup] = s.[OrderPickup], d.[OrderCheckoutDate] = s.[OrderCheckoutDate], d.[OrderInactive] = s.[OrderInactive], d.[OrderNo] = s.[OrderNo], d.[OrderHalfPackaged] = s.[OrderHalfPackaged], d.[CompanyID] = s.[CompanyID], d.[OrderNote] = s.[OrderNote], d.[OrderDelivery] = s.[OrderDelivery], d.[OrderAccountID] = s.[OrderAccountID], d.[OrderReady] = s.[OrderReady], d.[OrderExported] = s.[OrderExported], d.[OrderHookCount] = s.[OrderHookCount], d.[OrderCartonCount] = s.[OrderCartonCount], d.[OrderSlip] = s.[OrderSlip], d.[OrderLockDateTime] = s.[OrderLockDateTime], d.[OrderLocked] = s.[OrderLocked], d.[OrderUploaded] = s.[OrderUploaded], d.[OrderUpdatePackedDate] = s.[OrderUpdatePackedDate], d.[OrderItemsOrdered] = s.[OrderItemsOrdered], d.[OrderItemsPicked] = s.[OrderItemsPicked], d.[OrderTotal] = s.[OrderTotal], d.[CreditInvoiceNum] = s.[CreditInvoiceNum], d.[CreditNote] = s.[CreditNote], d.[CreditReasonID] = s.[CreditReasonID], d.[SalesRepID] = s.[SalesRepID], d.[FreightCompanyID] = s.[FreightCompanyID], d.[OrderDiscount] = s.[OrderDiscount], d.[OrdersLocationID] = s.[OrdersLocationID], d.[OrderPrinted] = s.[OrderPrinted], d.[OrderExportedDate] = s.[OrderExportedDate], d.[OrderSource] = s.[OrderSource], d.[OrderTotalInc] = s.[OrderTotalInc], d.[OrderCreditID] = s.[OrderCreditID], d.[OrderFreshCarton] = s.[OrderFreshCarton], d.[OrderFrozenCarton] = s.[OrderFrozenCarton], d.[OrderPalletCount] = s.[OrderPalletCount], d.[OrderIsFromStore] = s.[OrderIsFromStore], d.[OrderCreatedSource] = s.[OrderCreatedSource], d.[OrderIsSync] = s.[OrderIsSync], d.[OrderExportedProDoc] = s.[OrderExportedProDoc], d.[OrderExportedDateProDoc] = s.[OrderExportedDateProDoc], d.[OrderExportedSalesForce] = s.[OrderExportedSalesForce], d.[OrderExportedDateSalesForce] = s.[OrderExportedDateSalesForce], d.[OrderFirstPrintedDateTime] = s.[OrderFirstPrintedDateTime], d.[SalesForceOrderSFID] = s.[SalesForceOrderSFID], d.[IsGroupInvoicing] = s.[IsGroupInvoicing], d.[OrderMYOBInv] = s.[OrderMYOBInv], d.[OrderRemoteID] = s.[OrderRemoteID], d.[OrderCompanyDiscount] = s.[OrderCompanyDiscount], d.[OrderPrintedDate] = s.[OrderPrintedDate], d.[OrderWeightPicked] = s.[OrderWeightPicked], d.[OrderPurchaseOrderNo] = s.[OrderPurchaseOrderNo], d.[OrderConNoteNo] = s.[OrderConNoteNo], d.[OrderPOAUploaded] = s.[OrderPOAUploaded], d.[OrderASNUploaded] = s.[OrderASNUploaded], d.[OrderEmailedDate] = s.[OrderEmailedDate], d.[OrderUpdatedDate] = s.[OrderUpdatedDate], d.[OrderCurrencyCode] = s.[OrderCurrencyCode], d.[OrderExchangeRate] = s.[OrderExchangeRate], d.[OrderExchangeRateDate] = s.[OrderExchangeRateDate], d.[OrderExchangeRateDealNumber] = s.[OrderExchangeRateDealNumber], d.[OrderExchangeRateLocked] = s.[OrderExchangeRateLocked], d.[OrderPOReceiveConfirmed] = s.[OrderPOReceiveConfirmed], d.[OrderProcessed] = s.[OrderProcessed], d.[OrderProcessedDate] = s.[OrderProcessedDate], d.[OrderEmailed] = s.[OrderEmailed], d.[OrderASNNumber] = s.[OrderASNNumber], d.[IncotermID] = s.[IncotermID], d.[OrderEmailNotified] = s.[OrderEmailNotified], d.[OrderEmailNotifiedDate] = s.[OrderEmailNotifiedDate], d.[OrderApplyFreight] = s.[OrderApplyFreight], d.[OrderBuyerCode] = s.[OrderBuyerCode], d.[OrderSupplierCode] = s.[OrderSupplierCode], d.[OrderShipToDCCode] = s.[OrderShipToDCCode], d.[OrderVersionNo] = s.[OrderVersionNo], d.[OrderDeliveryDate] = s.[OrderDeliveryDate], d.[OrderLockMachine] = s.[OrderLockMachine], d.[OrderLockBy] = s.[OrderLockBy], d.[PaymentTermID] = s.[PaymentTermID], d.[OrderCreditDays] = s.[OrderCreditDays]
"
        End If

        ' $action reports which branch fired, and for deletes INSERTED.[OrderID] and
        ' s.[__RecordIndex__] are NULL. The semicolon is needed because SQL Server requires a
        ' MERGE statement to be terminated by one.
        strSQL &= "OUTPUT INSERTED.[OrderID], $action, s.[__RecordIndex__] INTO @Output;
"
        ' Returns the captured rows to ProcessMerge as one result set.
        strSQL &= "SELECT * FROM @Output"

        ' The command has no parameters, so the partition-field delete condition can only run if
        ' the caller adds them.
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

        ' Deletes through an inner join with [#Source] using the same key rule as the merge. A key
        ' repeated in the staging table still removes its row only once.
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
    ''' Brackets an identifier and doubles any closing bracket inside it, so a]b becomes [a]]b].
    ''' Used for the partition field names and the modified-flag column in CreateBulkMerge.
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
        ''' Each field holds the reader position of its column, or -1 when the reader lacks it. The
        ''' Ordinals-based SmsOrder constructor skips every field whose value is -1.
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


  ''' <summary>
  ''' Counts returned by a bulk merge. Total is computed once, at construction, as the sum; for
  ''' example 2 inserted, 3 updated and 1 deleted give Total 6. The fields are public and writable,
  ''' and Total is not recomputed if they are changed later.
  ''' </summary>
  Public Structure Changes
    Public Total As Integer
    Public Inserted As Integer
    Public Updated As Integer
    Public Deleted As Integer

    Public Sub New(intInserted As Integer,
                   intUpdated As Integer,
                   intDeleted As Integer)

      Total = intInserted + intUpdated + intDeleted
      Inserted = intInserted
      Updated = intUpdated
      Deleted = intDeleted
    End Sub
  End Structure

#Region "  Enumerated Types  "

#Region "  ImportFields  "

#End Region

#End Region

#Region "  Private Fields  "

#End Region

#Region "  Public Properties  "

#End Region

#Region "  Constructors  "


#End Region

  ''' <summary>
  ''' Same query as GetCount. The empty arguments leave WHERE and parameters unset.
  ''' </summary>
  Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection,
                                             Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

    Dim intCount As Integer
    Using cmCommand As SqlCommand = SmsOrder.CreateCount(, , scConnection, stTransaction)
      intCount = CInt(Await LoadFromScalarAsync(cmCommand))
    End Using
    Return intCount
  End Function

  ''' <summary>
  ''' Calls the optional-argument CreateSelect, so there is no filter, sort or limit.
  ''' </summary>
  Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection,
                                            Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SmsOrder))

    Dim colMatches As List(Of SmsOrder)
    Using cmCommand As SqlCommand = SmsOrder.CreateSelect(, , , scConnection, stTransaction)
      colMatches = Await LoadFromCommandListAsync(cmCommand)
    End Using
    Return colMatches
  End Function

  ''' <summary>
  ''' Five positional arguments resolve to the optional-argument overload, with Nothing as the sort.
  ''' The result contract is the same as LoadByID's.
  ''' </summary>
  Public Shared Async Function LoadByIDAsync(ByVal intOrderID As Integer,
                                             ByVal scConnection As SqlConnection,
                                             Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of SmsOrder)

    Dim coReturn As SmsOrder
    Using cmCommand As SqlCommand = CreateSelect _
        ({"[OrderID] = @OrderID"},
         {CreateParam("@OrderID", SqlDbType.Int, intOrderID)},
         Nothing,
         scConnection,
         stTransaction)

      coReturn = Await LoadFromCommandAsync(cmCommand)
    End Using
    Return coReturn
  End Function

  ''' <summary>
  ''' Awaited version of Save with the same branches and flag handling. The flags change only after
  ''' the awaited command completes, so a faulted task leaves them as they were.
  ''' </summary>
  Public Async Function SaveAsync(ByVal scConnection As SqlConnection,
                                  Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

    If m_blnIsNew Then
      Using cmCommand As SqlCommand = SmsOrder.CreateInsert(scConnection, stTransaction)
        SetParamsInsert(cmCommand)
        Dim objNewID As Object = Await cmCommand.ExecuteScalarAsync
        OrderID = CInt(objNewID)
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using cmCommand As SqlCommand = SmsOrder.CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(cmCommand)
        Await cmCommand.ExecuteNonQueryAsync
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If

  End Function

  ''' <summary>
  ''' Awaited version of Delete. It is skipped for records still flagged new and leaves the flags
  ''' unchanged.
  ''' </summary>
  Public Async Function DeleteAsync(ByVal scConnection As SqlConnection,
                                    Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

    If Not m_blnIsNew Then
      Using cmCommand As SqlCommand = SmsOrder.CreateDelete(scConnection, stTransaction)
        SetParamsDelete(cmCommand)
        Await cmCommand.ExecuteNonQueryAsync
      End Using
    End If

  End Function


#Region "  Event Handlers  "

#End Region

  Partial Public NotInheritable Class Ordinals

    ''' <summary>
    ''' Records the position of each expected column in this reader by case-insensitive name. Reader
    ''' names are lower-cased, then searched for the prefix plus the lower-case column name. A
    ''' missing column yields -1 from IndexOf, and with duplicate names the first position wins. The
    ''' prefix is prepended as given, not lower-cased, so it has to be lower case to match; Nothing
    ''' means no prefix.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)


      Dim arFieldNames As New List(Of String)
      ' The names are gathered once, so each lookup below is a search of this list rather than a
      ' new call to the reader.
      For intOrdinal As Integer = 0 To drReader.FieldCount - 1
        arFieldNames.Add(drReader.GetName(intOrdinal).ToLower)
      Next

      FieldOrderID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderid"))
      FieldEmployeeID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "employeeid"))
      FieldOrderedDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordereddate"))
      FieldOrderInstructions = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderinstructions"))
      FieldOrderPackaged = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderpackaged"))
      FieldOrderPickup = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderpickup"))
      FieldOrderCheckoutDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordercheckoutdate"))
      FieldOrderInactive = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderinactive"))
      FieldOrderNo = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderno"))
      FieldOrderHalfPackaged = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderhalfpackaged"))
      FieldCompanyID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "companyid"))
      FieldOrderNote = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordernote"))
      FieldOrderDelivery = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderdelivery"))
      FieldOrderAccountID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderaccountid"))
      FieldOrderReady = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderready"))
      FieldOrderExported = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexported"))
      FieldOrderHookCount = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderhookcount"))
      FieldOrderCartonCount = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordercartoncount"))
      FieldOrderSlip = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderslip"))
      FieldOrderLockDateTime = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderlockdatetime"))
      FieldOrderLocked = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderlocked"))
      FieldOrderUploaded = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderuploaded"))
      FieldOrderUpdatePackedDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderupdatepackeddate"))
      FieldOrderItemsOrdered = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderitemsordered"))
      FieldOrderItemsPicked = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderitemspicked"))
      FieldOrderTotal = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordertotal"))
      FieldCreditInvoiceNum = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "creditinvoicenum"))
      FieldCreditNote = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "creditnote"))
      FieldCreditReasonID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "creditreasonid"))
      FieldSalesRepID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "salesrepid"))
      FieldFreightCompanyID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "freightcompanyid"))
      FieldOrderDiscount = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderdiscount"))
      FieldOrdersLocationID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderslocationid"))
      FieldOrderPrinted = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderprinted"))
      FieldOrderExportedDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexporteddate"))
      FieldOrderSource = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordersource"))
      FieldOrderTotalInc = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordertotalinc"))
      FieldOrderCreditID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordercreditid"))
      FieldOrderFreshCarton = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderfreshcarton"))
      FieldOrderFrozenCarton = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderfrozencarton"))
      FieldOrderPalletCount = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderpalletcount"))
      FieldOrderIsFromStore = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderisfromstore"))
      FieldOrderCreatedSource = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordercreatedsource"))
      FieldOrderIsSync = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderissync"))
      FieldOrderExportedProDoc = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexportedprodoc"))
      FieldOrderExportedDateProDoc = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexporteddateprodoc"))
      FieldOrderExportedSalesForce = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexportedsalesforce"))
      FieldOrderExportedDateSalesForce = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexporteddatesalesforce"))
      FieldOrderFirstPrintedDateTime = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderfirstprinteddatetime"))
      FieldSalesForceOrderSFID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "salesforceordersfid"))
      FieldIsGroupInvoicing = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "isgroupinvoicing"))
      FieldOrderMYOBInv = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordermyobinv"))
      FieldOrderRemoteID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderremoteid"))
      FieldOrderCompanyDiscount = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordercompanydiscount"))
      FieldOrderPrintedDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderprinteddate"))
      FieldOrderWeightPicked = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderweightpicked"))
      FieldOrderPurchaseOrderNo = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderpurchaseorderno"))
      FieldOrderConNoteNo = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderconnoteno"))
      FieldOrderPOAUploaded = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderpoauploaded"))
      FieldOrderASNUploaded = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderasnuploaded"))
      FieldOrderEmailedDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderemaileddate"))
      FieldOrderUpdatedDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderupdateddate"))
      FieldOrderCurrencyCode = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordercurrencycode"))
      FieldOrderExchangeRate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexchangerate"))
      FieldOrderExchangeRateDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexchangeratedate"))
      FieldOrderExchangeRateDealNumber = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexchangeratedealnumber"))
      FieldOrderExchangeRateLocked = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderexchangeratelocked"))
      FieldOrderPOReceiveConfirmed = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderporeceiveconfirmed"))
      FieldOrderProcessed = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderprocessed"))
      FieldOrderProcessedDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderprocesseddate"))
      FieldOrderEmailed = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderemailed"))
      FieldOrderASNNumber = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderasnnumber"))
      FieldIncotermID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "incotermid"))
      FieldOrderEmailNotified = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderemailnotified"))
      FieldOrderEmailNotifiedDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderemailnotifieddate"))
      FieldOrderApplyFreight = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderapplyfreight"))
      FieldOrderBuyerCode = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderbuyercode"))
      FieldOrderSupplierCode = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordersuppliercode"))
      FieldOrderShipToDCCode = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordershiptodccode"))
      FieldOrderVersionNo = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderversionno"))
      FieldOrderDeliveryDate = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderdeliverydate"))
      FieldOrderLockMachine = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderlockmachine"))
      FieldOrderLockBy = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "orderlockby"))
      FieldPaymentTermID = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "paymenttermid"))
      FieldOrderCreditDays = arFieldNames.IndexOf((If(strFieldPrefix, String.Empty) + "ordercreditdays"))
    End Sub

  End Class



#Region "Shared Methods"

  ''' <summary>
  ''' Async counterpart of Save(list): only new or dirty records are sent, with insert and update
  ''' enabled and delete off.
  ''' </summary>
  Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of SmsOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of SmsOrder.Changes)
    Dim lstSave As New LinkedList(Of SmsOrder)
    For Each trO As SmsOrder In lstRecords
      If trO.m_blnIsNew OrElse trO.m_blnIsDirty Then lstSave.AddLast(trO)
    Next

    Return Await BulkMergeAsync(lstSave.ToArray, True, True, False, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Async counterpart of Sync: every record is staged, and table rows with no matching record are
  ''' deleted.
  ''' </summary>
  Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of SmsOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of SmsOrder.Changes)
    Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Async counterpart of Delete(list), returning the number of rows removed.
  ''' </summary>
  Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of SmsOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Same sequence as BulkMerge, with the create, upload and merge awaited. The drop in the Finally
  ''' block runs synchronously, because Visual Basic does not allow Await inside a Finally block.
  ''' </summary>
  Private Shared Async Function BulkMergeAsync(ByVal atRecords() As SmsOrder, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of SmsOrder.Changes)
    Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

    Dim atChanges As SmsOrder.Changes
    Try
      Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

      ' Nothing is passed for the partition fields, so the MERGE matches on OrderID alone.
      Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        atChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    ' The flags are cleared only after the merge and the drop succeeded, as in BulkMerge.
    For Each trO As SmsOrder In atRecords
      trO.m_blnIsNew = False
      trO.m_blnIsDirty = False
    Next

    Return atChanges
  End Function

  ''' <summary>
  ''' Mirrors BulkDelete. Here the Return sits inside the Try, so the Finally drop still runs before
  ''' the count reaches the caller.
  ''' </summary>
  Private Shared Async Function BulkDeleteAsync(ByVal atRecords() As SmsOrder, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

    Try
      Dim intAffectedRowsCount As Integer
      Using tblSource As DataTable = CreateBulkDeleteTable()

        For Each trO As SmsOrder In atRecords
          Dim drSource As DataRow = tblSource.NewRow
          trO.SetRowDelete(drSource)
          tblSource.Rows.Add(drSource)
        Next

        ' upload incoming values
        Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          scBulk.DestinationTableName = "#Source"
          For Each trC As DataColumn In tblSource.Columns
            scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(trC.ColumnName, trC.ColumnName))
          Next
          ' This copy uses the synchronous WriteToServer, so only the temp table creation and the
          ' DELETE are awaited on this path.
          scBulk.WriteToServer(tblSource)
        End Using
      End Using
      'Perform DELETE
      Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        intAffectedRowsCount = Await scDelete.ExecuteNonQueryAsync
      End Using

      Return intAffectedRowsCount
    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try
  End Function

#End Region

  Private Shared Async Function ProcessMergeAsync(ByVal atRecords() As SmsOrder, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of SmsOrder.Changes)
    Using rdData As SqlDataReader = Await scMerge.ExecuteReaderAsync

      ' gather statistic and new record ids after merge
      Dim intNewRecords As Integer = 0
      Dim intUpdatedRecords As Integer = 0
      Dim intDeletedRecords As Integer = 0

      Try
        While Await rdData.ReadAsync
          ' Update new record identifier after merge
          If Not rdData.IsDBNull(2) Then atRecords(CInt(rdData(2))).OrderID = CInt(rdData(0))

          Select Case CStr(rdData(1)).ToLower
            Case "insert" : intNewRecords += 1
            Case "update" : intUpdatedRecords += 1
            Case "delete" : intDeletedRecords += 1
          End Select
        End While
      Finally
        rdData.Close()
      End Try

      Return New SmsOrder.Changes(intNewRecords, intUpdatedRecords, intDeletedRecords)
    End Using
  End Function



#Region " Class Member Declarations "

    ''' <summary>
    ''' True on a newly created object. Save and SaveAsync use it to choose INSERT over UPDATE,
    ''' Delete and DeleteAsync skip the command while it is set, and it is cleared after a
    ''' successful save or bulk merge.
    ''' </summary>
    Private m_blnIsNew As Boolean = True

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Index 65 for reading, updating and merging, 64 in the insert command. Nullable VARCHAR
    ''' string, with Nothing stored as NULL.
    ''' </summary>
    Public Property OrderExchangeRateDealNumber() As String
        Get
            Return Me.m_strOrderExchangeRateDealNumber
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me.m_strOrderExchangeRateDealNumber, Value) Then
                Me.m_strOrderExchangeRateDealNumber = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRateDealNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Index 66 for reading, updating and merging, 65 in the insert command. Nullable BIT.
    ''' </summary>
    Public Property OrderExchangeRateLocked() As Boolean?
        Get
            Return Me.m_blnOrderExchangeRateLocked
        End Get
        Set(ByVal Value As Boolean?)
            If Not Object.Equals(Me.m_blnOrderExchangeRateLocked, Value) Then
                Me.m_blnOrderExchangeRateLocked = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRateLocked")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Index 67 for reading, updating and merging, 66 in the insert command. Nullable BIT.
    ''' </summary>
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

    ''' <summary>
    ''' Index 68 for reading, updating and merging, 67 in the insert command. Nullable BIT.
    ''' </summary>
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

    ''' <summary>
    ''' Index 69 for reading, updating and merging, 68 in the insert command. Nullable DATETIME.
    ''' </summary>
    Public Property OrderProcessedDate() As Date?
        Get
            Return Me.m_dOrderProcessedDate
        End Get
        Set(ByVal Value As Date?)
            If Not Object.Equals(Me.m_dOrderProcessedDate, Value) Then
                Me.m_dOrderProcessedDate = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderProcessedDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Index 70 for reading, updating and merging, 69 in the insert command. Nullable BIT.
    ''' </summary>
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

    ''' <summary>
    ''' Index 71 for reading, updating and merging, 70 in the insert command. Nullable VARCHAR
    ''' string.
    ''' </summary>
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

    ''' <summary>
    ''' Index 72 for reading, updating and merging, 71 in the insert command. Nullable INT.
    ''' </summary>
    Public Property IncotermID() As Integer?
        Get
            Return Me.m_intIncotermID
        End Get
        Set(ByVal Value As Integer?)
            If Not Object.Equals(Me.m_intIncotermID, Value) Then
                Me.m_intIncotermID = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("IncotermID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Index 73 for reading, updating and merging, 72 in the insert command. Nullable BIT.
    ''' </summary>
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

    ''' <summary>
    ''' Index 74 for reading, updating and merging, 73 in the insert command. Nullable DATETIME.
    ''' </summary>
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

    ''' <summary>
    ''' Index 75 for reading, updating and merging, 74 in the insert command. Nullable BIT.
    ''' </summary>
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

    ''' <summary>
    ''' Index 76 for reading, updating and merging, 75 in the insert command. Nullable VARCHAR
    ''' string.
    ''' </summary>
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

    ''' <summary>
    ''' Index 77 for reading, updating and merging, 76 in the insert command. Nullable VARCHAR
    ''' string.
    ''' </summary>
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

    ''' <summary>
    ''' Index 78 for reading, updating and merging, 77 in the insert command. Nullable VARCHAR
    ''' string.
    ''' </summary>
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

    ''' <summary>
    ''' Index 79 for reading, updating and merging, 78 in the insert command. Nullable VARCHAR
    ''' string; nothing in this class increments or checks it on save.
    ''' </summary>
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

    ''' <summary>
    ''' Index 80 for reading, updating and merging, 79 in the insert command. Nullable DATETIME.
    ''' </summary>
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

    ''' <summary>
    ''' Index 81 for reading, updating and merging, 80 in the insert command. Nullable VARCHAR
    ''' string.
    ''' </summary>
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

    ''' <summary>
    ''' Index 82 for reading, updating and merging, 81 in the insert command. Nullable VARCHAR
    ''' string.
    ''' </summary>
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

    ''' <summary>
    ''' Index 83 for reading, updating and merging, 82 in the insert command. Nullable INT.
    ''' </summary>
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

    ''' <summary>
    ''' Index 84, the last column for reading, updating and merging, and 83 in the insert command.
    ''' It is kept as a VARCHAR string with no numeric conversion, so any text round-trips
    ''' unchanged.
    ''' </summary>
    Public Property OrderCreditDays() As String
        Get
            Return Me.m_strOrderCreditDays
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(Me.m_strOrderCreditDays, Value) Then
                Me.m_strOrderCreditDays = Value
                Me.m_blnIsDirty = True
                RaisePropertyChanged("OrderCreditDays")
            End If
        End Set
    End Property

#End Region

End Class
