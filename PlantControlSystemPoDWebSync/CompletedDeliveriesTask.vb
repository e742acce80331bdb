' Copies completed deliveries from the web warehouse API into the SMS database and then removes
' them from the web. Each scheduled run of TaskProc calls DeltaSyncOrderID. That method opens one
' connection, reads the photo store path and the vehicle table once, and then handles each
' completed delivery in turn. For each one it fetches the photos, writes the event, items,
' payments and photos in one transaction, and after the commit deletes the photos and the delivery
' from the web. Failures are caught per delivery and counted, and LogResult reports the totals.
Imports Valtatia.Logging
Imports System.Data.SqlClient

<ServiceTask("Completed Deliveries")> _
Public Class CompletedDeliveriesTask
    Inherits TaskBase

    Public Sub New()
        'Just use the default constructor until we need something more custom
        'To disable this task (and all settings), comment out the ServiceTask attribute for this class
    End Sub

    Public Overrides Sub InitSchedule()
        'Set the schedule that tells the service when to repeatedly run the TaskProc() method
        'If you don't do this, the TaskProc() method will only ever run once
        'Run the task after 5 seconds (to give the service time to start up), then repeat at a specified interval setting
        SetSchedule(TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(m_ssServerSettings.CompletedDeliveriesTaskIntervalSeconds))
    End Sub

    ''' <summary>
    ''' An exception that escapes DeltaSyncOrderID ends this run with a single error log. Examples
    ''' are a failed connection open or a failed fetch of the completed list. The schedule set in
    ''' InitSchedule runs the task again later.
    ''' </summary>
    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            'Perform the task
            DeltaSyncOrderID()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error downloading completed deliveries", ex)
        End Try
    End Sub

    Private Sub DeltaSyncOrderID()
        ' Success and failure are counted per delivery, while intPhotos counts only photos whose
        ' delivery transaction committed.
        Dim intCompletedDeliveriesSuccessful As Integer = 0
        Dim intCompletedDeliveriesFailed As Integer = 0
        Dim intPhotos As Integer = 0
        Dim sPhotoPath As String

        Dim waApi As New PoDClient.WarehouseApi(ApiUrl, m_ssServerSettings.WarehouseApiKey, m_ssServerSettings.WarehouseApiPassword)

        Using smsConnection As New Data.SqlClient.SqlConnection(m_ssServerSettings.SmsConnectionString)
            smsConnection.Open()

            ' Every photo saved in this run goes to this one path, which is Nothing when the
            ' Config table has no PODPhotoStorePath row.
            sPhotoPath = GetPhotoStorePath(smsConnection)

            Dim smsVehicles As List(Of SmsVehicle) = SmsVehicle.LoadAll(smsConnection, Nothing)
            ' Lookups are used rather than dictionaries, so a key with no vehicle gives an empty
            ' sequence and FirstOrDefault below yields Nothing instead of throwing. Duplicate IDs
            ' or plates are allowed, and the first match wins.
            Dim smsVehicleIdLookup As Lookup(Of Integer, SmsVehicle) = smsVehicles.ToLookup(Function(v As SmsVehicle) v.VehicleID)
            ' Plates are lowercased here and the incoming VehicleName is lowercased below, so name
            ' matching ignores case. A vehicle with a null CarPlate throws here, which ends the
            ' whole run.
            Dim smsVehicleNameLookup As Lookup(Of String, SmsVehicle) = smsVehicles.ToLookup(Function(v As SmsVehicle) v.CarPlate.ToLower())

            'Get pending delivery records which have been completed on the device end and synced to the web
            Dim completedDeliveries = waApi.GetCompletedDeliveries()

            ' Each delivery gets its own Try, so one bad record is counted and logged and the loop
            ' moves on to the next.
            For Each waApiCompletedDelivery In completedDeliveries
                'Now we can try to download the completed delivery
                Dim webApiPhotos As List(Of PoDClient.CompletedDeliveryPhoto)

                Try
                    'SMS end may have deleted the pending deliveries already - see if the order is still present in the SMS db
                    Dim smsPendingDelivery As SmsDeliveryDetails = SmsDeliveryDetails.LoadByOrderID(waApiCompletedDelivery.PendingDeliveryID, smsConnection, Nothing)

                    ' There are three outcomes. If both the delivery and the order are found, the
                    ' delivery is imported, removed from the web and counted as successful. If the
                    ' delivery is found but the order is missing, it is logged, left on the web
                    ' and counted as failed. If the delivery is missing, only the web record is
                    ' deleted and it is counted as failed.
                    If smsPendingDelivery IsNot Nothing Then
                        'Pending delivery record matched on OrderID, download the completed delivery
                        Dim smsOrder As SmsOrder = SmsOrder.LoadByID(smsPendingDelivery.OrderID, smsConnection, Nothing)

                        If smsOrder IsNot Nothing Then
                            'Pending delivery still present in the SMS db, so proceed to download the completed delivery

                            'Download photos first
                            webApiPhotos = DownloadPhotos(waApi, waApiCompletedDelivery.CompletedDeliveryID)

                            ' Photos were already downloaded above, so no photo fetch happens
                            ' while this transaction is open, and a failed download throws before
                            ' anything is written. The event, items, payments and photos commit
                            ' together. Leaving the Using without Commit, as an exception does,
                            ' disposes and rolls back the transaction.
                            Using smsTransaction As SqlTransaction = smsConnection.BeginTransaction
                                'Insert into DeliveryEvent and DeliveryEventItem
                                Dim smsDeliveryEvent As New SmsDeliveryEvent

                                smsDeliveryEvent.DeliveryID = smsPendingDelivery.DeliveryID
                                smsDeliveryEvent.OrderID = smsPendingDelivery.OrderID
                                smsDeliveryEvent.DeliveryAcceptPerson = waApiCompletedDelivery.AcceptPerson
                                smsDeliveryEvent.DeliveryAcceptSignature = ConvertSignatureToImageBytes(waApiCompletedDelivery.Signature)
                                smsDeliveryEvent.PaymentType = waApiCompletedDelivery.PaymentType
                                smsDeliveryEvent.PaymentAmount = waApiCompletedDelivery.PaymentAmount
                                ' The API timestamp is treated as UTC whatever its Kind, then
                                ' converted to server local time; for example, 10:00 UTC on a
                                ' UTC+2 server is stored as 12:00.
                                smsDeliveryEvent.DeliveryAcceptTimestamp = DateTime.SpecifyKind(waApiCompletedDelivery.TimestampUTC, DateTimeKind.Utc).ToLocalTime
                                smsDeliveryEvent.DeliverEmployeeID = waApiCompletedDelivery.EmployeeID
                                smsDeliveryEvent.DeliveredCartonCount = waApiCompletedDelivery.DeliveredCartonCount
                                smsDeliveryEvent.DeliveredHookCount = waApiCompletedDelivery.DeliveredHookCount
                                smsDeliveryEvent.HooksUsed = waApiCompletedDelivery.HooksGiven
                                smsDeliveryEvent.HooksReturned = waApiCompletedDelivery.HooksReturned
                                smsDeliveryEvent.GpsLatitude = waApiCompletedDelivery.Latitude
                                smsDeliveryEvent.GpsLongitude = waApiCompletedDelivery.Longitude
                                smsDeliveryEvent.DeviceID = waApiCompletedDelivery.DeviceID
                                smsDeliveryEvent.Temperature = waApiCompletedDelivery.Temperature
                                ' Save has to set DeliveryEventID, because the items, payments and
                                ' photos below all reference it.
                                smsDeliveryEvent.Save(smsConnection, smsTransaction)

                                LogDebug("Created DeliveryEventID " & smsDeliveryEvent.DeliveryEventID)

                                'Add the delivery event items
                                For Each strDeliveredItem In waApiCompletedDelivery.DeliveredItems
                                    Dim smsDeliveryEventItem As New SmsDeliveryEventItem

                                    smsDeliveryEventItem.DeliveryEventID = smsDeliveryEvent.DeliveryEventID
                                    smsDeliveryEventItem.ItemIdentifier = strDeliveredItem
                                    smsDeliveryEventItem.Save(smsConnection, smsTransaction)
                                Next

                                'Add payment details
                                For Each waApiPayment In waApiCompletedDelivery.Payments
                                    Dim smsDeliveryPayment As New SmsDeliveryEventPayment()

                                    smsDeliveryPayment.DeliveryEventPaymentID = Guid.NewGuid
                                    smsDeliveryPayment.DeliveryEventID = smsDeliveryEvent.DeliveryEventID
                                    smsDeliveryPayment.PaymentType = waApiPayment.PaymentType
                                    smsDeliveryPayment.PaymentAmount = waApiPayment.PaymentAmount

                                    smsDeliveryPayment.Save(smsConnection, smsTransaction)
                                Next

                                'Insert photos
                                Dim intDeliveryPhotos As Integer = 0
                                ' UseVehicleName picks the match key: VehicleID when it is off,
                                ' the lowercased name when it is on. There is no fallback between
                                ' keys. For example, with the setting on and an empty VehicleName,
                                ' the photo gets no vehicle even if VehicleID has a value.
                                For Each webApiPhoto In webApiPhotos
                                    Dim smsVehicle As SmsVehicle

                                    If Not m_ssServerSettings.UseVehicleName AndAlso webApiPhoto.VehicleID.HasValue Then
                                        smsVehicle = smsVehicleIdLookup(webApiPhoto.VehicleID.Value).FirstOrDefault
                                    ElseIf m_ssServerSettings.UseVehicleName AndAlso Not String.IsNullOrEmpty(webApiPhoto.VehicleName) Then
                                        smsVehicle = smsVehicleNameLookup(webApiPhoto.VehicleName.ToLower()).FirstOrDefault
                                    Else
                                        smsVehicle = Nothing
                                    End If

                                    'Only add if there's not a blank image
                                    If webApiPhoto.ImageData IsNot Nothing AndAlso webApiPhoto.ImageData.Length > 0 Then
                                        ' Photos with null or empty ImageData are not saved or
                                        ' counted, but they are still deleted from the web below
                                        ' along with the rest.
                                        Dim smsPhoto As New SmsPhoto

                                        smsPhoto.VehicleID = smsVehicle?.VehicleID
                                        smsPhoto.EmployeeID = webApiPhoto.EmployeeID
                                        smsPhoto.InvoiceNo = smsOrder.OrderAccountID
                                        smsPhoto.TimeStamp = DateTime.SpecifyKind(webApiPhoto.TimestampUTC, DateTimeKind.Utc).ToLocalTime
                                        smsPhoto.Image = webApiPhoto.ImageData
                                        smsPhoto.DeliveryEventID = smsDeliveryEvent.DeliveryEventID
                                        smsPhoto.ReturnID = Nothing
                                        smsPhoto.CompanyName = Nothing

                                        smsPhoto.SavePhoto(sPhotoPath, smsConnection, smsTransaction)

                                        intDeliveryPhotos += 1
                                    End If
                                Next

                                smsTransaction.Commit()
                                ' Counted only once they are committed.
                                intPhotos += intDeliveryPhotos
                            End Using

                            ' The web cleanup below runs only after Commit has returned, so a
                            ' failed commit leaves the photos and the delivery on the web.
                            LogInfo("Downloaded completed delivery " & waApiCompletedDelivery.CompletedDeliveryID & " for OrderID " & smsPendingDelivery.OrderID)

                            'Delete the photos from the website
                            For Each webApiPhoto In webApiPhotos
                                ' If any delete call throws, the remaining photo deletes and
                                ' DeleteCompletedDelivery are skipped. The delivery is then
                                ' counted as failed although its data is already committed.
                                waApi.DeleteCompletedDeliveryPhoto(waApiCompletedDelivery.CompletedDeliveryID, webApiPhoto.CompletedDeliveryPhotoID)
                            Next

                            'Delete the completed delivery from the web
                            waApi.DeleteCompletedDelivery(waApiCompletedDelivery.CompletedDeliveryID)

                            intCompletedDeliveriesSuccessful += 1
                        Else
                            'Pending delivery record matched on OrderID, but order record not found - this shouldn't happen
                            LogWarning("Order record for delivery not found. OrderID: " & smsPendingDelivery.OrderID)
                            intCompletedDeliveriesFailed += 1
                        End If
                    Else
                        'Pending delivery record not found on OrderID - this happens if and only if the SMS end deleted the pending delivery already
                        LogWarning("Delivery record for delivery not found. OrderID: " & waApiCompletedDelivery.PendingDeliveryID)

                        'Delete the completed delivery from the web
                        waApi.DeleteCompletedDelivery(waApiCompletedDelivery.CompletedDeliveryID)

                        intCompletedDeliveriesFailed += 1
                    End If
                Catch ex As Exception
                    intCompletedDeliveriesFailed += 1

                    LogError("Error downloading completed deliveries (By OrderID)", ex)
                End Try
            Next

            smsConnection.Close()
        End Using

        LogResult(intCompletedDeliveriesSuccessful, intCompletedDeliveriesFailed, intPhotos)
    End Sub

    ''' <summary>
    ''' Returns the first fldConfigValue for the PODPhotoStorePath key, or Nothing when no row
    ''' matches.
    ''' </summary>
    Private Function GetPhotoStorePath(scConnection As SqlConnection) As String
        Dim strCommand As String
        Dim strPhotoStorePath As String

        strCommand = "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'PODPhotoStorePath'"

        Using scCommand As New SqlCommand(strCommand, scConnection)
            Using scDataReader As SqlDataReader = scCommand.ExecuteReader()
                Try
                    If scDataReader.Read Then
                        strPhotoStorePath = scDataReader(0)
                    Else
                        strPhotoStorePath = Nothing
                    End If
                Finally
                    scDataReader.Close()
                End Try
            End Using
        End Using

        Return strPhotoStorePath
    End Function

    ''' <summary>
    ''' Makes one request for the ID list, then one request per photo. Any failed fetch propagates
    ''' and fails the delivery before the transaction opens. An empty ID list gives an empty result,
    ''' and the delivery is then imported without photos.
    ''' </summary>
    Private Function DownloadPhotos(waApi As PoDClient.WarehouseApi, intCompletedDeliveryID As Integer) As List(Of PoDClient.CompletedDeliveryPhoto)
        Dim webApiPhotoList As New List(Of PoDClient.CompletedDeliveryPhoto)

        For Each webApiPhotoID In waApi.GetCompletedDeliveryPhotoIDs(intCompletedDeliveryID)
            webApiPhotoList.Add(waApi.GetCompletedDeliveryPhoto(intCompletedDeliveryID, webApiPhotoID))
        Next

        Return webApiPhotoList
    End Function

    ''' <summary>
    ''' Only non-zero counts are joined into the message. For example, 3 successful, 0 failed and 5
    ''' photos logs "Completed delivery sync result: 3 completed deliveries downloaded, 5 delivery
    ''' photos downloaded." A run where all three counts are zero logs nothing.
    ''' </summary>
    Private Sub LogResult(intDeliveriesSuccessful As Integer, intDeliveriesFailed As Integer, intPhotos As Integer)
        Dim lstDescription As New List(Of String)

        If intDeliveriesSuccessful > 0 Then
            lstDescription.Add(String.Format("{0} completed deliveries downloaded", intDeliveriesSuccessful))
        End If

        If intDeliveriesFailed > 0 Then
            lstDescription.Add(String.Format("{0} deliveries failed", intDeliveriesFailed))
        End If

        If intPhotos > 0 Then
            lstDescription.Add(String.Format("{0} delivery photos downloaded", intPhotos))
        End If

        If lstDescription.Count > 0 Then
            LogInfo("Completed delivery sync result: " & String.Join(", ", lstDescription.ToArray()) & ".")
        End If
    End Sub
End Class
