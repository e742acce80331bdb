Imports System.IO
Imports PoDClient

''' <summary>
''' The client library's calls against the PoD web service stand-in, each test on its own data file.
''' </summary>
Public Class PoDClientTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of this class for each test, so each test gets its own temp file:
    ''' the constructor fills it with the seed JSON and Dispose deletes it, and writes made in one
    ''' test never reach another.
    ''' </summary>
    Private ReadOnly m_strDataFile As String = Path.GetTempFileName()
    ''' <summary>
    ''' The PoDService.exe process serving that file; Company and Warehouse point their clients at
    ''' its Url.
    ''' </summary>
    Private ReadOnly m_siService As StandIn

    Public Sub New()
        ' Seeds the key pairs both clients log in with and the records the read tests expect.
        ' GpsEntries are listed as 3, 1, 2, so the ascending results in DeviceRecordsAreRead show
        ' that the service sorts them. PendingDeliveryUpdates names delivery 21 twice, in updates
        ' 1 and 3, so the cursor test meets it on two pages.
        File.WriteAllText(m_strDataFile, "{
  ""Company"": {""ApiKey"": ""co-key"", ""ApiPassword"": ""co-pass""},
  ""Warehouse"": {""ApiKey"": ""wh-key"", ""ApiPassword"": ""wh-pass""},
  ""Photos"": [{""PhotoID"": 1, ""EmployeeID"": 4, ""VehicleID"": 2, ""TimestampUTC"": ""2026-12-01T10:00:00Z"", ""ImageData"": ""AQID""}],
  ""Devices"": [{""DeviceID"": 9, ""Name"": ""Van 9""}],
  ""GpsEntries"": [{""GpsDataID"": 3, ""DeviceID"": 9, ""Latitude"": 1.5}, {""GpsDataID"": 1, ""DeviceID"": 9}, {""GpsDataID"": 2, ""DeviceID"": 9}],
  ""CompletedDeliveries"": [{""CompletedDeliveryID"": 5, ""PendingDeliveryID"": 12, ""AcceptPerson"": ""Bob"", ""DeliveredItems"": [""A1""],
                             ""Payments"": [{""PaymentType"": ""Cash"", ""PaymentAmount"": 12.5}]}],
  ""CompletedDeliveryPhotos"": [{""CompletedDeliveryPhotoID"": 50, ""CompletedDeliveryID"": 5, ""ImageData"": ""BAU=""}],
  ""Returns"": [{""ReturnedItemID"": 6, ""CompanyName"": ""Shop"", ""ReturnedCartonCount"": 2}],
  ""ReturnedItemPhotos"": [{""ReturnedItemPhotoID"": 60, ""ReturnedItemID"": 6, ""ImageData"": ""Bgc=""}],
  ""PendingDeliveryUpdates"": [{""UpdateID"": 1, ""PendingDeliveryID"": 21}, {""UpdateID"": 2, ""PendingDeliveryID"": 22}, {""UpdateID"": 3, ""PendingDeliveryID"": 21}]
}")
        ' The file is written first because its path goes on the command line; StandIn's
        ' constructor returns only once the service accepts connections.
        m_siService = New StandIn("PoDService.exe", m_strDataFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and awaited before the file is deleted, so it can no longer write
        ' to the file afterwards.
        m_siService.Dispose()
        File.Delete(m_strDataFile)
    End Sub

    ''' <summary>
    ''' A client with the seeded company key pair; the error test builds its own clients with wrong
    ''' pairs to provoke rejections.
    ''' </summary>
    Private Function Company() As CompanyApi
        Return New CompanyApi(m_siService.Url, "co-key", "co-pass")
    End Function

    Private Function Warehouse() As WarehouseApi
        Return New WarehouseApi(m_siService.Url, "wh-key", "wh-pass")
    End Function

    ''' <summary>
    ''' Mixes sync and async calls on one client; saving an existing ID replaces the record, and the
    ''' last check reads the raw file to show that changes are persisted.
    ''' </summary>
    <Fact>
    Public Async Function UploadedListsAreSavedReadAndDeleted() As Task
        Dim caApi As CompanyApi = Company()

        caApi.SaveEmployee(New Employee With {.EmployeeID = 3, .Name = "Ann", .PasswordHash = {1, 2}})
        ' Same EmployeeID 3 as the previous save, so the Single() checks below pass only if this
        ' call overwrote that record instead of adding a second.
        Await caApi.SaveEmployeeAsync(New Employee With {.EmployeeID = 3, .Name = "Ann B"})
        caApi.SavePaymentType(New PaymentType With {.PaymentTypeID = 1, .Name = "Cash"})
        Await caApi.SaveReturnNotesTemplateAsync(New ReturnNotesTemplate With {.ReturnNotesTemplateID = 2, .Text = "Damaged"})
        caApi.SaveVehicle(New Vehicle With {.VehicleID = 7, .Name = "ABC123"})
        Await caApi.SaveVehicleAsync(New Vehicle With {.VehicleID = 8, .Name = "XYZ"})

        Assert.Equal("Ann B", caApi.GetEmployeeList().Single().Name)
        Assert.Equal("Ann B", (Await caApi.GetEmployeeAsync(3)).Name)
        Assert.Equal("Cash", (Await caApi.GetPaymentTypeListAsync()).Single().Name)
        Assert.Equal("Damaged", caApi.GetReturnNotesTemplate(2).Text)
        ' Assert.Equal compares sequences in order, so the list must return 7 before 8.
        Assert.Equal({7, 8}, caApi.GetVehicleList().Select(Function(v) v.VehicleID))

        caApi.DeleteVehicle(7)
        Await caApi.DeleteEmployeeAsync(3)
        Assert.Equal("XYZ", (Await caApi.GetVehicleListAsync()).Single().Name)
        Assert.Empty(caApi.GetEmployeeList())
        Assert.Contains("""XYZ""", File.ReadAllText(m_strDataFile))
    End Function

    <Fact>
    Public Async Function DeviceRecordsAreRead() As Task
        Dim caApi As CompanyApi = Company()

        ' The ID comes from the list, so the list and the single fetch must agree; ImageData
        ' arrives as bytes decoded from the file's base64 text, and TimestampUTC as a Date.
        Dim phPhoto As Photo = caApi.GetPhoto(caApi.GetPhotosList().Single().PhotoID)
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, phPhoto.ImageData)
        Assert.Equal(New Date(2026, 12, 1, 10, 0, 0), phPhoto.TimestampUTC)
        Await caApi.DeletePhotoAsync(1)
        Assert.Empty(caApi.GetPhotosList())

        Assert.Equal("Van 9", (Await caApi.GetDeviceAsync(9)).Name)
        Assert.Single(caApi.GetDeviceList())

        ' The first argument is the last GpsDataID already seen, so after 1 come 2 and 3; Nothing
        ' as the second argument sets no limit here.
        Assert.Equal({2, 3}, caApi.GetNewGpsEntries(1, Nothing).Select(Function(g) g.GpsDataID))
        ' After 0 with a limit of 2 gives the two lowest IDs, 1 and 2, in ascending order,
        ' although the file lists 3 first.
        Assert.Equal({1, 2}, (Await caApi.GetNewGpsEntriesAsync(0, 2)).Select(Function(g) g.GpsDataID))
        Assert.Equal(1.5D, caApi.GetNewGpsEntries(2, 1).Single().Latitude)
    End Function

    <Fact>
    Public Async Function PendingDeliveriesAndTheirHashesAreKept() As Task
        Dim waApi As WarehouseApi = Warehouse()
        Dim pdDelivery As New PendingDelivery With {.PendingDeliveryID = 21, .CompanyName = "Shop", .Hash = {1}}
        pdDelivery.Items.Add(New PendingDeliveryItem With {.ProductEAN = "000000000123"})
        waApi.SavePendingDelivery(pdDelivery)
        Await waApi.SavePendingDeliveryAsync(New PendingDelivery With {.PendingDeliveryID = 22, .Hash = {2}})
        Await waApi.SavePendingDeliveryAsync(New PendingDelivery With {.PendingDeliveryID = 23})

        Assert.Equal("000000000123", waApi.GetPendingDelivery(21).Items.Single().ProductEAN)
        Assert.Equal(23, Await waApi.GetHighestPendingDeliveryIDAsync())
        waApi.UpdatePendingDeliveryHash(21, {9, 9})
        Await waApi.UpdatePendingDeliveryHashListAsync(New List(Of PendingDeliveryHash) From {New PendingDeliveryHash With {.ID = 22, .Hash = {8}}})
        ' Hashes in ID order 21, 22, 23: the single update replaced {1} with {9, 9}, the list
        ' update replaced {2} with {8}, and 23 was saved without one.
        Assert.Equal({New Byte() {9, 9}, New Byte() {8}, Nothing}, waApi.GetPendingDeliveryHashList().Select(Function(h) h.Hash))

        ' ID 99 does not exist; no exception is expected and 22 is still removed, so an unknown ID
        ' in the list is passed over.
        waApi.DeletePendingDeliveryList(New List(Of Integer) From {22, 99})
        Await waApi.DeletePendingDeliveryAsync(23)
        Assert.Equal(21, (Await waApi.GetPendingDeliveryListAsync()).Single().PendingDeliveryID)
    End Function

    <Fact>
    Public Async Function CompletedDeliveriesAndReturnsAreReadWithTheirPhotos() As Task
        Dim waApi As WarehouseApi = Warehouse()

        Dim cdDelivery As CompletedDelivery = waApi.GetCompletedDeliveries().Single()
        Assert.Equal(12.5D, (Await waApi.GetCompletedDeliveryAsync(5)).Payments.Single().PaymentAmount)
        Assert.Equal({50}, waApi.GetCompletedDeliveryPhotoIDs(cdDelivery.CompletedDeliveryID))
        ' A photo is addressed by its delivery ID and its own ID together; returned item photos
        ' below work the same way.
        Assert.Equal({CByte(4), CByte(5)}, (Await waApi.GetCompletedDeliveryPhotoAsync(5, 50)).ImageData)
        waApi.DeleteCompletedDeliveryPhoto(5, 50)
        Await waApi.DeleteCompletedDeliveryAsync(5)
        Assert.Empty(Await waApi.GetCompletedDeliveriesAsync())

        Assert.Equal(2, waApi.GetReturnedItem(6).ReturnedCartonCount)
        Assert.Equal({60}, Await waApi.GetReturnedItemPhotoIDsAsync(6))
        Assert.Equal({CByte(6), CByte(7)}, waApi.GetReturnedItemPhoto(6, 60).ImageData)
        Await waApi.DeleteReturnedItemPhotoAsync(6, 60)
        Assert.Empty(waApi.GetReturnedItemPhotoIDs(6))
        waApi.DeleteReturnedItem(6)
        Assert.Empty(waApi.GetReturns())
    End Function

    ''' <summary>
    ''' Treats the update log as a cursor: each call passes the LastID returned by the one before
    ''' and gets the deliveries named by later UpdateIDs, at most the given count, in UpdateID
    ''' order.
    ''' </summary>
    <Fact>
    Public Async Function UpdatedDeliveriesFollowTheCursor() As Task
        Dim waApi As WarehouseApi = Warehouse()
        waApi.SavePendingDelivery(New PendingDelivery With {.PendingDeliveryID = 21, .OrderCartonCount = 4})
        waApi.SavePendingDelivery(New PendingDelivery With {.PendingDeliveryID = 22, .OrderCartonCount = 5})

        Assert.Equal(2, waApi.GetReverseUpdatedPendingDeliveriesCount(1))
        Dim tplFirst = waApi.GetReverseUpdatedPendingDeliveries(0, 2)
        ' The first page takes updates 1 and 2, for deliveries 21 and 22, so it ends at LastID 2
        ' and yields their carton counts 4 and 5.
        Assert.Equal(2, tplFirst.LastID)
        Assert.Equal({4, 5}, tplFirst.Records.Select(Function(pd) pd.OrderCartonCount))
        Dim tplSecond = Await waApi.GetReverseUpdatedPendingDeliveriesAsync(tplFirst.LastID, 2)
        ' Only update 3 is left; it names delivery 21 again, so a delivery updated twice comes
        ' back once per update.
        Assert.Equal(3, tplSecond.LastID)
        Assert.Equal(21, tplSecond.Records.Single().PendingDeliveryID)
        Dim tplLast = waApi.GetReverseUpdatedPendingDeliveries(tplSecond.LastID)
        ' With nothing after 3, LastID stays at the value passed in, so a caller can keep polling
        ' from it.
        Assert.Equal(3, tplLast.LastID)
        Assert.Empty(tplLast.Records)
    End Function

    <Fact>
    Public Async Function ErrorsRaiseTheirApiExceptions() As Task
        Assert.Throws(Of ApiExceptionUnauthorized)(Sub() Call New CompanyApi(m_siService.Url, "co-key", "wrong").GetDeviceList())
        ' The company key pair does not open the warehouse API.
        Await Assert.ThrowsAsync(Of ApiExceptionUnauthorized)(Function() New WarehouseApi(m_siService.Url, "co-key", "wh-pass").GetReturnsAsync())
        Assert.Throws(Of ApiExceptionNotFound)(Sub() Company().GetEmployee(404))
        Assert.Throws(Of ApiExceptionBadRequest)(Sub() Warehouse().UpdatePendingDeliveryHash(21, Nothing))

        ' A record the service can't read makes it fail.
        Dim strBadFile As String = Path.GetTempFileName()
        File.WriteAllText(strBadFile, "{""Company"": {""ApiKey"": ""co-key"", ""ApiPassword"": ""co-pass""}, ""GpsEntries"": [{""GpsDataID"": ""x""}]}")
        Using siBroken As New StandIn("PoDService.exe", strBadFile)
            ' GpsDataID "x" is not a number, so the service fails while reading the entries, and
            ' the client raises an internal server error whose Type is filled in.
            Dim exServer = Assert.Throws(Of ApiExceptionInternalServerError)(Sub() Call New CompanyApi(siBroken.Url, "co-key", "co-pass").GetNewGpsEntries(0, Nothing))
            Assert.False(String.IsNullOrEmpty(exServer.Type))
        End Using
        File.Delete(strBadFile)

        ' Connecting to port 1 on loopback is expected to fail; a failure with no HTTP response
        ' surfaces as ApiExceptionOther.
        Assert.Throws(Of ApiExceptionOther)(Sub() Call New CompanyApi("http://127.0.0.1:1/", "co-key", "co-pass").GetVehicleList())
    End Function

End Class
