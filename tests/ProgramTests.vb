Imports System.Drawing
Imports System.IO
Imports PlantControlSystemPoDWebSync
Imports PoDClient
Imports Valtatia.Logging

''' <summary>
''' Collects the log lines written while a test runs.
''' </summary>
Public Class LogCapture
    Implements ILogListener, IDisposable

    ''' <summary>
    ''' Filled by WriteLine from whichever thread logs, so WriteLine and Has both lock on the list
    ''' itself.
    ''' </summary>
    Public ReadOnly Lines As New List(Of String)

    Public Sub New()
        ' Registering here means that a Using block captures exactly the lines logged inside it;
        ' Dispose unregisters.
        Log.AddListener(Me)
    End Sub

    ''' <summary>
    ''' The level is not recorded; only the text of the line is kept.
    ''' </summary>
    Public Sub WriteLine(lvlLevel As LogLevel, strLine As String) Implements ILogListener.WriteLine
        SyncLock Lines
            Lines.Add(strLine)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Used to poll while tasks run on other threads, hence the same lock as WriteLine.
    ''' </summary>
    Public Function Has(strText As String) As Boolean
        SyncLock Lines
            Return Lines.Any(Function(l) l.Contains(strText))
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Log.RemoveListener(Me)
    End Sub
End Class

Public Class ProgramTests

    ''' <summary>
    ''' A task's timer starts only when its flag is on: the class name plus "Enabled", or for
    ''' UpdatedDeliveriesTask PendingDeliveriesEnableCountUpdate.
    ''' </summary>
    <Fact>
    Public Sub ScheduleStartsOnlyWhenTheTaskIsEnabled()
        Dim ssServer As New ServerSettings With {.Name = "Enable rule", .EmployeesTaskEnabled = False, .VehiclesTaskEnabled = True,
                                                 .PendingDeliveriesTaskEnabled = True, .PendingDeliveriesEnableCountUpdate = False}
        Using lcLog As New LogCapture
            For Each tskTask As TaskBase In {New EmployeesTask, New VehiclesTask, New UpdatedDeliveriesTask}
                Using tskTask
                    tskTask.Init(ssServer)
                    tskTask.InitSchedule()
                End Using
            Next

            Assert.Contains(lcLog.Lines, Function(l) l.Contains("[Enable rule] [Employees] Disabled"))
            ' No interval is set in these settings, so 3600 seconds is the vehicles task's
            ' default.
            Assert.Contains(lcLog.Lines, Function(l) l.Contains("[Enable rule] [Vehicles] Scheduled every 3600 seconds"))
            ' PendingDeliveriesTaskEnabled is on, yet this task stays off because its flag is
            ' PendingDeliveriesEnableCountUpdate.
            Assert.Contains(lcLog.Lines, Function(l) l.Contains("[Enable rule] [Updated Deliveries] Disabled"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenAndReadBack()
        Dim csSettings As New clsSettings With {.ApiUrl = "http://127.0.0.1:5/", .LogLevel = LogLevel.Warning}
        csSettings.Servers.Add(New ServerSettings With {.Name = "Plant 1", .SmsConnectionString = "Data Source=x", .GpsTaskLastGpsDataID = 42})
        ' SaveSettings and LoadSettings take no path, so they share one fixed settings file; tests
        ' that touch it cannot run in parallel.
        csSettings.SaveSettings()

        Dim csLoaded As clsSettings = clsSettings.LoadSettings()

        Assert.Equal("http://127.0.0.1:5/", csLoaded.ApiUrl)
        Assert.Equal(LogLevel.Warning, csLoaded.LogLevel)
        Assert.Equal("Plant 1", csLoaded.Servers.Single().Name)
        Assert.Equal("Data Source=x", csLoaded.Servers.Single().SmsConnectionString)
        Assert.Equal(42, csLoaded.Servers.Single().GpsTaskLastGpsDataID)
        ' Never set above, so this checks that its default of True survives the round trip.
        Assert.True(csLoaded.Servers.Single().PaymentTypesTaskEnabled)
    End Sub

    ''' <summary>
    ''' A settings file that can't be read is logged and kept; the program starts on the defaults.
    ''' </summary>
    <Fact>
    Public Sub AnUnreadableSettingsFileIsLoggedAndKept()
        Dim strFile As String = Path.Combine(Path.GetDirectoryName(clsSettings.LogPath), "Settings.xml")
        ' An unclosed root element makes the XML unreadable.
        File.WriteAllText(strFile, "<clsSettings>")
        Using lcLog As New LogCapture
            ' Main must log the failure and carry on with defaults instead of throwing.
            modMain.Main()
            Assert.Contains(lcLog.Lines, Function(l) l.Contains("Failed to load settings"))
        End Using
        ' The broken file is left as it was, not overwritten with defaults.
        Assert.Equal("<clsSettings>", File.ReadAllText(strFile))
    End Sub

    ''' <summary>
    ''' While a task runs from the debug window, the daemon can't be started.
    ''' </summary>
    <Fact>
    Public Sub DebugWindowKeepsTheDaemonOffWhileATaskRuns()
        ' Replaces the shared global Settings so that the window lists exactly one server.
        Settings = New clsSettings
        Settings.Servers.Add(New ServerSettings With {.Name = "Plant 1"})
        Using frmWindow As New frmDebug
            frmWindow.Show()
            ' PerformClick returns while the upload is expected to be running, so the server
            ' picker and the daemon button must already be disabled.
            frmWindow.butUploadVehicles.PerformClick()
            Assert.False(frmWindow.cmbServer.Enabled)
            Assert.False(frmWindow.butDaemon.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' A 20x20 record with one stroke from (2, 2) to (17, 2): black stroke, grey guide line at three
    ''' quarters of the height, white elsewhere.
    ''' </summary>
    <Fact>
    Public Sub SignatureIsDrawnAsPng()
        Dim abytRecord As Byte() = {20, 0, 20, 0, 2, 2 << 2, &H0, 17, 2 << 2, &H10}

        Using bmpImage As New Bitmap(New MemoryStream(ConvertSignatureToImageBytes(abytRecord)))
            Assert.Equal(New Size(20, 20), bmpImage.Size)
            Assert.True(bmpImage.GetPixel(10, 2).R < 100)
            ' &H80 red on the guide line at row 15, three quarters of the height of 20.
            Assert.Equal(&H80, CInt(bmpImage.GetPixel(10, 15).R))
            ' Row 9 lies between the stroke and the guide line, so it stays white.
            Assert.Equal(255, CInt(bmpImage.GetPixel(10, 9).R))
        End Using

        Using bmpBlank As New Bitmap(New MemoryStream(ConvertSignatureToImageBytes(Nothing)))
            ' Without a record, a blank image of 464 by 196 is still produced.
            Assert.Equal(New Size(464, 196), bmpBlank.Size)
        End Using
    End Sub

    <Fact>
    Public Sub PendingDeliveryHashIgnoresTheOldHashAndFollowsTheData()
        Dim pdDelivery As New PendingDelivery With {.PendingDeliveryID = 7, .CompanyName = "Shop", .OrderCartonCount = 3}
        ' GenerateHash is expected to ignore any Hash already set and to leave Hash as Nothing, so
        ' a stored hash never feeds into the next one.
        Dim abytFirst As Byte() = LocalPendingDelivery.GenerateHash(pdDelivery)

        pdDelivery.Hash = {1, 2, 3}
        Assert.Equal(abytFirst, LocalPendingDelivery.GenerateHash(pdDelivery))
        Assert.Null(pdDelivery.Hash)
        Assert.Equal(16, abytFirst.Length)

        pdDelivery.Items.Add(New PendingDeliveryItem With {.ProductEAN = "000000000123"})
        ' Items count toward the hash, so adding one changes it.
        Assert.NotEqual(abytFirst, LocalPendingDelivery.GenerateHash(pdDelivery))
    End Sub

End Class
