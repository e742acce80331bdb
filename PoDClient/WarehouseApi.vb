' Wraps the warehouse web API: each public method maps to one HTTP GET, POST, PUT or DELETE on a
' route under API/V2/Warehouse and hands the body or result to Requestors. Every call except the
' time-date fetch sends ApiKey plus a temporal key made by GetTemporalKey or GetTemporalKeyAsync.
' That key is evaluated as an argument, so it is ready before the main request is sent. When
' Security reports its timestamp as not valid, the key step first fetches the server time and
' passes it to Security. The async region repeats the sync methods one for one, with the same
' routes and parameters.
Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports System.Threading.Tasks

Public Class WarehouseApi
    ''' <summary>
    ''' Base address used by the constructors that take no URL; each request combines ApiUrl with a
    ''' relative route such as API/V2/Warehouse/Returns.
    ''' </summary>
    Private Const URL As String = "http://deliveryapi.example/"

    ''' <summary>
    ''' Shape of the delta response from the Updated route. It is private, so the public methods
    ''' unpack it into a named tuple, since a public signature cannot expose a private type.
    ''' </summary>
    Private Class DeltaUpdate(Of T)
        Public Property LastID As Integer
        Public Property Records As List(Of T)
    End Class


#Region "Constructors & Properties"

    ''' <summary>
    ''' All three properties are read fresh on every call, so changing them after construction
    ''' affects the next request only.
    ''' </summary>
    Public Property ApiUrl As String
    Public Property ApiKey As String
    Public Property ApiPassword As String

    ''' <summary>
    ''' The two constructors without credentials leave ApiKey and ApiPassword as Nothing until they
    ''' are assigned through the properties; authenticated calls then send those Nothing values.
    ''' </summary>
    Public Sub New()
        ApiUrl = URL
    End Sub

    Public Sub New(strApiUrl As String)
        ApiUrl = strApiUrl
    End Sub

    ''' <summary>
    ''' Uses the default URL but sets the credentials, for callers that only need to choose the
    ''' account.
    ''' </summary>
    Public Sub New(strApiKey As String, strApiPassword As String)
        ApiUrl = URL
        ApiKey = strApiKey
        ApiPassword = strApiPassword
    End Sub

    Public Sub New(strApiUrl As String, strApiKey As String, strApiPassword As String)
        ApiUrl = strApiUrl
        ApiKey = strApiKey
        ApiPassword = strApiPassword
    End Sub

    ''' <summary>
    ''' Pure delegation: any crypto state is held by Security, not by this object, so calling it
    ''' affects what GetTemporalKey produces next.
    ''' </summary>
    Public Sub ResyncCrypto()
        Security.ResyncCrypto()
    End Sub

#End Region


#Region "General"

    ''' <summary>
    ''' Sends Nothing for both key arguments, so it needs no credentials; GetTemporalKey relies on
    ''' this same route to seed Security before it can build a key.
    ''' </summary>
    Public Function GetTimeDate() As Date
        Return Requestors.ExecuteGet(Of Date)(ApiUrl, "API/V2/Warehouse/timedate", Nothing, Nothing)
    End Function

#End Region

