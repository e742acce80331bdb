Imports System.Data.SqlClient

''' <summary>
''' Downloads returns made on devices, with their photos, into the SMS database, then removes them
''' from the web, as CompletedDeliveriesTask does deliveries. A return's web records stay until its
''' local rows are committed.
''' </summary>
<ServiceTask("Returns")>
Public Class ReturnsTask
    Inherits TaskBase

    Public Overrides Sub InitSchedule()
        SetSchedule(TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(m_ssServerSettings.ReturnsTaskIntervalSeconds))
    End Sub

    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            PerformSync()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error downloading returns", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each return is handled in its own Try: a failure counts it as failed and the rest go on.
    ''' </summary>
    Private Sub PerformSync()
        ' These counters start at 0 and are only incremented, once per return or committed photo.
        Dim intReturnsSuccessful As Integer
        Dim intReturnsFailed As Integer
        Dim intPhotos As Integer

        Dim waApi As New PoDClient.WarehouseApi(ApiUrl, m_ssServerSettings.WarehouseApiKey, m_ssServerSettings.WarehouseApiPassword)

        Using smsConnection As New SqlConnection(m_ssServerSettings.SmsConnectionString)
            smsConnection.Open()

            ' The path is read once per run and passed to every SavePhoto call; it is Nothing when
            ' the Config row is missing.
            Dim strPhotoStorePath As String = GetPhotoStorePath(smsConnection)

            Dim smsVehicles As List(Of SmsVehicle) = SmsVehicle.LoadAll(smsConnection, Nothing)
            ' Indexing a Lookup with an absent key gives an empty sequence, so FirstOrDefault
            ' below returns Nothing instead of throwing; with duplicate IDs or plates the first
            ' loaded vehicle wins.
            Dim smsVehicleIdLookup As Lookup(Of Integer, SmsVehicle) = smsVehicles.ToLookup(Function(v As SmsVehicle) v.VehicleID)
            ' Plates are keyed in lower case, and the lookup lowers the incoming name too, so
            ' plate matching ignores case.
            Dim smsVehicleNameLookup As Lookup(Of String, SmsVehicle) = smsVehicles.ToLookup(Function(v As SmsVehicle) v.CarPlate.ToLower())

            ' Same matching rule as completed deliveries: by ID, or by plate when UseVehicleName is on.
            Dim fnFindVehicle = Function(intVehicleID As Integer?, strVehicleName As String) As SmsVehicle
                                    ' Only one key is ever tried: the ID when UseVehicleName is
                                    ' off, the name when it is on, and the other value is ignored.
                                    If Not m_ssServerSettings.UseVehicleName AndAlso intVehicleID.HasValue Then
                                        Return smsVehicleIdLookup(intVehicleID.Value).FirstOrDefault
                                    ElseIf m_ssServerSettings.UseVehicleName AndAlso Not String.IsNullOrEmpty(strVehicleName) Then
                                        Return smsVehicleNameLookup(strVehicleName.ToLower()).FirstOrDefault
                                    End If
                                    Return Nothing
                                End Function

            For Each waApiReturn In waApi.GetReturns()
                Try
                    ' All photos are downloaded before the transaction opens, so slow web calls do
                    ' not hold it open, and a failed download skips the return before anything is
                    ' written.
                    Dim webApiPhotos As New List(Of PoDClient.ReturnedItemPhoto)
                    For Each intPhotoID In waApi.GetReturnedItemPhotoIDs(waApiReturn.ReturnedItemID)
                        webApiPhotos.Add(waApi.GetReturnedItemPhoto(waApiReturn.ReturnedItemID, intPhotoID))
                    Next

                    ' Leaving this Using without Commit disposes the transaction, which rolls back
                    ' the return and any photos already saved in it.
                    Using smsTransaction As SqlTransaction = smsConnection.BeginTransaction
                        Dim smsReturn As New SmsReturn

                        ' A return with no matching vehicle is stored with VehicleID 0.
                        smsReturn.VehicleID = If(fnFindVehicle(waApiReturn.VehicleID, waApiReturn.VehicleName)?.VehicleID, 0)
                        smsReturn.EmployeeID = waApiReturn.EmployeeID
                        ' A missing invoice number becomes an empty string, and photos copy this
                        ' value, so they get the empty string too.
                        smsReturn.InvoiceNo = If(waApiReturn.InvoiceNumber, String.Empty)
                        ' SpecifyKind marks the ticks as UTC without shifting them, then
                        ' ToLocalTime converts; for example 02:00 UTC is stored as 12:00 on a
                        ' server at UTC+10.
                        smsReturn.TimeStamp = DateTime.SpecifyKind(waApiReturn.TimestampUTC, DateTimeKind.Utc).ToLocalTime
                        smsReturn.CartonCount = waApiReturn.ReturnedCartonCount
                        smsReturn.HookCount = waApiReturn.ReturnedHookCount
                        smsReturn.Notes = If(waApiReturn.Notes, String.Empty)
                        smsReturn.Emailed = False
                        smsReturn.CompanyName = waApiReturn.CompanyName
                        ' Save runs inside the transaction, and the ReturnID it leaves on
                        ' smsReturn is what the log line and each photo use.
                        smsReturn.Save(smsConnection, smsTransaction)

                        LogDebug("Created ReturnID " & smsReturn.ReturnID)

                        Dim intReturnPhotos As Integer = 0
                        For Each webApiPhoto In webApiPhotos
                            ' Photos with no image bytes are neither saved nor counted, yet they
                            ' are still in webApiPhotos and so are deleted from the web below.
                            If webApiPhoto.ImageData IsNot Nothing AndAlso webApiPhoto.ImageData.Length > 0 Then
                                Dim smsPhoto As New SmsPhoto

                                ' Unlike the return, which falls back to 0, an unmatched photo
                                ' vehicle is stored as Nothing.
                                smsPhoto.VehicleID = fnFindVehicle(webApiPhoto.VehicleID, webApiPhoto.VehicleName)?.VehicleID
                                smsPhoto.EmployeeID = webApiPhoto.EmployeeID
                                smsPhoto.InvoiceNo = smsReturn.InvoiceNo
                                smsPhoto.TimeStamp = DateTime.SpecifyKind(webApiPhoto.TimestampUTC, DateTimeKind.Utc).ToLocalTime
                                smsPhoto.Image = webApiPhoto.ImageData
                                smsPhoto.DeliveryEventID = Nothing
                                smsPhoto.ReturnID = smsReturn.ReturnID
                                ' The company name comes from the return, not from the photo
                                ' record.
                                smsPhoto.CompanyName = waApiReturn.CompanyName

                                smsPhoto.SavePhoto(strPhotoStorePath, smsConnection, smsTransaction)

                                intReturnPhotos += 1
                            End If
                        Next

                        smsTransaction.Commit()
                        ' Counted only once they are committed.
                        intPhotos += intReturnPhotos
                    End Using

                    LogInfo("Downloaded return " & waApiReturn.ReturnedItemID)

                    ' Web records are removed only after the local commit, photos before their
                    ' return item; if one of these calls throws, the Catch counts the return as
                    ' failed even though its rows are already committed.
                    For Each webApiPhoto In webApiPhotos
                        waApi.DeleteReturnedItemPhoto(waApiReturn.ReturnedItemID, webApiPhoto.ReturnedItemPhotoID)
                    Next
                    waApi.DeleteReturnedItem(waApiReturn.ReturnedItemID)

                    intReturnsSuccessful += 1
                Catch ex As Exception
                    ' A failed return is counted and logged, and the loop moves on to the next
                    ' one.
                    intReturnsFailed += 1

                    LogError("Error downloading return", ex)
                End Try
            Next

            smsConnection.Close()
        End Using

        ' The summary is written after the connection is closed, using totals across every return
        ' in this run.
        LogResult(intReturnsSuccessful, intReturnsFailed, intPhotos)
    End Sub

    ''' <summary>
    ''' Returns the first fldConfigValue for the key, or Nothing when no row exists.
    ''' </summary>
    Private Function GetPhotoStorePath(scConnection As SqlConnection) As String
        ' The key is a fixed literal, so the command needs no parameters.
        Using scCommand As New SqlCommand("SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'PODPhotoStorePath'", scConnection)
            Return CStr(scCommand.ExecuteScalar())
        End Using
    End Function

    Private Sub LogResult(intSuccessful As Integer, intFailed As Integer, intPhotos As Integer)
        Dim lstDescription As New List(Of String)

        ' Only non-zero counts are added; for 2 downloaded, 0 failed and 3 photos the line reads
        ' "Returns sync result: 2 returns downloaded, 3 return photos downloaded."
        If intSuccessful > 0 Then
            lstDescription.Add(String.Format("{0} returns downloaded", intSuccessful))
        End If

        If intFailed > 0 Then
            lstDescription.Add(String.Format("{0} returns failed", intFailed))
        End If

        If intPhotos > 0 Then
            lstDescription.Add(String.Format("{0} return photos downloaded", intPhotos))
        End If

        ' When every count is zero, nothing is logged at all.
        If lstDescription.Count > 0 Then
            LogInfo("Returns sync result: " & String.Join(", ", lstDescription.ToArray()) & ".")
        End If
    End Sub
End Class
