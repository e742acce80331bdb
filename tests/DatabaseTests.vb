Imports System.Data.SqlClient
Imports System.IO
Imports PlantControlSystemPoDWebSync
Imports Valtatia.Logging

''' <summary>
''' Starts the SQL Server stand-in with fresh PCS and SMS databases that hold only [Config], and a
''' server whose connection strings point at them.
''' </summary>
Public MustInherit Class DatabaseFixture
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new test class instance for every test, so each test runs this constructor
    ''' and gets its own folder; the GUID in N format is 32 hex digits with no hyphens.
    ''' </summary>
    Protected ReadOnly m_strFolder As String = Path.Combine(Path.GetTempPath(), "sqltest-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_siServer As StandIn
    Protected ReadOnly Server As ServerSettings

    Public Sub New()
        ' The folder must exist before the script is written into it; the server's data goes under
        ' it too, so the recursive delete in Dispose clears both.
        Directory.CreateDirectory(m_strFolder)
        Dim strScript As String = Path.Combine(m_strFolder, "config.sql")
        File.WriteAllText(strScript, "CREATE TABLE [Config] ([fldConfigKey] NVARCHAR(100) NOT NULL, [fldConfigValue] NVARCHAR(MAX) NULL)")
        m_siServer = New StandIn("SqlServer.exe", Path.Combine(m_strFolder, "data"), "PCS=" & strScript, "SMS=" & strScript)
        ' Built after m_siServer because ConnectionString reads its Port.
        Server = New ServerSettings With {.Name = "Test",
            .PcsConnectionString = ConnectionString("PCS"), .SmsConnectionString = ConnectionString("SMS")}
    End Sub

    Private Function ConnectionString(strDatabase As String) As String
        Return "Data Source=127.0.0.1," & m_siServer.Port & ";Initial Catalog=" & strDatabase & ";User ID=sa;Password=x;Connect Timeout=10"
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections stay open after their Using blocks end; clearing the pools first
        ' leaves none open when the server is disposed and its folder deleted.
        SqlConnection.ClearAllPools()
        m_siServer.Dispose()
        Directory.Delete(m_strFolder, True)
    End Sub

    ''' <summary>
    ''' Opens its own connection per call and returns the first column of the first row, so COUNT(*)
    ''' comes back as a boxed Integer.
    ''' </summary>
    Protected Function Scalar(strConnection As String, strSql As String) As Object
        Using scConnection As New SqlConnection(strConnection)
            scConnection.Open()
            Using scCommand As New SqlCommand(strSql, scConnection)
                Return scCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    Protected Sub Upgrade()
        DatabaseUpgrade.UpgradeDatabasePCS(Server.PcsConnectionString, "Test")
        DatabaseUpgrade.UpgradeDatabaseSMS(Server.SmsConnectionString, "Test")
    End Sub

    Protected Sub Execute(strConnection As String, strSql As String, ParamArray aobjValues As Object())
        Using scConnection As New SqlConnection(strConnection)
            scConnection.Open()
            Using scCommand As New SqlCommand(strSql, scConnection)
                For intValue As Integer = 0 To aobjValues.Length - 1
                    scCommand.Parameters.AddWithValue("@p" & intValue, aobjValues(intValue))
                Next
                scCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Orders 1 and 3 delivered today (3 inactive), order 2 four days ago, all by vehicle 1
    ''' (ABC123) to company 1 (Vendor No V42); order 1 has a delivery address of its own and two
    ''' scans, one of them for another customer.
    ''' </summary>
    Protected Sub InsertPendingDeliveryData()
        ' The literal foreign keys below rely on each fresh table numbering its rows from 1 in
        ' insert order.
        Dim strSms As String = Server.SmsConnectionString
        Execute(strSms, "INSERT INTO [State] ([StateName]) VALUES ('VIC')")
        Execute(strSms, "INSERT INTO [Suburb] ([SuburbName], [SuburbPostcode]) VALUES ('Carlton', '3053')")
        Execute(strSms, "INSERT INTO [Company] ([CompanyName], [CompanyAddress], [SuburbID], [StateID], [VendorNo]) VALUES ('Shop', '1 Main St', 1, 1, 'V42')")
        Execute(strSms, "INSERT INTO [Vehicle] ([CarPlate]) VALUES ('ABC123')")
        ' intOrder = 3 is a comparison here, so @p1 is True only for order 3, the inactive one;
        ' order numbers run PO1 to PO3.
        For Each intOrder In {1, 2, 3}
            Execute(strSms, "INSERT INTO [Orders] ([CompanyID], [OrderNo], [OrderAccountID], [OrderHookCount], [OrderCartonCount], [OrderInactive]) VALUES (1, @p0, 'INV', 2, 5, @p1)",
                    "PO" & intOrder, intOrder = 3)
        Next
        ' Delivery 1 is today and delivery 2 four days back, outside the three days that pending
        ' deliveries cover.
        Execute(strSms, "INSERT INTO [Delivery] ([DeliveryDate], [VehicleID]) VALUES (@p0, 1)", Date.Today)
        Execute(strSms, "INSERT INTO [Delivery] ([DeliveryDate], [VehicleID]) VALUES (@p0, 1)", Date.Today.AddDays(-4))
        ' Delivery 1 carries orders 1 and 3 with priorities 1 and 2; delivery 2 carries order 2.
        Execute(strSms, "INSERT INTO [DeliveryDetails] ([DeliveryID], [OrderID], [DeliveryPriority]) VALUES (1, 1, 1), (2, 2, 1), (1, 3, 2)")
        Execute(strSms, "INSERT INTO [OrdersDelivery] ([OrderID], [OrderDeliveryFirstName], [OrderDeliveryLastName], [OrderDeliveryCompanyName], [OrderDeliveryAddress1], [OrderDeliveryAddress2], [OrderDeliveryCity], [OrderDeliveryState], [OrderDeliveryPostcode]) VALUES (1, 'Ann', 'Lee', 'Cafe', 'Shop 2', '5 High St', 'Fitzroy', 'VIC', '3065')")
        ' Three PCS scans: the first two notes name order 1, the second for customer Other, while
        ' Picked names no order.
        Execute(Server.PcsConnectionString, "INSERT INTO [Transaction] ([fldTrasnactionNote], [fldTransactionCustomer], [fldProductEAN], [fldExternalSerial]) VALUES ('Order No: 1 / Customer: Shop', 'Shop', '123', '0112345678901234567'), ('Order No: 1 / Customer: Other', 'Shop', '456', NULL), ('Picked', 'Shop', '789', NULL)")
    End Sub
End Class

''' <summary>
''' The program's database work against the SQL Server stand-in.
''' </summary>
Public Class DatabaseTests
    Inherits DatabaseFixture

    <Fact>
    Public Sub UpgradeCreatesTheSchemaOnceAndRecordsTheVersion()
        Using lcLog As New LogCapture
            DatabaseUpgrade.UpgradeDatabasePCS(Server.PcsConnectionString, "Test")
            DatabaseUpgrade.UpgradeDatabaseSMS(Server.SmsConnectionString, "Test")
            DatabaseUpgrade.UpgradeDatabasePCS(Server.PcsConnectionString, "Test")
            DatabaseUpgrade.UpgradeDatabaseSMS(Server.SmsConnectionString, "Test")

            ' Only two of the four calls may report work, which the test expects of the first call
            ' on each database.
            Assert.Equal(2, lcLog.Lines.Where(Function(l) l.Contains("needs updating")).Count())
            ' One upgrade performs 1 action and the other 18; neither assertion ties its count to
            ' PCS or SMS.
            Assert.Contains(lcLog.Lines, Function(l) l.Contains("Upgrade complete, 1 actions performed"))
            Assert.Contains(lcLog.Lines, Function(l) l.Contains("Upgrade complete, 18 actions performed"))
        End Using
        ' The version stored in SMS [Config] must match the version of the assembly that holds
        ' DatabaseUpgrade.
        Dim strVersion As String = GetType(DatabaseUpgrade).Assembly.GetName().Version.ToString()
        Assert.Equal(strVersion, Scalar(Server.SmsConnectionString, "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'ProofOfDeliverySyncVersion'"))
        ' Upgrading creates [Transaction] and [Orders] but must leave them without rows.
        Assert.Equal(0, Scalar(Server.PcsConnectionString, "SELECT COUNT(*) FROM [Transaction]"))
        Assert.Equal(0, Scalar(Server.SmsConnectionString, "SELECT COUNT(*) FROM [Orders]"))
    End Sub

    ''' <summary>
    ''' A single Save gets the identity key back; a list Save merges only new or changed records
    ''' and reports its counts; Sync deletes the rows missing from its list; Delete removes rows.
    ''' </summary>
    <Fact>
    Public Sub MergeCountsFlagsAndIdentityKeys()
        Upgrade()
        Using scConnection As New SqlConnection(Server.SmsConnectionString)
            scConnection.Open()
            Dim sptCash As New SmsPaymentType With {.PaymentName = "Cash"}
            ' On a fresh table the first Save gets identity 1 written back into PaymentTypeID.
            sptCash.Save(scConnection)
            Assert.Equal(1, sptCash.PaymentTypeID)

            Dim lstNew As New List(Of SmsPaymentType) From {New SmsPaymentType With {.PaymentName = "Card"}, New SmsPaymentType With {.PaymentName = "Cheque"}}
            ' The list Save inserts both and writes their keys back in list order, 2 for Card and
            ' 3 for Cheque.
            Dim chgInsert = SmsPaymentType.Save(lstNew, scConnection)
            Assert.Equal(2, chgInsert.Inserted)
            Assert.Equal({2, 3}, lstNew.Select(Function(p) p.PaymentTypeID))

            ' Element 0 is taken to be Cash, since it is the row renamed here and the one still
            ' there at the end.
            Dim lstLoaded As List(Of SmsPaymentType) = SmsPaymentType.LoadAll(scConnection)
            lstLoaded(0).PaymentName = "Cash on delivery"
            ' Only the renamed row counts; Total 1 shows the two unchanged rows are not counted.
            Dim chgUpdate = SmsPaymentType.Save(lstLoaded, scConnection)
            Assert.Equal(1, chgUpdate.Updated)
            Assert.Equal(1, chgUpdate.Total)

            ' Sync gets the first two of the three loaded rows, so the third is deleted; the kept
            ' rows are unchanged since the last Save, so nothing else counts.
            Dim chgSync = SmsPaymentType.Sync(lstLoaded.Take(2).ToList(), scConnection)
            Assert.Equal(1, chgSync.Deleted)
            Assert.Equal(1, chgSync.Total)
            ' Delete returns the number of rows removed, here the second row, leaving only the
            ' renamed one.
            Assert.Equal(1, SmsPaymentType.Delete(New List(Of SmsPaymentType) From {lstLoaded(1)}, scConnection))

            Assert.Equal("Cash on delivery", SmsPaymentType.LoadAll(scConnection).Single().PaymentName)
        End Using
    End Sub

    ''' <summary>
    ''' Money, decimals, dates and images come back as saved; a transaction disposed uncommitted
    ''' leaves nothing; a photo goes to a file when a store path is given.
    ''' </summary>
    <Fact>
    Public Sub ValuesRoundTripAndAnUncommittedTransactionRollsBack()
        Upgrade()
        Dim strStore As String = Path.Combine(m_strFolder, "photos")
        Directory.CreateDirectory(strStore)
        Using scConnection As New SqlConnection(Server.SmsConnectionString)
            scConnection.Open()
            ' The values test exactness: money with two decimals, a timestamp in whole seconds, a
            ' latitude with six decimals and signature bytes; Temperature is left unset.
            Dim sdeEvent As New SmsDeliveryEvent With {.DeliveryID = 1, .OrderID = 2, .DeliveryAcceptPerson = "Bob", .DeliveryAcceptSignature = {1, 2, 3},
                .PaymentType = "Cash", .PaymentAmount = 12.34D, .DeliveryAcceptTimestamp = New Date(2026, 12, 1, 13, 45, 10), .GpsLatitude = -37.813629D, .HooksUsed = 2}
            sdeEvent.Save(scConnection)
            Dim sdeLoaded As SmsDeliveryEvent = SmsDeliveryEvent.LoadByID(sdeEvent.DeliveryEventID, scConnection)
            Assert.Equal(12.34D, sdeLoaded.PaymentAmount)
            Assert.Equal(New Date(2026, 12, 1, 13, 45, 10), sdeLoaded.DeliveryAcceptTimestamp)
            Assert.Equal(-37.813629D, sdeLoaded.GpsLatitude.Value)
            Assert.Equal({CByte(1), CByte(2), CByte(3)}, sdeLoaded.DeliveryAcceptSignature)
            Assert.Null(sdeLoaded.Temperature)

            Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
                ' Every command here passes stTransaction, the SELECT below included, because
                ' SqlClient refuses a command on a connection with a pending local transaction
                ' unless the command is enlisted in it.
                Call New SmsDeliveryEvent With {.DeliveryAcceptPerson = "Ann", .PaymentType = "", .DeliveryAcceptTimestamp = Date.Now}.Save(scConnection, stTransaction)
                Dim sphPhoto As New SmsPhoto With {.InvoiceNo = "INV1", .TimeStamp = Date.Now, .Image = {9, 8}}
                ' With a store path the image goes to Photo-<PhotoID>.blob in that folder and the
                ' row's [Image] stays NULL.
                sphPhoto.SavePhoto(strStore, scConnection, stTransaction)
                Assert.Equal({CByte(9), CByte(8)}, File.ReadAllBytes(Path.Combine(strStore, "Photo-" & sphPhoto.PhotoID & ".blob")))
                Assert.True(Convert.IsDBNull(New SqlCommand("SELECT [Image] FROM [Photos]", scConnection, stTransaction).ExecuteScalar()))
            End Using
            ' Disposing the transaction without Commit rolled back the event and the photo row,
            ' leaving only the first event.
            Assert.Equal(1, SmsDeliveryEvent.LoadAll(scConnection).Count)
            Assert.Equal(0, New SqlCommand("SELECT COUNT(*) FROM [Photos]", scConnection).ExecuteScalar())

            ' A Nothing store path keeps the image in the row, so LoadAll returns its bytes in
            ' Image.
            Call New SmsPhoto With {.VehicleID = 1, .EmployeeID = 2, .InvoiceNo = "INV2", .TimeStamp = Date.Now, .Image = {7}}.SavePhoto(Nothing, scConnection)
            Assert.Equal({CByte(7)}, SmsPhoto.LoadAll(scConnection).Single().Image)

            ' A file that can't be written rolls the row back; the same photo saves once the folder is there.
            Dim strLater As String = Path.Combine(m_strFolder, "later")
            Dim sphRetry As New SmsPhoto With {.InvoiceNo = "INV3", .TimeStamp = Date.Now, .Image = {5}}
            ' ThrowsAny also passes for subclasses of IOException, such as
            ' DirectoryNotFoundException.
            Assert.ThrowsAny(Of IOException)(Sub() sphRetry.SavePhoto(strLater, scConnection))
            Directory.CreateDirectory(strLater)
            sphRetry.SavePhoto(strLater, scConnection)
            Assert.Equal({CByte(5)}, File.ReadAllBytes(Path.Combine(strLater, "Photo-" & sphRetry.PhotoID & ".blob")))
            ' Two photos, INV2 and INV3: the failed attempt left no row.
            Assert.Equal(2, SmsPhoto.LoadAll(scConnection).Count)
        End Using
    End Sub

    ''' <summary>
    ''' Scans get their order ID from the note; the pending deliveries of the last three days come
    ''' with their delivery address, group name and the scanned items of their order.
    ''' </summary>
    <Fact>
    Public Sub PendingDeliveriesAreLoadedWithTheirItems()
        Upgrade()
        InsertPendingDeliveryData()

        ' Both notes that name order 1 get fldTransactionOrderID 1, including the one for customer
        ' Other; the Picked scan is not set to 1.
        LocalPendingDelivery.PopulatePcsTransactionOrderIDs(Server)
        Assert.Equal(2, Scalar(Server.PcsConnectionString, "SELECT COUNT(*) FROM [Transaction] WHERE [fldTransactionOrderID] = 1"))

        ' With grouping on, GroupName comes from the company's VendorNo, V42.
        Server.PendingDeliveriesEnableCompanyGrouping = True
        ' Single holds because order 3 is inactive and order 2's delivery is four days old,
        ' leaving order 1 on today's delivery.
        Dim pdDelivery As PoDClient.PendingDelivery = LocalPendingDelivery.Load(Server).Single().PendingDelivery
        Assert.Equal(1, pdDelivery.PendingDeliveryID)
        Assert.Equal(1, pdDelivery.VehicleID)
        ' The name comes from the order's own delivery row as Last, First @ Company, not from the
        ' company name Shop.
        Assert.Equal("Lee, Ann @ Cafe", pdDelivery.CompanyName)
        ' Address lines join with CRLF; city, state and postcode are separated by two spaces each.
        Assert.Equal("Shop 2" & vbCrLf & "5 High St" & vbCrLf & "Fitzroy  VIC  3065", pdDelivery.DeliveryAddress)
        Assert.Equal("V42", pdDelivery.GroupName)
        Assert.Equal(5, pdDelivery.OrderCartonCount)
        Assert.Equal(Date.Today, pdDelivery.OrderDate)
        Dim piItem As PoDClient.PendingDeliveryItem = pdDelivery.Items.Single()
        ' Only one item: the scan noted for customer Other is left out though it has order ID 1.
        ' The EAN 123 comes back zero-padded to 12 digits.
        Assert.Equal("000000000123", piItem.ProductEAN)
        Assert.Equal("0112345678901234567", piItem.FullBarcode)
        Assert.Equal(16, pdDelivery.Hash.Length)

        ' Order 1 also on yesterday's delivery: its scans are read once.
        Execute(Server.SmsConnectionString, "INSERT INTO [Delivery] ([DeliveryDate], [VehicleID]) VALUES (@p0, 1)", Date.Today.AddDays(-1))
        ' Delivery 3 is the row just inserted for yesterday, which falls within the three days, so
        ' order 1 is now on two deliveries in range.
        Execute(Server.SmsConnectionString, "INSERT INTO [DeliveryDetails] ([DeliveryID], [OrderID], [DeliveryPriority]) VALUES (3, 1, 1)")
        ' Items are counted across every loaded delivery; a single one shows the scan is not
        ' repeated.
        Assert.Single(LocalPendingDelivery.Load(Server).SelectMany(Function(l) l.PendingDelivery.Items))
    End Sub

End Class