#Region "PendingDeliveries"

    ''' <summary>
    ''' Each authenticated call evaluates GetTemporalKey() as an argument. If the timestamp must be
    ''' refreshed, the extra timedate request therefore runs before this one.
    ''' </summary>
    Public Function GetPendingDeliveryList() As List(Of PendingDelivery)
        Dim lstPendingDeliveries As List(Of PendingDelivery)

        lstPendingDeliveries = Requestors.ExecuteGet(Of List(Of PendingDelivery))(ApiUrl, "API/V2/Warehouse/PendingDeliveries", ApiKey, GetTemporalKey())

        Return lstPendingDeliveries
    End Function

    ''' <summary>
    ''' Fetches only the hash records from the Hashes sub-route, not the full deliveries.
    ''' </summary>
    Public Function GetPendingDeliveryHashList() As List(Of PendingDeliveryHash)
        Dim lstPendingDeliveryHashes As List(Of PendingDeliveryHash)

        lstPendingDeliveryHashes = Requestors.ExecuteGet(Of List(Of PendingDeliveryHash))(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Hashes", ApiKey, GetTemporalKey())

        Return lstPendingDeliveryHashes
    End Function

    ''' <summary>
    ''' The ID is joined to the route with &amp;, so ID 17 gives
    ''' API/V2/Warehouse/PendingDeliveries/17; nothing checks the ID's range before the request.
    ''' </summary>
    Public Function GetPendingDelivery(intPendingDeliveryID As Integer) As PendingDelivery
        Dim pdPendingDelivery As PendingDelivery

        pdPendingDelivery = Requestors.ExecuteGet(Of PendingDelivery)(ApiUrl, "API/V2/Warehouse/PendingDeliveries/" & intPendingDeliveryID, ApiKey, GetTemporalKey())

        Return pdPendingDelivery
    End Function

    ''' <summary>
    ''' Posts the whole delivery object as the body to the collection route; this method does not
    ''' pick between create and update.
    ''' </summary>
    Public Sub SavePendingDelivery(pdPendingDelivery As PendingDelivery)
        Requestors.ExecutePost(ApiUrl, "API/V2/Warehouse/PendingDeliveries", ApiKey, GetTemporalKey(), pdPendingDelivery)
    End Sub

    ''' <summary>
    ''' Sends the raw byte array as the PUT body; for ID 17 the route is
    ''' API/V2/Warehouse/PendingDeliveries/17/hash.
    ''' </summary>
    Public Sub UpdatePendingDeliveryHash(intPendingDeliveryID As Integer, abytHash As Byte())
        Requestors.ExecutePut(ApiUrl, "API/V2/Warehouse/PendingDeliveries/" & intPendingDeliveryID & "/hash", ApiKey, GetTemporalKey(), abytHash)
    End Sub

    ''' <summary>
    ''' Bulk form of the hash update, sending the whole list in one PUT to HashList rather than one
    ''' request per delivery.
    ''' </summary>
    Public Sub UpdatePendingDeliveryHashList(lstHashes As List(Of PendingDeliveryHash))
        Requestors.ExecutePut(ApiUrl, "API/V2/Warehouse/PendingDeliveries/HashList", ApiKey, GetTemporalKey(), lstHashes)
    End Sub

    ''' <summary>
    ''' Deletes one delivery by ID in the route; the bulk form below uses POST instead, because it
    ''' carries a body.
    ''' </summary>
    Public Sub DeletePendingDelivery(intPendingDeliveryID As Integer)
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Warehouse/PendingDeliveries/" & intPendingDeliveryID, ApiKey, GetTemporalKey())
    End Sub

    ''' <summary>
    ''' The IDs travel in a POST body to DeleteList, so a whole batch goes in one request rather
    ''' than as separate DELETE calls.
    ''' </summary>
    Public Sub DeletePendingDeliveryList(lstPendingDeliveryIDs As List(Of Integer))
        Requestors.ExecutePost(ApiUrl, "API/V2/Warehouse/PendingDeliveries/DeleteList", ApiKey, GetTemporalKey(), lstPendingDeliveryIDs)
    End Sub

    ''' <summary>
    ''' Returns whatever integer the Latest route yields, as the server sends it.
    ''' </summary>
    Public Function GetHighestPendingDeliveryID() As Integer
        Dim intHighestID As Integer

        intHighestID = Requestors.ExecuteGet(Of Integer)(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Latest", ApiKey, GetTemporalKey())

        Return intHighestID
    End Function

    ''' <summary>
    ''' Sends the ID as a LastID query parameter rather than in the path, matching the parameter
    ''' that GetReverseUpdatedPendingDeliveries uses.
    ''' </summary>
    Public Function GetReverseUpdatedPendingDeliveriesCount(intLastPendingDeliveryID As Integer) As Integer
        Dim intCount As Integer

        intCount = Requestors.ExecuteGet(Of Integer)(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Updated/Count", ApiKey, GetTemporalKey(), New Requestors.Param("LastID", intLastPendingDeliveryID))

        Return intCount
    End Function

    ''' <summary>
    ''' The Limit parameter is sent only when intLimit has a value. A call with (40, 10) sends
    ''' LastID=40 and Limit=10, while (40) sends LastID=40 alone and leaves the page size to the
    ''' server.
    ''' </summary>
    Public Function GetReverseUpdatedPendingDeliveries(intLastUpdateID As Integer, Optional intLimit As Integer? = Nothing) As (LastID As Integer, Records As List(Of PendingDelivery))
        Dim objUpdate As DeltaUpdate(Of PendingDelivery)

        If intLimit.HasValue Then
            objUpdate = Requestors.ExecuteGet(Of DeltaUpdate(Of PendingDelivery))(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Updated", ApiKey, GetTemporalKey(), New Requestors.Param("LastID", intLastUpdateID), New Requestors.Param("Limit", intLimit.Value))
        Else
            objUpdate = Requestors.ExecuteGet(Of DeltaUpdate(Of PendingDelivery))(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Updated", ApiKey, GetTemporalKey(), New Requestors.Param("LastID", intLastUpdateID))
        End If

        ' Passes on the server's LastID and Records unchanged, as the tuple fields LastID and
        ' Records.
        Return (objUpdate.LastID, objUpdate.Records)
    End Function

#End Region

#Region "CompletedDeliveries"

    ''' <summary>
    ''' The completed-delivery methods follow the pending ones: list, single item by ID, and delete,
    ''' all with the same key handling.
    ''' </summary>
    Public Function GetCompletedDeliveries() As List(Of CompletedDelivery)
        Dim lstCompletedDeliveries As List(Of CompletedDelivery)

        lstCompletedDeliveries = Requestors.ExecuteGet(Of List(Of CompletedDelivery))(ApiUrl, "API/V2/Warehouse/CompletedDeliveries", ApiKey, GetTemporalKey())

        Return lstCompletedDeliveries
    End Function

    Public Function GetCompletedDelivery(intCompletedDeliveryID As Integer) As CompletedDelivery
        Dim cdCompleted As CompletedDelivery

        cdCompleted = Requestors.ExecuteGet(Of CompletedDelivery)(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID, ApiKey, GetTemporalKey())

        Return cdCompleted
    End Function

    Public Sub DeleteCompletedDelivery(intCompletedDeliveryID As Integer)
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID, ApiKey, GetTemporalKey())
    End Sub

    ''' <summary>
    ''' Photos are fetched in two steps: this method returns only the IDs, and
    ''' GetCompletedDeliveryPhoto fetches each one by both the delivery ID and the photo ID.
    ''' </summary>
    Public Function GetCompletedDeliveryPhotoIDs(intCompletedDeliveryID As Integer) As List(Of Integer)
        Dim lstPhotoIDs As List(Of Integer)

        lstPhotoIDs = Requestors.ExecuteGet(Of List(Of Integer))(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID & "/Photos", ApiKey, GetTemporalKey())

        Return lstPhotoIDs
    End Function

    ''' <summary>
    ''' Both IDs go into the path, so delivery 5 and photo 2 give CompletedDeliveries/5/Photos/2.
    ''' </summary>
    Public Function GetCompletedDeliveryPhoto(intCompletedDeliveryID As Integer, intCompletedDeliveryPhotoID As Integer) As CompletedDeliveryPhoto
        Dim cdpPhoto As CompletedDeliveryPhoto

        cdpPhoto = Requestors.ExecuteGet(Of CompletedDeliveryPhoto)(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID & "/Photos/" & intCompletedDeliveryPhotoID, ApiKey, GetTemporalKey())

        Return cdpPhoto
    End Function

    Public Sub DeleteCompletedDeliveryPhoto(intCompletedDeliveryID As Integer, intCompletedDeliveryPhotoID As Integer)
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID & "/Photos/" & intCompletedDeliveryPhotoID, ApiKey, GetTemporalKey())
    End Sub

#End Region

#Region "ReturnedItems"

    ''' <summary>
    ''' The returned-item routes live under Returns, while the C# style names here say ReturnedItem;
    ''' the route strings decide what is requested.
    ''' </summary>
    Public Function GetReturns() As List(Of ReturnedItem)
        Dim lstReturns As List(Of ReturnedItem)

        lstReturns = Requestors.ExecuteGet(Of List(Of ReturnedItem))(ApiUrl, "API/V2/Warehouse/Returns", ApiKey, GetTemporalKey())

        Return lstReturns
    End Function

    Public Function GetReturnedItem(intReturnedItemID As Integer) As ReturnedItem
        Dim aiItem As ReturnedItem

        aiItem = Requestors.ExecuteGet(Of ReturnedItem)(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID, ApiKey, GetTemporalKey())

        Return aiItem
    End Function

    Public Sub DeleteReturnedItem(intReturnedItemID As Integer)
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID, ApiKey, GetTemporalKey())
    End Sub

