' Downloads standalone photos from the company API into the SMS photo store and deletes each one
' from the web once it is saved. PerformSync opens one connection and reads the store path and the
' vehicle lookups once. It then lists the photos and, for each one, fetches the full record,
' resolves its vehicle, saves it without a transaction and deletes the remote copy. Each photo has
' its own Try, so failures are counted and logged without stopping the rest.
Imports Valtatia.Logging
Imports System.Data.SqlClient

<ServiceTask("Photos")> _
Public Class PhotosTask
    Inherits TaskBase

    Public Sub New()
        'Just use the default constructor until we need something more custom
        'To disable this task (and all settings), comment out the ServiceTask attribute for this class
    End Sub

    Public Overrides Sub InitSchedule()
        'Set the schedule that tells the service when to repeatedly run the TaskProc() method
        'If you don't do this, the TaskProc() method will only ever run once
        'Run the task after 5 seconds (to give the service time to start up), then repeat at a specified interval setting
        SetSchedule(TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(m_ssServerSettings.PhotosTaskIntervalSeconds))
    End Sub

    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            'Perform the task
            PerformSync()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error downloading photos", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both counters start at zero, because Visual Basic initialises Integer locals to zero.
    ''' </summary>
    Private Sub PerformSync()
        Dim intPhotosSuccessful As Integer
        Dim intPhotosFailed As Integer

        Dim coApi As New PoDClient.CompanyApi(ApiUrl, m_ssServerSettings.CompanyApiKey, m_ssServerSettings.CompanyApiPassword)

        Using scConnection As New SqlConnection(m_ssServerSettings.SmsConnectionString)
            scConnection.Open()

            Dim strPhotoStorePath = GetPhotoStorePath(scConnection)

            Dim smsVehicles As List(Of SmsVehicle) = SmsVehicle.LoadAll(scConnection, Nothing)
            Dim smsVehicleIdLookup As Lookup(Of Integer, SmsVehicle) = smsVehicles.ToLookup(Function(v As SmsVehicle) v.VehicleID)
            Dim smsVehicleNameLookup As Lookup(Of String, SmsVehicle) = smsVehicles.ToLookup(Function(v As SmsVehicle) v.CarPlate.ToLower())

            ' Only PhotoID is read from each listed entry, because the entry is replaced by the
            ' full GetPhoto result before any other field is used.
            Dim webApiPhotos As List(Of PoDClient.Photo) = coApi.GetPhotosList()
            If webApiPhotos.Count > 0 Then
                LogDebug("Downloading {0} photos...", webApiPhotos.Count)

                For Each webApiPhoto In webApiPhotos
                    Try
                        ' Reassigning the loop variable changes only the local reference; the list
                        ' being iterated is not modified.
                        webApiPhoto = coApi.GetPhoto(webApiPhoto.PhotoID)

                        Dim smsVehicle As SmsVehicle

                        ' This is the same key rule as for delivery photos: ID when UseVehicleName
                        ' is off, lowercased name when it is on, and no vehicle when the chosen
                        ' key is empty or unmatched.
                        If Not m_ssServerSettings.UseVehicleName AndAlso webApiPhoto.VehicleID.HasValue Then
                            smsVehicle = smsVehicleIdLookup(webApiPhoto.VehicleID.Value).FirstOrDefault
                        ElseIf m_ssServerSettings.UseVehicleName AndAlso Not String.IsNullOrEmpty(webApiPhoto.VehicleName) Then
                            smsVehicle = smsVehicleNameLookup(webApiPhoto.VehicleName.ToLower()).FirstOrDefault
                        Else
                            smsVehicle = Nothing
                        End If

                        Dim smsImage As New SmsPhoto

                        smsImage.VehicleID = smsVehicle?.VehicleID
                        smsImage.EmployeeID = webApiPhoto.EmployeeID
                        ' Standalone photos are stored with an empty InvoiceNo and no
                        ' DeliveryEventID, which keeps them apart from photos saved for a delivery
                        ' event.
                        smsImage.InvoiceNo = String.Empty
                        smsImage.TimeStamp = DateTime.SpecifyKind(webApiPhoto.TimestampUTC, DateTimeKind.Utc).ToLocalTime
                        ' Null or empty ImageData is not filtered here; it is passed to SavePhoto
                        ' as received.
                        smsImage.Image = webApiPhoto.ImageData
                        smsImage.DeliveryEventID = Nothing
                        smsImage.ReturnID = Nothing
                        smsImage.CompanyName = Nothing

                        ' The save is final once SavePhoto returns, because no transaction is
                        ' used. DeletePhoto runs only after that, so a failed save leaves the
                        ' photo on the web.
                        smsImage.SavePhoto(strPhotoStorePath, scConnection, Nothing)

                        coApi.DeletePhoto(webApiPhoto.PhotoID)

                        intPhotosSuccessful += 1
                    Catch ex As Exception
                        intPhotosFailed += 1

                        LogError("Error downloading photo", ex)
                    End Try
                Next
            End If

            scConnection.Close()
        End Using

        LogResult(intPhotosSuccessful, intPhotosFailed)
    End Sub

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
    ''' Only non-zero counts appear in the message. For example, 4 successes and 1 failure log
    ''' "Photo sync result: 4 photos downloaded, 1 photos failed." Nothing is logged when both
    ''' counts are zero.
    ''' </summary>
    Private Sub LogResult(intPhotosSuccessful As Integer, intPhotosFailed As Integer)
        Dim lstDescription As New List(Of String)

        If intPhotosSuccessful > 0 Then
            lstDescription.Add(String.Format("{0} photos downloaded", intPhotosSuccessful))
        End If

        If intPhotosFailed > 0 Then
            lstDescription.Add(String.Format("{0} photos failed", intPhotosFailed))
        End If

        If lstDescription.Count > 0 Then
            LogInfo("Photo sync result: " & String.Join(", ", lstDescription.ToArray()) & ".")
        End If
    End Sub
End Class
