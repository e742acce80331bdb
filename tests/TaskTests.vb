Imports System.IO
Imports Newtonsoft.Json.Linq
Imports PlantControlSystemPoDWebSync
Imports PoDClient

' The tasks share the global Settings and its file, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each task run as the debug window runs it (New, Init, TaskProc) against both stand-ins.
''' </summary>
Public Class TaskTests
    Inherits DatabaseFixture

    ''' <summary>
    ''' m_strFolder comes from DatabaseFixture; Web rereads this file after each run.
    ''' </summary>
    Private ReadOnly m_strWebFile As String = Path.Combine(m_strFolder, "web.json")
    ''' <summary>
    ''' Set by StartWeb, so Dispose allows it to be Nothing.
    ''' </summary>
    Private m_siWeb As StandIn

    Public Sub New()
        ' Upgrade runs before any test inserts rows into tables such as Orders and Vehicle.
        Upgrade()
        ' These pairs match the ones StartWeb writes into the web file, so both clients
        ' authenticate.
        Server.CompanyApiKey = "co-key" : Server.CompanyApiPassword = "co-pass"
        Server.WarehouseApiKey = "wh-key" : Server.WarehouseApiPassword = "wh-pass"
        ' A fresh global Settings holding only this Server; the tasks and the LoadSettings checks
        ' both see it.
        Settings = New clsSettings
        Settings.Servers.Add(Server)
    End Sub

    Public Overrides Sub Dispose()
        ' The service is stopped before the fixture's own cleanup runs.
        m_siWeb?.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Starts the web service stand-in with the keys and these arrays.
    ''' </summary>
    Private Sub StartWeb(strArrays As String)
        ' strArrays is spliced in as further top-level members, so it must be comma-separated JSON
        ' properties without braces.
        File.WriteAllText(m_strWebFile, "{""Company"": {""ApiKey"": ""co-key"", ""ApiPassword"": ""co-pass""}, " &
                                        """Warehouse"": {""ApiKey"": ""wh-key"", ""ApiPassword"": ""wh-pass""}, " & strArrays & "}")
        m_siWeb = New StandIn("PoDService.exe", m_strWebFile)
        ' The tasks are expected to find the service through Settings.ApiUrl, which now points at
        ' the new port.
        Settings.ApiUrl = m_siWeb.Url
    End Sub

    Private Function Web(strArray As String) As JArray
        ' Rereads the file on each call, so it shows what the service has persisted after a task
        ' ran.
        Return CType(JObject.Parse(File.ReadAllText(m_strWebFile))(strArray), JArray)
    End Function

    ''' <summary>
    ''' Constructs, initialises and runs one task synchronously on this thread; the list of captured
    ''' lines stays usable after the capture is unregistered.
    ''' </summary>
    Private Function Run(Of T As {TaskBase, New})() As List(Of String)
        Using lcLog As New LogCapture
            Using tskTask As TaskBase = New T
                tskTask.Init(Server)
                tskTask.TaskProc()
            End Using
            Return lcLog.Lines
        End Using
    End Function

    Private Function Rows(strSql As String) As Integer
        ' CInt of the first column of the first row; used for counts and single integer values.
        Return CInt(Scalar(Server.SmsConnectionString, strSql))
    End Function

    ''' <summary>
    ''' Order 1 (invoice INV1) on delivery 5, with the columns that SmsOrder reads as not NULL.
    ''' </summary>
    Private Sub InsertDeliveredOrder()
        ' @p0 supplies today's date; the order is expected to get OrderID 1, and DeliveryDetails
        ' links it to delivery 5, the DeliveryID that the completed-delivery tests look for.
        Execute(Server.SmsConnectionString, "INSERT INTO [Orders] ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [OrderNote], [OrderDelivery], [OrderAccountID]) VALUES (1, @p0, '', 0, 0, @p0, 1, 'PO1', 0, '', 1, 'INV1')", Date.Today)
        Execute(Server.SmsConnectionString, "INSERT INTO [DeliveryDetails] ([DeliveryID], [OrderID]) VALUES (5, 1)")
    End Sub

    <Fact>
    Public Sub EmployeesUploadActiveEmployeesWithAPassword()
        ' Only the first row is both active and has a password, so it is the one employee that is
        ' uploaded.
        Execute(Server.SmsConnectionString, "INSERT INTO [Employee] ([EmployeeFirstName], [EmployeeLastName], [EmployeeInactive], [EmployeePasswordHash], [EmployeePasswordSalt]) VALUES ('Ann', 'Lee', 0, @p0, @p1), ('Old', 'Hand', 1, @p0, @p1), ('No', 'Password', 0, NULL, NULL)",
                New Byte() {1}, New Byte() {2})
        ' Web IDs 1, 2 and 9: 1 is updated, while 2 (inactive locally) and 9 (absent locally) are
        ' deleted, giving the logged 1 updated, 2 deleted.
        StartWeb("""Employees"": [{""EmployeeID"": 1, ""Name"": ""Ann""}, {""EmployeeID"": 2, ""Name"": ""Old Hand""}, {""EmployeeID"": 9}]")

        Assert.Contains(Run(Of EmployeesTask)(), Function(l) l.Contains("1 employees updated, 2 employees deleted"))
        Dim joEmployee As JObject = CType(Web("Employees").Single(), JObject)
        ' The uploaded name joins the first and last names with a space.
        Assert.Equal("Ann Lee", CStr(joEmployee("Name")))
        ' The hash reaches the web file as base64 text of the bytes in EmployeePasswordHash.
        Assert.Equal("AQ==", CStr(joEmployee("PasswordHash")))
    End Sub

    <Fact>
    Public Sub PaymentTypesAreUploaded()
        Execute(Server.SmsConnectionString, "INSERT INTO [PaymentType] ([PaymentName]) VALUES ('Cash'), ('Card')")
        StartWeb("""PaymentTypes"": [{""PaymentTypeID"": 1, ""Name"": ""Old""}, {""PaymentTypeID"": 7, ""Name"": ""Gone""}]")

        Run(Of PaymentTypesTask)()
        ' The local types replace the web list entirely: Old and Gone disappear, and the order
        ' follows the local rows.
        Assert.Equal({"Cash", "Card"}, Web("PaymentTypes").Select(Function(jt) CStr(jt("Name"))))
    End Sub

    <Fact>
    Public Sub ReturnNoteTemplatesAreUploaded()
        Execute(Server.SmsConnectionString, "INSERT INTO [ReturnTemplates] ([ReturnTemplateText]) VALUES ('Damaged')")
        StartWeb("""ReturnNotesTemplates"": [{""ReturnNotesTemplateID"": 4, ""Text"": ""Gone""}]")

        Run(Of ReturnNotesTemplatesTask)()
        ' The template named Gone on the web is replaced by the single local template.
        Assert.Equal("Damaged", CStr(Web("ReturnNotesTemplates").Single()("Text")))
    End Sub

    <Fact>
    Public Sub VehiclesAreUploadedByCarPlate()
        Execute(Server.SmsConnectionString, "INSERT INTO [Vehicle] ([CarPlate]) VALUES ('ABC123'), ('XYZ9')")
        StartWeb("""Vehicles"": [{""VehicleID"": 2, ""Name"": ""XYZ9""}]")

        ' Matching is by plate: XYZ9 already exists on the web under ID 2 and is kept, while
        ' ABC123 is added, so the count added is 1.
        Assert.Contains(Run(Of VehiclesTask)(), Function(l) l.Contains("Vehicle sync result: 1 added."))
        ' The existing record stays first, and the new one takes its local VehicleID of 1.
        Assert.Equal({2, 1}, Web("Vehicles").Select(Function(jt) CInt(jt("VehicleID"))))
    End Sub

    <Fact>
    Public Sub PhotosAreStoredAsFilesAndDeletedFromTheWeb()
        Dim strStore As String = Path.Combine(m_strFolder, "store")
        Directory.CreateDirectory(strStore)
        ' With PODPhotoStorePath set, the Photos row keeps Image NULL and the bytes go to
        ' Photo-<row id>.blob in that folder.
        Execute(Server.SmsConnectionString, "INSERT INTO [Config] VALUES ('PODPhotoStorePath', @p0)", strStore)
        Execute(Server.SmsConnectionString, "INSERT INTO [Vehicle] ([CarPlate]) VALUES ('ABC123')")
        StartWeb("""Photos"": [{""PhotoID"": 3, ""EmployeeID"": 4, ""VehicleID"": 1, ""TimestampUTC"": ""2026-12-01T10:00:00Z"", ""ImageData"": ""AQID""}]")

        Run(Of PhotosTask)()
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [Photos] WHERE [VehicleID] = 1 AND [EmployeeID] = 4 AND [Image] IS NULL"))
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, File.ReadAllBytes(Path.Combine(strStore, "Photo-1.blob")))
        ' Photos are deleted from the web once they are stored.
        Assert.Empty(Web("Photos"))
    End Sub

    <Fact>
    Public Sub GpsIsDownloadedInPagesAndOldRowsAreRemoved()
        Execute(Server.SmsConnectionString, "INSERT INTO [PoDDevice] ([DeviceID], [DeviceName]) VALUES (9, 'Van 9')")
        ' A row 20 days old; the final count of 201 rather than 202 shows that it is removed as
        ' old.
        Execute(Server.SmsConnectionString, "INSERT INTO [PoDGpsData] ([DeviceID], [TimestampUTC]) VALUES (9, @p0)", Date.UtcNow.AddDays(-20))
        ' 201 entries stamped from 299 down to 99 minutes ago (i - 300 for i = 1 to 201), each
        ' with a Latitude equal to its ID.
        Dim strEntries As String = String.Join(", ", Enumerable.Range(1, 201).Select(Function(i) "{""GpsDataID"": " & i & ", ""DeviceID"": 9, ""TimestampUTC"": """ &
                                                                                         Date.UtcNow.AddMinutes(i - 300).ToString("o") & """, ""Latitude"": " & i & ", ""Longitude"": 144.5}"))
        StartWeb("""GpsEntries"": [" & strEntries & "]")

        Run(Of GpsTask)()
        Assert.Equal(201, Rows("SELECT COUNT(*) FROM [PoDGpsData]"))
        ' The device's LastLatitude takes the newest entry's latitude, which is 201.
        Assert.Equal(201, Rows("SELECT [LastLatitude] FROM [PoDDevice] WHERE [DeviceID] = 9"))
        ' The last downloaded ID is saved to the settings file, so the next run resumes after 201.
        Assert.Equal(201, clsSettings.LoadSettings().Servers.Single().GpsTaskLastGpsDataID)
    End Sub

    <Fact>
    Public Sub DevicesAreAddedAndRenamed()
        Execute(Server.SmsConnectionString, "INSERT INTO [PoDDevice] ([DeviceID], [DeviceName]) VALUES (9, 'Van 9')")
        ' Device 9 is renamed and 10 is new; the non-Latin name checks that the text reaches the
        ' database unchanged.
        StartWeb("""Devices"": [{""DeviceID"": 9, ""Name"": ""Van Nine""}, {""DeviceID"": 10, ""Name"": ""Фургон 10""}]")

        Assert.Contains(Run(Of DeviceTask)(), Function(l) l.Contains("1 new devices, 1 updated devices"))
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [PoDDevice] WHERE [DeviceName] = 'Van Nine'"))
        Assert.Equal(2, Rows("SELECT COUNT(*) FROM [PoDDevice]"))
        Assert.Equal("Фургон 10", Scalar(Server.SmsConnectionString, "SELECT [DeviceName] FROM [PoDDevice] WHERE [DeviceID] = 10"))
    End Sub

    ''' <summary>
    ''' Delivery 1 is stored with its items, payment, signature and photo (vehicle found by name);
    ''' delivery 2's order is gone, so it is only deleted from the web.
    ''' </summary>
    <Fact>
    Public Sub CompletedDeliveriesAreStoredThenDeletedFromTheWeb()
        ' UseVehicleName makes the photo's VehicleName pick its vehicle; abc123 differs in case
        ' from ABC123 yet must match VehicleID 1.
        Server.UseVehicleName = True
        Execute(Server.SmsConnectionString, "INSERT INTO [Vehicle] ([CarPlate]) VALUES ('ABC123')")
        InsertDeliveredOrder()
        ' PendingDeliveryID 1 is the order InsertDeliveredOrder created, so the event takes that
        ' order's DeliveryID 5; PendingDeliveryID 99 has no order.
        StartWeb("""CompletedDeliveries"": [{""CompletedDeliveryID"": 1, ""PendingDeliveryID"": 1, ""AcceptPerson"": ""Bob"", ""Signature"": ""EAAQAA=="", ""PaymentType"": ""Cash"", ""PaymentAmount"": 10.5,
                    ""TimestampUTC"": ""2026-12-01T02:00:00Z"", ""EmployeeID"": 3, ""DeliveredItems"": [""A1"", ""A2""], ""Payments"": [{""PaymentType"": ""Cash"", ""PaymentAmount"": 10.5}]},
                   {""CompletedDeliveryID"": 2, ""PendingDeliveryID"": 99, ""PaymentType"": ""Cash""}],
                  ""CompletedDeliveryPhotos"": [{""CompletedDeliveryPhotoID"": 50, ""CompletedDeliveryID"": 1, ""VehicleName"": ""abc123"", ""TimestampUTC"": ""2026-12-01T02:00:00Z"", ""ImageData"": ""BAU=""}]")

        Assert.Contains(Run(Of CompletedDeliveriesTask)(), Function(l) l.Contains("1 completed deliveries downloaded, 1 deliveries failed, 1 delivery photos downloaded"))
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [DeliveryEvent] WHERE [DeliveryID] = 5 AND [OrderID] = 1 AND [DeliveryAcceptPerson] = 'Bob'"))
        ' &H89 is the first byte of the PNG file signature, so the column holds a drawn image
        ' rather than the raw record.
        Assert.Equal(&H89, CType(Scalar(Server.SmsConnectionString, "SELECT [DeliveryAcceptSignature] FROM [DeliveryEvent]"), Byte())(0))
        ' One DeliveryEventItems row for each delivered item, two here.
        Assert.Equal(2, Rows("SELECT COUNT(*) FROM [DeliveryEventItems]"))
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [DeliveryEventPayment] WHERE [PaymentAmount] = 10.5"))
        ' The photo is tied to the new event, to the order's invoice INV1 and to the vehicle
        ' matched by name.
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [Photos] WHERE [DeliveryEventID] = 1 AND [InvoiceNo] = 'INV1' AND [VehicleID] = 1"))
        ' Both stamps are 02:00 UTC, stored in the server's local time (test.sh sets a zone that isn't UTC).
        Assert.Equal(Scalar(Server.SmsConnectionString, "SELECT [DeliveryAcceptTimestamp] FROM [DeliveryEvent]"), Scalar(Server.SmsConnectionString, "SELECT [TimeStamp] FROM [Photos]"))
        Assert.Empty(Web("CompletedDeliveries"))
        Assert.Empty(Web("CompletedDeliveryPhotos"))
    End Sub

    ''' <summary>
    ''' A photo that can't be written ends the delivery's transaction: nothing of it is kept, it
    ''' counts as failed and stays on the web for the next run.
    ''' </summary>
    <Fact>
    Public Sub AFailedDeliveryIsRolledBackAndKeptOnTheWeb()
        ' The store path points at a folder that is never created, so writing the photo file
        ' fails.
        Execute(Server.SmsConnectionString, "INSERT INTO [Config] VALUES ('PODPhotoStorePath', @p0)", Path.Combine(m_strFolder, "missing"))
        InsertDeliveredOrder()
        StartWeb("""CompletedDeliveries"": [{""CompletedDeliveryID"": 1, ""PendingDeliveryID"": 1, ""PaymentType"": ""Cash"", ""TimestampUTC"": ""2026-12-01T02:00:00Z""}],
                  ""CompletedDeliveryPhotos"": [{""CompletedDeliveryPhotoID"": 50, ""CompletedDeliveryID"": 1, ""ImageData"": ""BAU=""}]")

        Assert.Contains(Run(Of CompletedDeliveriesTask)(), Function(l) l.Contains("Completed delivery sync result: 1 deliveries failed."))
        ' No DeliveryEvent row survives the rollback.
        Assert.Equal(0, Rows("SELECT COUNT(*) FROM [DeliveryEvent]"))
        Assert.Single(Web("CompletedDeliveries"))
    End Sub

    <Fact>
    Public Sub UpdatedDeliveryCountsAreImportedAndTheirHashesSentBack()
        Server.PendingDeliveriesCountUpdateBatchSize = 1
        ' Local order 1 starts with counts of 1 and 1, which the web values 3 and 7 must
        ' overwrite.
        Execute(Server.SmsConnectionString, "INSERT INTO [Orders] ([OrderHookCount], [OrderCartonCount]) VALUES (1, 1)")
        ' Update 4 names delivery 1, which exists locally, and update 6 names 99, which does not:
        ' one count updated and one failed.
        StartWeb("""PendingDeliveries"": [{""PendingDeliveryID"": 1, ""OrderHookCount"": 3, ""OrderCartonCount"": 7}, {""PendingDeliveryID"": 99}],
                  ""PendingDeliveryUpdates"": [{""UpdateID"": 4, ""PendingDeliveryID"": 1}, {""UpdateID"": 6, ""PendingDeliveryID"": 99}]")

        Assert.Contains(Run(Of UpdatedDeliveriesTask)(), Function(l) l.Contains("1 pending delivery counts updated, 1 pending delivery counts failed"))
        Assert.Equal(7, Rows("SELECT [OrderCartonCount] FROM [Orders] WHERE [OrderID] = 1 AND [OrderHookCount] = 3"))
        ' The updated delivery's hash is written back to its web record; the If fallback turns a
        ' missing Hash property into Null as well, so either case fails.
        Assert.NotEqual(JTokenType.Null, If(Web("PendingDeliveries")(0)("Hash")?.Type, JTokenType.Null))
        ' The cursor advances to the highest UpdateID seen, 6, even though that update failed.
        Assert.Equal(6, clsSettings.LoadSettings().Servers.Single().PendingDeliveryLastReverseUpdateID)
    End Sub

    ''' <summary>
    ''' Scans get their order IDs; a changed delivery is uploaded with its items and hash; a web
    ''' delivery that is gone locally stays until deletes are switched on.
    ''' </summary>
    <Fact>
    Public Sub PendingDeliveriesAreUploadedAndDeletedOnlyWhenEnabled()
        ' Local pending delivery data comes from DatabaseFixture; the web copy of delivery 1
        ' carries a different Hash, so the run uploads it again with its items.
        InsertPendingDeliveryData()
        StartWeb("""PendingDeliveries"": [{""PendingDeliveryID"": 1, ""Hash"": ""AQ==""}, {""PendingDeliveryID"": 50}]")

        Assert.Contains(Run(Of PendingDeliveriesTask)(), Function(l) l.Contains("Pending delivery sync result: 1 pending deliveries updated."))
        Dim joDelivery As JToken = Web("PendingDeliveries").Single(Function(jt) CInt(jt("PendingDeliveryID")) = 1)
        Assert.Equal("000000000123", CStr(joDelivery("Items")(0)("ProductEAN")))
        ' Delivery 50 exists only on the web and is kept while deletes are off, so two remain.
        Assert.Equal(2, Web("PendingDeliveries").Count)

        Server.PendingDeliveriesEnableDelete = True
        ' A second run with deletes on removes 50 and leaves 1.
        Run(Of PendingDeliveriesTask)()
        Assert.Equal(1, CInt(Web("PendingDeliveries").Single()("PendingDeliveryID")))
    End Sub

    <Fact>
    Public Sub ReturnsAreStoredWithTheirPhotosThenDeletedFromTheWeb()
        Execute(Server.SmsConnectionString, "INSERT INTO [Vehicle] ([CarPlate]) VALUES ('ABC123')")
        StartWeb("""Returns"": [{""ReturnedItemID"": 6, ""VehicleID"": 1, ""EmployeeID"": 3, ""InvoiceNumber"": ""INV9"", ""CompanyName"": ""Shop"", ""ReturnedCartonCount"": 2, ""TimestampUTC"": ""2026-12-01T02:00:00Z""}],
                  ""ReturnedItemPhotos"": [{""ReturnedItemPhotoID"": 60, ""ReturnedItemID"": 6, ""TimestampUTC"": ""2026-12-01T02:00:00Z"", ""ImageData"": ""Bgc=""}]")

        Run(Of ReturnsTask)()
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [Returns] WHERE [VehicleID] = 1 AND [CartonCount] = 2 AND [InvoiceNo] = 'INV9'"))
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [Photos] WHERE [ReturnID] = 1 AND [CompanyName] = 'Shop'"))
        Assert.Empty(Web("Returns"))
        Assert.Empty(Web("ReturnedItemPhotos"))
    End Sub

    ''' <summary>
    ''' The daemon upgrades, then schedules only the enabled tasks; the first run comes 5 seconds
    ''' later; stopping ends every schedule.
    ''' </summary>
    <Fact>
    Public Sub DaemonRunsOnlyTheEnabledTasks()
        ' Vehicles is switched on; Payment Types, enabled by default, is expected to be the other
        ' scheduled task.
        Server.VehiclesTaskEnabled = True
        Execute(Server.SmsConnectionString, "INSERT INTO [Vehicle] ([CarPlate]) VALUES ('ABC123')")
        StartWeb("""Vehicles"": []")

        Using lcLog As New LogCapture
            Dim ssdDaemon As New SyncServiceDaemon
            ' OnStart returns while the tasks run on timers, so the test polls the log for up to
            ' 30 seconds for the first vehicle run.
            ssdDaemon.OnStart()
            Dim swWait As Stopwatch = Stopwatch.StartNew()
            While Not lcLog.Has("[Vehicles] Vehicle sync result") AndAlso swWait.Elapsed.TotalSeconds < 30
                Threading.Thread.Sleep(200)
            End While
            ssdDaemon.OnStop()

            Dim lstScheduled = lcLog.Lines.Where(Function(l) l.Contains("Scheduled every")).ToList()
            ' Exactly two schedules, so every other task stays off under the defaults.
            Assert.Equal(2, lstScheduled.Count)
            Assert.Contains(lstScheduled, Function(l) l.Contains("[Vehicles]"))
            Assert.Contains(lstScheduled, Function(l) l.Contains("[Payment Types]"))
            Assert.Contains(lcLog.Lines, Function(l) l.Contains("Daemon stopped"))
        End Using
        ' The single local vehicle reached the web list, which started empty.
        Assert.Equal("ABC123", CStr(Web("Vehicles").Single()("Name")))
    End Sub

End Class