#End Region

#Region "ReturnedItems Photos"
    ''' <summary>
    ''' Same two-step photo pattern as completed deliveries: list the IDs first, then fetch or
    ''' delete each photo by delivery and photo ID.
    ''' </summary>
    Public Function GetReturnedItemPhotoIDs(intReturnedItemID As Integer) As List(Of Integer)
        Dim lstPhotoIDs As List(Of Integer)

        lstPhotoIDs = Requestors.ExecuteGet(Of List(Of Integer))(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID & "/Photos", ApiKey, GetTemporalKey())

        Return lstPhotoIDs
    End Function

    ''' <summary>
    ''' For returned item 8 and photo 3 the route is Returns/8/Photos/3.
    ''' </summary>
    Public Function GetReturnedItemPhoto(intReturnedItemID As Integer, intReturnedItemPhotoID As Integer) As ReturnedItemPhoto
        Dim aipPhoto As ReturnedItemPhoto

        aipPhoto = Requestors.ExecuteGet(Of ReturnedItemPhoto)(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID & "/Photos/" & intReturnedItemPhotoID, ApiKey, GetTemporalKey())

        Return aipPhoto
    End Function

    Public Sub DeleteReturnedItemPhoto(intReturnedItemID As Integer, intReturnedItemPhotoID As Integer)
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID & "/Photos/" & intReturnedItemPhotoID, ApiKey, GetTemporalKey())
    End Sub
#End Region

#Region "Temporal Key Requester"
    ''' <summary>
    ''' Builds the per-request key from ApiPassword; the timestamp it depends on lives in Security,
    ''' so it is shared and not reset per instance.
    ''' </summary>
    Private Function GetTemporalKey() As String
        ' Refreshes only when Security says its timestamp is not valid. The time fetch passes
        ' Nothing for both keys, since a key cannot be built without a timestamp, which avoids a
        ' recursive call back into this method.
        If Not Security.TimestampValid Then Security.SetTimestamp(Requestors.ExecuteGet(Of DateTime)(ApiUrl, "API/V2/Warehouse/timedate", Nothing, Nothing))

        ' Called on every request, even right after a refresh, so each call gets a key computed at
        ' that moment.
        Return Security.GetTemporalKey(ApiPassword)
    End Function
#End Region

#Region "Async API Calls"
#Region "General"

    ''' <summary>
    ''' Async mirror of GetTimeDate; like it, it sends no credentials.
    ''' </summary>
    Public Async Function GetTimeDateAsync() As Task(Of Date)
        Return Await Requestors.ExecuteGetAsync(Of Date)(ApiUrl, "API/V2/Warehouse/timedate", Nothing, Nothing)
    End Function

