' Stand-in for the proof-of-delivery web service, which can't be had here: it answers every route
' that PoDClient's CompanyApi and WarehouseApi call, on 127.0.0.1, with its data in a JSON file
' that is read at start and written back after every change.
'
'   mono PoDService.exe PORT DATAFILE
'
' The data file holds the keys ("Company" and "Warehouse", each {"ApiKey", "ApiPassword"}) and one
' array per resource; see the README's sample.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Private m_strDataFile As String
    Private m_joData As JObject
    Private ReadOnly m_objLock As New Object

    ''' <summary>
    ''' An answer other than 200: its status and the {"Type", "Message"} body.
    ''' </summary>
    Private Class HttpError
        Inherits Exception
        Public ReadOnly Status As HttpStatusCode
        Public Sub New(hscStatus As HttpStatusCode, strMessage As String)
            MyBase.New(strMessage)
            Status = hscStatus
        End Sub
    End Class

    ''' <summary>
    ''' A resource kept as an array of the data file: its key field and its photo array, if any.
    ''' </summary>
    Private Class Resource
        Public Name As String
        Public Key As String
        Public PhotoArray As String
        Public PhotoKey As String
        Public CanSave As Boolean
        Public CanDelete As Boolean = True
    End Class

    Private ReadOnly m_dicCompany As New Dictionary(Of String, Resource)(StringComparer.OrdinalIgnoreCase) From {
        {"Vehicles", New Resource With {.Name = "Vehicles", .Key = "VehicleID", .CanSave = True}},
        {"PaymentTypes", New Resource With {.Name = "PaymentTypes", .Key = "PaymentTypeID", .CanSave = True}},
        {"Employees", New Resource With {.Name = "Employees", .Key = "EmployeeID", .CanSave = True}},
        {"ReturnNotesTemplates", New Resource With {.Name = "ReturnNotesTemplates", .Key = "ReturnNotesTemplateID", .CanSave = True}},
        {"Photos", New Resource With {.Name = "Photos", .Key = "PhotoID"}},
        {"Devices", New Resource With {.Name = "Devices", .Key = "DeviceID", .CanDelete = False}}}

    Private ReadOnly m_dicWarehouse As New Dictionary(Of String, Resource)(StringComparer.OrdinalIgnoreCase) From {
        {"PendingDeliveries", New Resource With {.Name = "PendingDeliveries", .Key = "PendingDeliveryID", .CanSave = True}},
        {"CompletedDeliveries", New Resource With {.Name = "CompletedDeliveries", .Key = "CompletedDeliveryID",
                                                   .PhotoArray = "CompletedDeliveryPhotos", .PhotoKey = "CompletedDeliveryPhotoID"}},
        {"Returns", New Resource With {.Name = "Returns", .Key = "ReturnedItemID",
                                       .PhotoArray = "ReturnedItemPhotos", .PhotoKey = "ReturnedItemPhotoID"}}}

    Sub Main(astrArgs As String())
        If astrArgs.Length < 2 Then
            Console.Error.WriteLine("usage: PoDService.exe PORT DATAFILE")
            Environment.Exit(2)
        End If
        m_strDataFile = astrArgs(1)
        m_joData = JObject.Parse(File.ReadAllText(m_strDataFile))

        Dim hlListener As New HttpListener
        hlListener.Prefixes.Add("http://127.0.0.1:" & astrArgs(0) & "/")
        hlListener.Start()
        Console.WriteLine("PoD service stand-in listening on http://127.0.0.1:" & astrArgs(0) & "/")
        Do
            Dim hlcContext As HttpListenerContext = hlListener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(hlcContext))
        Loop
    End Sub

    Private Sub Answer(hlcContext As HttpListenerContext)
        Dim hscStatus As HttpStatusCode = HttpStatusCode.OK
        Dim jtAnswer As JToken
        Try
            Dim strBody As String
            Using srBody As New StreamReader(hlcContext.Request.InputStream, Encoding.UTF8)
                strBody = srBody.ReadToEnd()
            End Using
            SyncLock m_objLock
                jtAnswer = Route(hlcContext.Request, strBody)
            End SyncLock
        Catch ex As HttpError
            hscStatus = ex.Status
            jtAnswer = New JObject From {{"Type", ex.Status.ToString()}, {"Message", ex.Message}}
        Catch ex As Exception
            hscStatus = HttpStatusCode.InternalServerError
            jtAnswer = New JObject From {{"Type", ex.GetType().Name}, {"Message", ex.Message}}
        End Try

        Dim abytAnswer As Byte() = Encoding.UTF8.GetBytes(If(jtAnswer, JValue.CreateNull()).ToString(Formatting.None))
        hlcContext.Response.StatusCode = hscStatus
        hlcContext.Response.ContentType = "application/json"
        hlcContext.Response.OutputStream.Write(abytAnswer, 0, abytAnswer.Length)
        hlcContext.Response.Close()
    End Sub

    ''' <summary>
    ''' API/V2/{Company|Warehouse}/{route}; returns the JSON answer.
    ''' </summary>
    Private Function Route(hlrRequest As HttpListenerRequest, strBody As String) As JToken
        Dim astrPath As String() = hlrRequest.Url.AbsolutePath.Trim("/"c).Split("/"c)
        If astrPath.Length < 4 OrElse Not astrPath(0).Equals("API", StringComparison.OrdinalIgnoreCase) OrElse
           Not astrPath(1).Equals("V2", StringComparison.OrdinalIgnoreCase) Then
            Throw New HttpError(HttpStatusCode.NotFound, "No such route: " & hlrRequest.Url.AbsolutePath)
        End If
        Dim strArea As String = astrPath(2)
        Dim astrRest As String() = astrPath.Skip(3).ToArray()
        Dim strMethod As String = hlrRequest.HttpMethod

        If astrRest(0).Equals("timedate", StringComparison.OrdinalIgnoreCase) Then Return New JValue(Date.UtcNow)

        Dim dicResources As Dictionary(Of String, Resource)
        If strArea.Equals("Company", StringComparison.OrdinalIgnoreCase) Then
            dicResources = m_dicCompany
        ElseIf strArea.Equals("Warehouse", StringComparison.OrdinalIgnoreCase) Then
            dicResources = m_dicWarehouse
        Else
            Throw New HttpError(HttpStatusCode.NotFound, "No such area: " & strArea)
        End If
        CheckKeys(hlrRequest, CType(m_joData(If(dicResources Is m_dicCompany, "Company", "Warehouse")), JObject))

        Dim jtBody As JToken = Nothing
        If strBody.Length > 0 Then
            Try
                jtBody = JToken.Parse(strBody)
            Catch ex As JsonException
                Throw New HttpError(HttpStatusCode.BadRequest, "Malformed body: " & ex.Message)
            End Try
        End If

        If dicResources Is m_dicCompany AndAlso astrRest(0).Equals("GPS", StringComparison.OrdinalIgnoreCase) Then
            Dim intLast As Integer = QueryInt(hlrRequest, "LastGpsDataID", 0)
            Dim intLimit As Integer = QueryInt(hlrRequest, "RecordLimit", Integer.MaxValue)
            Return New JArray(Items("GpsEntries").Where(Function(jt) CInt(jt("GpsDataID")) > intLast).
                              OrderBy(Function(jt) CInt(jt("GpsDataID"))).Take(intLimit))
        End If
        If dicResources Is m_dicWarehouse AndAlso astrRest(0).Equals("PendingDeliveries", StringComparison.OrdinalIgnoreCase) AndAlso
           astrRest.Length > 1 AndAlso (Not IsNumeric(astrRest(1)) OrElse astrRest.Length = 3) Then
            Return PendingDeliveryRoute(hlrRequest, strMethod, astrRest, jtBody)
        End If

        Dim rsResource As Resource = Nothing
        If Not dicResources.TryGetValue(astrRest(0), rsResource) Then Throw New HttpError(HttpStatusCode.NotFound, "No such route: " & astrRest(0))
        Dim jaItems As JArray = Items(rsResource.Name)

        If astrRest.Length = 1 Then
            If strMethod = "GET" Then Return jaItems
            If strMethod = "POST" AndAlso rsResource.CanSave Then
                Dim joRecord As JObject = TryCast(jtBody, JObject)
                If joRecord Is Nothing OrElse joRecord(rsResource.Key) Is Nothing Then Throw New HttpError(HttpStatusCode.BadRequest, "A " & rsResource.Key & " record is expected.")
                Dim joOld As JObject = Find(jaItems, rsResource.Key, CInt(joRecord(rsResource.Key)), False)
                If joOld IsNot Nothing Then joOld.Replace(joRecord) Else jaItems.Add(joRecord)
                Save()
                Return Nothing
            End If
        Else
            Dim intID As Integer = ParseID(astrRest(1))
            Dim joRecord As JObject = Find(jaItems, rsResource.Key, intID, True)
            If astrRest.Length = 2 Then
                If strMethod = "GET" Then Return joRecord
                If strMethod = "DELETE" AndAlso rsResource.CanDelete Then
                    joRecord.Remove()
                    Save()
                    Return Nothing
                End If
            ElseIf rsResource.PhotoArray IsNot Nothing AndAlso astrRest(2).Equals("Photos", StringComparison.OrdinalIgnoreCase) Then
                Dim jaPhotos As JArray = Items(rsResource.PhotoArray)
                Dim lstOwn As List(Of JToken) = jaPhotos.Where(Function(jt) CInt(jt(rsResource.Key)) = intID).ToList()
                If astrRest.Length = 3 AndAlso strMethod = "GET" Then Return New JArray(lstOwn.Select(Function(jt) jt(rsResource.PhotoKey)))
                If astrRest.Length = 4 Then
                    Dim intPhotoID As Integer = ParseID(astrRest(3))
                    Dim jtPhoto As JToken = lstOwn.FirstOrDefault(Function(jt) CInt(jt(rsResource.PhotoKey)) = intPhotoID)
                    If jtPhoto Is Nothing Then Throw New HttpError(HttpStatusCode.NotFound, "No photo " & intPhotoID)
                    If strMethod = "GET" Then Return jtPhoto
                    If strMethod = "DELETE" Then
                        jtPhoto.Remove()
                        Save()
                        Return Nothing
                    End If
                End If
            End If
        End If
        Throw New HttpError(HttpStatusCode.NotFound, "No such route: " & strMethod & " " & hlrRequest.Url.AbsolutePath)
    End Function

    ''' <summary>
    ''' The pending-delivery routes with a word after PendingDeliveries: Hashes, HashList,
    ''' DeleteList, Latest, Updated, Updated/Count, and {id}/hash.
    ''' </summary>
    Private Function PendingDeliveryRoute(hlrRequest As HttpListenerRequest, strMethod As String, astrRest As String(), jtBody As JToken) As JToken
        Dim jaItems As JArray = Items("PendingDeliveries")
        Dim strRoute As String = String.Join("/", astrRest.Skip(1)).ToLowerInvariant()
        Select Case strMethod & " " & strRoute
            Case "GET hashes"
                Return New JArray(jaItems.Select(Function(jt) New JObject From {{"ID", jt("PendingDeliveryID")}, {"Hash", jt("Hash")}}))
            Case "PUT hashlist"
                For Each jtHash In ExpectArray(jtBody)
                    Find(jaItems, "PendingDeliveryID", CInt(jtHash("ID")), True)("Hash") = jtHash("Hash")
                Next
            Case "POST deletelist"
                For Each jtID In ExpectArray(jtBody)
                    Find(jaItems, "PendingDeliveryID", CInt(jtID), False)?.Remove()
                Next
            Case "GET latest"
                Return New JValue(jaItems.Select(Function(jt) CInt(jt("PendingDeliveryID"))).DefaultIfEmpty(0).Max())
            Case "GET updated/count"
                Return New JValue(UpdatesAfter(QueryInt(hlrRequest, "LastID", 0)).Count())
            Case "GET updated"
                Dim intLast As Integer = QueryInt(hlrRequest, "LastID", 0)
                Dim lstUpdates As List(Of JToken) = UpdatesAfter(intLast).Take(QueryInt(hlrRequest, "Limit", Integer.MaxValue)).ToList()
                Return New JObject From {
                    {"LastID", If(lstUpdates.Count > 0, CInt(lstUpdates.Last()("UpdateID")), intLast)},
                    {"Records", New JArray(lstUpdates.Select(Function(jt) Find(jaItems, "PendingDeliveryID", CInt(jt("PendingDeliveryID")), False)).
                                           Where(Function(jo) jo IsNot Nothing))}}
            Case Else
                If astrRest.Length = 3 AndAlso strMethod = "PUT" AndAlso astrRest(2).Equals("hash", StringComparison.OrdinalIgnoreCase) Then
                    If jtBody Is Nothing OrElse jtBody.Type <> JTokenType.String Then Throw New HttpError(HttpStatusCode.BadRequest, "A hash is expected.")
                    Find(jaItems, "PendingDeliveryID", ParseID(astrRest(1)), True)("Hash") = jtBody
                Else
                    Throw New HttpError(HttpStatusCode.NotFound, "No such route: " & strMethod & " " & hlrRequest.Url.AbsolutePath)
                End If
        End Select
        Save()
        Return Nothing
    End Function

    ''' <summary>
    ''' The count updates that devices made ("PendingDeliveryUpdates": {"UpdateID", "PendingDeliveryID"}),
    ''' after the cursor, in UpdateID order.
    ''' </summary>
    Private Function UpdatesAfter(intLastID As Integer) As IEnumerable(Of JToken)
        Return Items("PendingDeliveryUpdates").Where(Function(jt) CInt(jt("UpdateID")) > intLastID).OrderBy(Function(jt) CInt(jt("UpdateID")))
    End Function

    ''' <summary>
    ''' ApiKey must be the area's key, and ApiTemporalKey the key that Security makes from the
    ''' area's password at this service's time, or one 30-second step either side.
    ''' </summary>
    Private Sub CheckKeys(hlrRequest As HttpListenerRequest, joKeys As JObject)
        If joKeys Is Nothing OrElse hlrRequest.Headers("ApiKey") <> CStr(joKeys("ApiKey")) Then
            Throw New HttpError(HttpStatusCode.Unauthorized, "Unknown API key.")
        End If
        Dim dtNow As Date = Date.UtcNow
        For Each intStep In {-1, 0, 1}
            PoDClient.Security.SetTimestamp(dtNow.AddSeconds(30 * intStep))
            If hlrRequest.Headers("ApiTemporalKey") = PoDClient.Security.GetTemporalKey(CStr(joKeys("ApiPassword"))) Then Return
        Next
        Throw New HttpError(HttpStatusCode.Unauthorized, "Wrong temporal key.")
    End Sub

    Private Function Items(strName As String) As JArray
        Dim jaItems As JArray = TryCast(m_joData(strName), JArray)
        If jaItems Is Nothing Then
            jaItems = New JArray
            m_joData(strName) = jaItems
        End If
        Return jaItems
    End Function

    Private Function Find(jaItems As JArray, strKey As String, intID As Integer, blnRequired As Boolean) As JObject
        Dim joRecord As JObject = jaItems.OfType(Of JObject).FirstOrDefault(Function(jo) jo(strKey) IsNot Nothing AndAlso CInt(jo(strKey)) = intID)
        If joRecord Is Nothing AndAlso blnRequired Then Throw New HttpError(HttpStatusCode.NotFound, "No record with " & strKey & " " & intID)
        Return joRecord
    End Function

    Private Function ExpectArray(jtBody As JToken) As JArray
        If TypeOf jtBody IsNot JArray Then Throw New HttpError(HttpStatusCode.BadRequest, "A list is expected.")
        Return DirectCast(jtBody, JArray)
    End Function

    Private Function ParseID(strID As String) As Integer
        Dim intID As Integer
        If Not Integer.TryParse(strID, intID) Then Throw New HttpError(HttpStatusCode.BadRequest, "Not an ID: " & strID)
        Return intID
    End Function

    Private Function QueryInt(hlrRequest As HttpListenerRequest, strName As String, intDefault As Integer) As Integer
        Dim strValue As String = hlrRequest.QueryString(strName)
        If strValue Is Nothing Then Return intDefault
        Return ParseID(strValue)
    End Function

    Private Sub Save()
        File.WriteAllText(m_strDataFile, m_joData.ToString(Formatting.Indented))
    End Sub
End Module
