' Mirrors the device list from the company web API into the local SMS database, matching devices
' by DeviceID. A local device that matches gets its name updated when it differs, and a device not
' yet stored is inserted. DoSync never removes local-only devices from the list it saves. All
' changes go out in one Save call on a single open connection. After that, LogResult writes a
' summary line, but only when something was inserted or updated.
Imports System.Data.SqlClient

Imports PoDClient

<ServiceTask("Devices")>
Public Class DeviceTask
    Inherits TaskBase

    Public Overrides Sub InitSchedule()
        ' SetSchedule gets a fixed 5-second span plus the configured interval converted from
        ' seconds; DeviceTaskIntervalSeconds = 60 gives a one-minute TimeSpan.
        SetSchedule(TimeSpan.FromSeconds(5),
                    TimeSpan.FromSeconds(m_ssServerSettings.DeviceTaskIntervalSeconds))
    End Sub

    ''' <summary>
    ''' Any exception from DoSync, whether it comes from the API call, the connection or Save, is
    ''' caught and logged here, so it never leaves TaskProc and no result line is logged for that
    ''' run.
    ''' </summary>
    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            DoSync()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error syncing device list", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the API list first, then opens the database, merges the API devices into the loaded
    ''' local rows in memory, and saves the whole list back before logging counts.
    ''' </summary>
    Private Sub DoSync()
        Dim caWebsite As New CompanyApi(ApiUrl, m_ssServerSettings.CompanyApiKey, m_ssServerSettings.CompanyApiPassword)

        Dim adtApiDevices As List(Of Device)
        Dim adApiDictionary As New Dictionary(Of Integer, Device)

        Dim asdSMSDevices As List(Of SmsPoDDevice)
        Dim asdSMSDictionary As New Dictionary(Of Integer, SmsPoDDevice)
        Dim sdDevice As SmsPoDDevice

        Dim intDeviceRecordsInserted As Integer
        Dim intDeviceRecordsUpdated As Integer

        LogDebug("Retrieving device list from website")
        adtApiDevices = caWebsite.GetDeviceList()
        For Each dApiDevice In adtApiDevices
            adApiDictionary(dApiDevice.DeviceID) = dApiDevice
        Next


        Using slcSMS As New SqlConnection(m_ssServerSettings.SmsConnectionString)
            slcSMS.Open()
            LogDebug("Loading devices from local database")

            asdSMSDevices = SmsPoDDevice.LoadAll(slcSMS, Nothing)
            For Each sdTemp In asdSMSDevices
                ' Indexer assignment instead of Add means a repeated local DeviceID keeps the last
                ' row rather than throwing.
                asdSMSDictionary(sdTemp.DeviceID) = sdTemp
            Next

            'Update and insert devices
            LogDebug("Updating local device list")
            For Each dApiDevice As Device In adtApiDevices
                ' A DeviceID already in the local dictionary is an update; any other ID is an
                ' insert.
                If asdSMSDictionary.ContainsKey(dApiDevice.DeviceID) Then
                    'Update
                    sdDevice = asdSMSDictionary(dApiDevice.DeviceID)

                    ' Object.Equals copes with Nothing on either side: two Nothing names count as
                    ' equal, and the comparison is exact and case-sensitive, so "Truck 1" versus
                    ' "truck 1" counts as a rename.
                    If Not Object.Equals(sdDevice.DeviceName, dApiDevice.Name) Then
                        LogDebug("DeviceID {0} updated: ""{1}"" => ""{2}""", dApiDevice.DeviceID, sdDevice.DeviceName, dApiDevice.Name)
                        sdDevice.DeviceName = dApiDevice.Name

                        intDeviceRecordsUpdated += 1
                    End If
                Else
                    'Insert
                    LogDebug("DeviceID {0} added: ""{1}""", dApiDevice.DeviceID, dApiDevice.Name)
                    ' The new row goes into the list so Save persists it, and into the dictionary
                    ' so a repeated ID later in the same API response is treated as an update
                    ' instead of a second insert.
                    sdDevice = New SmsPoDDevice

                    sdDevice.DeviceID = dApiDevice.DeviceID
                    sdDevice.DeviceName = dApiDevice.Name
                    asdSMSDevices.Add(sdDevice)
                    asdSMSDictionary(sdDevice.DeviceID) = sdDevice

                    intDeviceRecordsInserted += 1
                End If
            Next

            LogDebug("Saving changes")
            ' Save receives every local row, changed or not, including devices the API no longer
            ' reports.
            SmsPoDDevice.Save(asdSMSDevices, slcSMS, Nothing)
            slcSMS.Close()
        End Using

        ' Runs after the connection is disposed, so logging never holds the database open.
        LogResult(intDeviceRecordsInserted, intDeviceRecordsUpdated)
    End Sub

    Private Sub LogResult(intDeviceRecordsInserted As Integer, intDeviceRecordsUpdated As Integer)
        Dim aliLines As New List(Of String)

        ' Zero counts are left out of the summary; 2 inserts and 0 updates log "Device sync
        ' result: 2 new devices.", and 0 and 0 logs nothing.
        If intDeviceRecordsInserted > 0 Then
            aliLines.Add(String.Format("{0} new devices", intDeviceRecordsInserted))
        End If
        If intDeviceRecordsUpdated > 0 Then
            aliLines.Add(String.Format("{0} updated devices", intDeviceRecordsUpdated))
        End If
        If aliLines.Count > 0 Then
            LogInfo("Device sync result: " & String.Join(", ", aliLines.ToArray()) & ".")
        End If
    End Sub
End Class
