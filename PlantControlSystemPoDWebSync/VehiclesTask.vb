Imports System.Data.SqlClient

Imports PoDClient

''' <summary>
''' Uploads the SMS vehicles (runs) to the website; a vehicle's name there is its car plate.
''' </summary>
<ServiceTask("Vehicles")>
Public Class VehiclesTask
    Inherits TaskBase

    ''' <summary>
    ''' Reads m_ssServerSettings, so Init must already have run on this instance. SetSchedule starts
    ''' the timer only when this server's VehiclesTaskEnabled flag is set; the first run comes five
    ''' seconds later and repeats every VehiclesTaskIntervalSeconds.
    ''' </summary>
    Public Overrides Sub InitSchedule()
        SetSchedule(TimeSpan.FromSeconds(5),
            TimeSpan.FromSeconds(m_ssServerSettings.VehiclesTaskIntervalSeconds))
    End Sub

    Public Overrides Sub TaskProc()
        ' The catch stops a failed run from leaving the timer callback. The next tick starts again
        ' from the beginning, because no state carries over between runs.
        Try
            LogDebug("Begin")

            PerformSync()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error syncing vehicles", ex)
        End Try
    End Sub

    Private Sub PerformSync()
        Dim caWebsite As New CompanyApi(ApiUrl, m_ssServerSettings.CompanyApiKey, m_ssServerSettings.CompanyApiPassword)
        Dim lstLocal As List(Of Vehicle)

        LogDebug("Retrieving vehicle list from website")
        ' The web list is fetched before the SMS connection is opened, so a web service failure
        ' never opens the database.
        Dim lstWeb As List(Of Vehicle) = caWebsite.GetVehicleList()

        LogDebug("Loading vehicles from local database")
        Using slcSMS As New SqlConnection(m_ssServerSettings.SmsConnectionString)
            slcSMS.Open()
            ' CarPlate becomes the web Name; a NULL plate gives Name Nothing.
            lstLocal = (From svTemp In SmsVehicle.LoadAll(slcSMS, Nothing)
                        Select New Vehicle With {.VehicleID = svTemp.VehicleID, .Name = svTemp.CarPlate}).ToList()
            slcSMS.Close()
        End Using

        LogDebug("Updating website vehicle list")
        ' Web {1:"AB1", 2:"CD2"} against local {1:"AB9", 3:"EF3"} deletes 2, then saves 1
        ' (updated) and 3 (added). This logs "Vehicle sync result: 1 added, 1 updated, 1 deleted."
        ' Object.Equals counts two Nothing names as the same.
        LogUploadResult("Vehicle", UploadList(lstWeb, lstLocal, Function(v) v.VehicleID,
                                              Function(vWeb, vLocal) Object.Equals(vWeb.Name, vLocal.Name),
                                              AddressOf caWebsite.SaveVehicle, AddressOf caWebsite.DeleteVehicle))
    End Sub
End Class