#End Region

#Region "PendingDeliveries"

    ''' <summary>
    ''' Await GetTemporalKeyAsync() finishes, including any time refresh, before ExecuteGetAsync is
    ''' called, so the order is the same as in the sync version.
    ''' </summary>
    Public Async Function GetPendingDeliveryListAsync() As Task(Of List(Of PendingDelivery))
        Dim lstPendingDeliveries As List(Of PendingDelivery)

        lstPendingDeliveries = Await Requestors.ExecuteGetAsync(Of List(Of PendingDelivery))(ApiUrl, "API/V2/Warehouse/PendingDeliveries", ApiKey, Await GetTemporalKeyAsync())

        Return lstPendingDeliveries
    End Function

    Public Async Function GetPendingDeliveryHashListAsync() As Task(Of List(Of PendingDeliveryHash))
        Dim lstPendingDeliveryHashes As List(Of PendingDeliveryHash)

        lstPendingDeliveryHashes = Await Requestors.ExecuteGetAsync(Of List(Of PendingDeliveryHash))(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Hashes", ApiKey, Await GetTemporalKeyAsync())

        Return lstPendingDeliveryHashes
    End Function

    Public Async Function GetPendingDeliveryAsync(intPendingDeliveryID As Integer) As Task(Of PendingDelivery)
        Dim pdPendingDelivery As PendingDelivery

        pdPendingDelivery = Await Requestors.ExecuteGetAsync(Of PendingDelivery)(ApiUrl, "API/V2/Warehouse/PendingDeliveries/" & intPendingDeliveryID, ApiKey, Await GetTemporalKeyAsync())

        Return pdPendingDelivery
    End Function

    ''' <summary>
    ''' The async bodyless methods return Task, so callers must await them to see any failure raised
    ''' by Requestors.
    ''' </summary>
    Public Async Function SavePendingDeliveryAsync(pdPendingDelivery As PendingDelivery) As Task
        Await Requestors.ExecutePostAsync(ApiUrl, "API/V2/Warehouse/PendingDeliveries", ApiKey, Await GetTemporalKeyAsync(), pdPendingDelivery)
    End Function

    ''' <summary>
    ''' Same route and raw byte body as UpdatePendingDeliveryHash.
    ''' </summary>
    Public Async Function UpdatePendingDeliveryHashAsync(intPendingDeliveryID As Integer, abytHash As Byte()) As Task
        Await Requestors.ExecutePutAsync(ApiUrl, "API/V2/Warehouse/PendingDeliveries/" & intPendingDeliveryID & "/hash", ApiKey, Await GetTemporalKeyAsync(), abytHash)
    End Function

    Public Async Function UpdatePendingDeliveryHashListAsync(lstHashes As List(Of PendingDeliveryHash)) As Task
        Await Requestors.ExecutePutAsync(ApiUrl, "API/V2/Warehouse/PendingDeliveries/HashList", ApiKey, Await GetTemporalKeyAsync(), lstHashes)
    End Function

    Public Async Function DeletePendingDeliveryAsync(intPendingDeliveryID As Integer) As Task
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Warehouse/PendingDeliveries/" & intPendingDeliveryID, ApiKey, Await GetTemporalKeyAsync())
    End Function

    ''' <summary>
    ''' Shares the name DeletePendingDeliveryAsync with the single-ID overload, unlike the sync
    ''' DeletePendingDeliveryList. Passing a List(Of Integer) picks this bulk POST to DeleteList,
    ''' and an Integer picks the DELETE.
    ''' </summary>
    Public Async Function DeletePendingDeliveryAsync(lstPendingDeliveryIDs As List(Of Integer)) As Task
        Await Requestors.ExecutePostAsync(ApiUrl, "API/V2/Warehouse/PendingDeliveries/DeleteList", ApiKey, Await GetTemporalKeyAsync(), lstPendingDeliveryIDs)
    End Function

    Public Async Function GetHighestPendingDeliveryIDAsync() As Task(Of Integer)
        Dim intHighestID As Integer

        intHighestID = Await Requestors.ExecuteGetAsync(Of Integer)(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Latest", ApiKey, Await GetTemporalKeyAsync())

        Return intHighestID
    End Function

    Public Async Function GetReverseUpdatedPendingDeliveriesCountAsync(intLastPendingDeliveryID As Integer) As Task(Of Integer)
        Dim intCount As Integer

        intCount = Await Requestors.ExecuteGetAsync(Of Integer)(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Updated/Count", ApiKey, Await GetTemporalKeyAsync(), New Requestors.Param("LastID", intLastPendingDeliveryID))

        Return intCount
    End Function

    ''' <summary>
    ''' Same Limit rule as the sync version: the parameter is omitted when intLimit is Nothing.
    ''' </summary>
    Public Async Function GetReverseUpdatedPendingDeliveriesAsync(intLastPendingDeliveryID As Integer, Optional intLimit As Integer? = Nothing) As Task(Of (LastID As Integer, Records As List(Of PendingDelivery)))
        Dim objUpdate As DeltaUpdate(Of PendingDelivery)

        If intLimit.HasValue Then
            objUpdate = Await Requestors.ExecuteGetAsync(Of DeltaUpdate(Of PendingDelivery))(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Updated", ApiKey, Await GetTemporalKeyAsync(), New Requestors.Param("LastID", intLastPendingDeliveryID), New Requestors.Param("Limit", intLimit.Value))
        Else
            objUpdate = Await Requestors.ExecuteGetAsync(Of DeltaUpdate(Of PendingDelivery))(ApiUrl, "API/V2/Warehouse/PendingDeliveries/Updated", ApiKey, Await GetTemporalKeyAsync(), New Requestors.Param("LastID", intLastPendingDeliveryID))
        End If

        ' The private DeltaUpdate is unpacked here for the same reason as in the sync method.
        Return (objUpdate.LastID, objUpdate.Records)
    End Function

#End Region

#Region "CompletedDeliveries"

    ''' <summary>
    ''' The async completed-delivery methods match their sync counterparts route for route.
    ''' </summary>
    Public Async Function GetCompletedDeliveriesAsync() As Task(Of List(Of CompletedDelivery))
        Dim lstCompletedDeliveries As List(Of CompletedDelivery)

        lstCompletedDeliveries = Await Requestors.ExecuteGetAsync(Of List(Of CompletedDelivery))(ApiUrl, "API/V2/Warehouse/CompletedDeliveries", ApiKey, Await GetTemporalKeyAsync())

        Return lstCompletedDeliveries
    End Function

    Public Async Function GetCompletedDeliveryAsync(intCompletedDeliveryID As Integer) As Task(Of CompletedDelivery)
        Dim cdCompleted As CompletedDelivery

        cdCompleted = Await Requestors.ExecuteGetAsync(Of CompletedDelivery)(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID, ApiKey, Await GetTemporalKeyAsync())

        Return cdCompleted
    End Function

    Public Async Function DeleteCompletedDeliveryAsync(intCompletedDeliveryID As Integer) As Task
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID, ApiKey, Await GetTemporalKeyAsync())
    End Function

    Public Async Function GetCompletedDeliveryPhotoIDsAsync(intCompletedDeliveryID As Integer) As Task(Of List(Of Integer))
        Dim lstPhotoIDs As List(Of Integer)

        lstPhotoIDs = Await Requestors.ExecuteGetAsync(Of List(Of Integer))(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID & "/Photos", ApiKey, Await GetTemporalKeyAsync())

        Return lstPhotoIDs
    End Function

    Public Async Function GetCompletedDeliveryPhotoAsync(intCompletedDeliveryID As Integer, intCompletedDeliveryPhotoID As Integer) As Task(Of CompletedDeliveryPhoto)
        Dim cdpPhoto As CompletedDeliveryPhoto

        cdpPhoto = Await Requestors.ExecuteGetAsync(Of CompletedDeliveryPhoto)(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID & "/Photos/" & intCompletedDeliveryPhotoID, ApiKey, Await GetTemporalKeyAsync())

        Return cdpPhoto
    End Function

    ''' <summary>
    ''' Deletes one photo by both IDs, the same as DeleteCompletedDeliveryPhoto.
    ''' </summary>
    Public Async Function DeleteCompletedDeliveryPhotoAsync(intCompletedDeliveryID As Integer, intCompletedDeliveryPhotoID As Integer) As Task
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Warehouse/CompletedDeliveries/" & intCompletedDeliveryID & "/Photos/" & intCompletedDeliveryPhotoID, ApiKey, Await GetTemporalKeyAsync())
    End Function


#End Region

#Region "ReturnedItems"

    ''' <summary>
    ''' The async returned-item methods mirror the sync ones under the Returns routes.
    ''' </summary>
    Public Async Function GetReturnsAsync() As Task(Of List(Of ReturnedItem))
        Dim lstReturns As List(Of ReturnedItem)

        lstReturns = Await Requestors.ExecuteGetAsync(Of List(Of ReturnedItem))(ApiUrl, "API/V2/Warehouse/Returns", ApiKey, Await GetTemporalKeyAsync())

        Return lstReturns
    End Function

    Public Async Function GetReturnedItemAsync(intReturnedItemID As Integer) As Task(Of ReturnedItem)
        Dim aiItem As ReturnedItem

        aiItem = Await Requestors.ExecuteGetAsync(Of ReturnedItem)(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID, ApiKey, Await GetTemporalKeyAsync())

        Return aiItem
    End Function

    Public Async Function DeleteReturnedItemAsync(intReturnedItemID As Integer) As Task
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID, ApiKey, Await GetTemporalKeyAsync())
    End Function

#End Region

#Region "ReturnedItems Photos"
    ''' <summary>
    ''' Returns only photo IDs; each photo is then fetched with GetReturnedItemPhotoAsync.
    ''' </summary>
    Public Async Function GetReturnedItemPhotoIDsAsync(intReturnedItemID As Integer) As Task(Of List(Of Integer))
        Dim lstPhotoIDs As List(Of Integer)

        lstPhotoIDs = Await Requestors.ExecuteGetAsync(Of List(Of Integer))(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID & "/Photos", ApiKey, Await GetTemporalKeyAsync())

        Return lstPhotoIDs
    End Function

    Public Async Function GetReturnedItemPhotoAsync(intReturnedItemID As Integer, intReturnedItemPhotoID As Integer) As Task(Of ReturnedItemPhoto)
        Dim aipPhoto As ReturnedItemPhoto

        aipPhoto = Await Requestors.ExecuteGetAsync(Of ReturnedItemPhoto)(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID & "/Photos/" & intReturnedItemPhotoID, ApiKey, Await GetTemporalKeyAsync())

        Return aipPhoto
    End Function

    Public Async Function DeleteReturnedItemPhotoAsync(intReturnedItemID As Integer, intReturnedItemPhotoID As Integer) As Task
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Warehouse/Returns/" & intReturnedItemID & "/Photos/" & intReturnedItemPhotoID, ApiKey, Await GetTemporalKeyAsync())
    End Function
#End Region

#Region "Temporal Key Requester"
    ''' <summary>
    ''' Async twin of GetTemporalKey, sharing the same Security state. Concurrent calls may each see
    ''' an invalid timestamp and each fetch the time, because nothing here serialises them.
    ''' </summary>
    Private Async Function GetTemporalKeyAsync() As Task(Of String)
        ' The time fetch is awaited before SetTimestamp, so Security gets a value before
        ' GetTemporalKey reads it on the next line.
        If Not Security.TimestampValid Then Security.SetTimestamp(Await Requestors.ExecuteGetAsync(Of DateTime)(ApiUrl, "API/V2/Warehouse/timedate", Nothing, Nothing))

        Return Security.GetTemporalKey(ApiPassword)
    End Function
#End Region
#End Region

End Class
