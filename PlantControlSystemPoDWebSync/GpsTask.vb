' Downloads new GPS entries from the website in pages, starting from the last GPS data ID stored
' in settings. The task stores every entry as a local GPS row and updates each known local device
' with its newest position from the batch. Local GPS rows older than 14 days are deleted in the
' same run. The highest downloaded ID is written back to settings only after both saves finish, so
' a run that fails before that point downloads from the same ID again on the next run.
Imports System.Data.SqlClient

Imports PoDClient

<ServiceTask("GPS")>
Public Class GpsTask
    Inherits TaskBase

    ''' <summary>
    ''' Page size; a full page means more may be waiting, e.g. 200 returned triggers another request
    ''' while 150 ends the loop, and a final page of exactly 200 costs one extra request that
    ''' returns nothing.
    ''' </summary>
    Private Const RECORD_DOWNLOAD_LIMIT As Integer = 200

    Public Overrides Sub InitSchedule()
        SetSchedule(TimeSpan.FromSeconds(5),
                    TimeSpan.FromSeconds(m_ssServerSettings.GpsTaskIntervalSeconds))
    End Sub

    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            DoSync()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error syncing GSP data", ex)
        End Try
    End Sub

    Private Sub DoSync()
        'Download GPS data from devices

        Dim caWebsite As New CompanyApi(ApiUrl, m_ssServerSettings.CompanyApiKey, m_ssServerSettings.CompanyApiPassword)
        Dim lastID As Integer
        Dim gepDownload As List(Of GpsEntry)

        Dim adtAllGpsData As New List(Of GpsEntry)
        Dim dicLastPositions As New Dictionary(Of Integer, GpsEntry)
        Dim sgdNew As SmsPoDGpsData
        Dim alsGpsData As New List(Of SmsPoDGpsData)

        Dim alsDevices As List(Of SmsPoDDevice)
        Dim dicDevices As New Dictionary(Of Integer, SmsPoDDevice)

        LogDebug("Starting GPS download task")

        'Download new GPS data
        LogDebug("Downloading new GPS records")
        ' Advanced locally during paging and written back to settings only at the end of DoSync.
        lastID = m_ssServerSettings.GpsTaskLastGpsDataID

        'Download data in pages
        Do
            LogDebug("Downloading GPS data (LastID = {0})", m_ssServerSettings.GpsTaskLastGpsDataID)

            ' Each request passes the highest ID seen so far and the page size; the Max over the
            ' page keeps lastID from going backwards.
            gepDownload = caWebsite.GetNewGpsEntries(lastID, RECORD_DOWNLOAD_LIMIT)

            If gepDownload.Count > 0 Then
                adtAllGpsData.AddRange(gepDownload)

                'Get highest ID from set
                lastID = Math.Max(lastID, (From gpeTemp In gepDownload Select gpeTemp.GpsDataID).Max())
            End If
        Loop While gepDownload.Count >= RECORD_DOWNLOAD_LIMIT


        LogDebug("Processing {0} GPS records", adtAllGpsData.Count)

        'Store information about GPS data
        For Each gpeTemp In adtAllGpsData
            'Record most recent GPS tracking for each device
            If dicLastPositions.ContainsKey(gpeTemp.DeviceID) Then
                ' Only a strictly later timestamp replaces the stored point, so for two entries
                ' with equal timestamps the first one seen stays.
                If dicLastPositions(gpeTemp.DeviceID).TimestampUTC < gpeTemp.TimestampUTC Then
                    'Replace last GPS point with newer one
                    dicLastPositions(gpeTemp.DeviceID) = gpeTemp
                End If
            Else
                'Add GPS point
                dicLastPositions.Add(gpeTemp.DeviceID, gpeTemp)
            End If

            'Create SMS data object
            sgdNew = New SmsPoDGpsData()
            ' Every downloaded entry becomes a local row, even when its DeviceID has no local
            ' device.
            sgdNew.DeviceID = gpeTemp.DeviceID
            sgdNew.TimestampUTC = gpeTemp.TimestampUTC
            sgdNew.Latitude = gpeTemp.Latitude
            sgdNew.Longitude = gpeTemp.Longitude

            'Add to save list
            alsGpsData.Add(sgdNew)
        Next

        Using slcSMS As New SqlConnection(m_ssServerSettings.SmsConnectionString)
            slcSMS.Open()

            'Delete old data
            LogDebug("Deleting old GPS data...")
            ' The cutoff is the current UTC time minus 14 days.
            SmsPoDGpsData.DeleteOldRecords(Date.UtcNow.AddDays(-14), slcSMS, Nothing)

            'Load devices
            LogDebug("Loading local devices")
            alsDevices = SmsPoDDevice.LoadAll(slcSMS, Nothing)
            For Each asDevice In alsDevices
                dicDevices(asDevice.DeviceID) = asDevice
            Next

            'Update device positions
            LogDebug("Updating device locations")
            For Each kvpTemp In dicLastPositions
                ' Positions for devices missing from the local device table are dropped; those
                ' rows are only created by the device sync.
                If dicDevices.ContainsKey(kvpTemp.Key) Then
                    'Update
                    With dicDevices(kvpTemp.Key)
                        ' The With block changes the object held in alsDevices, which is why the
                        ' later SmsPoDDevice.Save writes the new position.
                        .LastTimestampUTC = kvpTemp.Value.TimestampUTC
                        .LastLatitude = kvpTemp.Value.Latitude
                        .LastLongitude = kvpTemp.Value.Longitude
                    End With
                End If
            Next


            LogDebug("Saving records and changes")
            'Store GPS data
            SmsPoDGpsData.Save(alsGpsData, slcSMS, Nothing)
            'Store device data
            SmsPoDDevice.Save(alsDevices, slcSMS, Nothing)

            slcSMS.Close()
        End Using

        'Save last record
        m_ssServerSettings.GpsTaskLastGpsDataID = lastID
        ' Reached only when the download and both saves succeeded; an exception before this line
        ' leaves the old ID in settings.
        Settings.SaveSettings()

        LogDebug("GPS task complete")

        LogResult(adtAllGpsData.Count)
    End Sub

    Private Sub LogResult(intGpsRecords As Integer)
        Dim aliLines As New List(Of String)

        ' Nothing is logged when the run downloaded no records.
        If intGpsRecords > 0 Then
            aliLines.Add(String.Format("{0} GPS records downloaded", intGpsRecords))
        End If
        If aliLines.Count > 0 Then
            LogInfo("GPS sync result: " & String.Join(", ", aliLines.ToArray()) & ".")
        End If
    End Sub
End Class
