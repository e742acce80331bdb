Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading.Tasks

Partial Public Class SmsOrder
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Holds the per-kind counts of rows changed in one pass.
  ''' </summary>
  Public Structure Changes
    Public Total As Integer
    Public Inserted As Integer
    Public Updated As Integer
    Public Deleted As Integer

    Public Sub New(intInserted As Integer,
                   intUpdated As Integer,
                   intDeleted As Integer)

      ' Total is worked out only once, in the constructor. Assigning Inserted, Updated or Deleted
      ' later does not change it. For example, New(3, 1, 2) gives a Total of 6.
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
  ''' Returns the number of order rows. SqlClient needs scConnection to be open. If the connection
  ''' has a pending local transaction, that transaction must be passed as stTransaction.
  ''' </summary>
  Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection,
                                             Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

    Dim intCount As Integer
    Using cmCommand As SqlCommand = SmsOrder.CreateCount(, , scConnection, stTransaction)
      ' Disposing the command here does not close or dispose scConnection. The caller still owns
      ' it.
      intCount = CInt(Await LoadFromScalarAsync(cmCommand))
    End Using
    Return intCount
  End Function

  ''' <summary>
  ''' Loads every order row with no filter, so the whole list is held in memory at once.
  ''' </summary>
  Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection,
                                            Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SmsOrder))

    Dim colMatches As List(Of SmsOrder)
    Using cmCommand As SqlCommand = SmsOrder.CreateSelect(, , , scConnection, stTransaction)
      colMatches = Await LoadFromCommandListAsync(cmCommand)
    End Using
    Return colMatches
  End Function

  Public Shared Async Function LoadByIDAsync(ByVal intOrderID As Integer,
                                             ByVal scConnection As SqlConnection,
                                             Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of SmsOrder)

    Dim coReturn As SmsOrder
    ' The ID goes in as an Int parameter, not as SQL text, so the filter text stays fixed whatever
    ' the value is.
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
  ''' Inserts or updates the row according to the new and dirty flags. Use the same connection and
  ''' transaction rules as for the shared loaders.
  ''' </summary>
  Public Async Function SaveAsync(ByVal scConnection As SqlConnection,
                                  Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

    ' A new object is always inserted, even if nothing was changed. An existing object is updated
    ' only when dirty. An object that is neither new nor dirty costs no database call.
    If m_blnIsNew Then
      Using cmCommand As SqlCommand = SmsOrder.CreateInsert(scConnection, stTransaction)
        SetParamsInsert(cmCommand)
        ' The insert command must return the new key as its single scalar result. A null or DBNull
        ' result makes CInt throw before the flags are cleared, so the object stays new.
        Dim objNewID As Object = Await cmCommand.ExecuteScalarAsync
        ' The key is set before the flags are cleared. If the insert throws, both flags keep their
        ' old values, so the next SaveAsync tries the insert again.
        OrderID = CInt(objNewID)
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      ' Only dirty existing rows get here. The row count from the update is not read.
      Using cmCommand As SqlCommand = SmsOrder.CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(cmCommand)
        Await cmCommand.ExecuteNonQueryAsync
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If

  End Function

  ''' <summary>
  ''' Deletes this order's row by using the parameters from SetParamsDelete.
  ''' </summary>
  Public Async Function DeleteAsync(ByVal scConnection As SqlConnection,
                                    Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

    ' An object that was never inserted has no row yet, so deleting it makes no database call.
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
    ''' Maps each order field to its column position in the reader, so rows can be read by ordinal
    ''' rather than by name lookup on every row. A field whose column is absent from the result set
    ''' gets -1.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)


      Dim arFieldNames As New List(Of String)
      For intOrdinal As Integer = 0 To drReader.FieldCount - 1
        ' Column names are lowered here but the prefix is not, so a prefix that contains capitals
        ' never matches and every ordinal comes out -1.
        arFieldNames.Add(drReader.GetName(intOrdinal).ToLower)
      Next

      ' The prefix lets a joined query give this table's columns aliases. For example, prefix "o_"
      ' with column "O_OrderID" matches at that column's position. Nothing means no prefix. If two
      ' columns share a name, IndexOf keeps the first one.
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


End Class
