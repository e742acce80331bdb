Imports Valtatia.Logging
Imports System.Data.SqlClient

''' <summary>
''' Makes the web's pending deliveries match the local ones. It adds missing ones, re-uploads
''' changed ones and deletes ones no longer present locally.
''' </summary>
<ServiceTask("Pending Deliveries")> _
Public Class PendingDeliveriesTask
    Inherits TaskBase

    ''' <summary>
    ''' Deletes are sent in groups of this size. For example, 45 IDs go as 20, 20 and 5.
    ''' </summary>
    Private Const DELETE_BATCH_SIZE As Integer = 20

    Public Sub New()
        'Just use the default constructor until we need something more custom
        'To disable this task (and all settings), comment out the ServiceTask attribute for this class
    End Sub

    ''' <summary>
    ''' The first run is 5 seconds after start, then it repeats every
    ''' PendingDeliveriesTaskIntervalSeconds.
    ''' </summary>
    Public Overrides Sub InitSchedule()
        'Set the schedule that tells the service when to repeatedly run the TaskProc() method
        'If you don't do this, the TaskProc() method will only ever run once
        'Run the task after 5 seconds (to give the service time to start up), then repeat at a specified interval setting
        SetSchedule(TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(m_ssServerSettings.PendingDeliveriesTaskIntervalSeconds))
    End Sub

    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            'Perform the task
            PerformSync()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error uploading pending deliveries", ex)
        End Try
    End Sub

    ''' <summary>
    ''' There is no per-item Try. The first failing web call ends the run, and the remaining deletes
    ''' or uploads wait for the next run.
    ''' </summary>
    Private Sub PerformSync()
        Dim intAdds As Integer = 0
        Dim intUpdates As Integer = 0
        Dim intDeletes As Integer = 0
        Dim intTotalDeletes As Integer
        Dim intTotalUploads As Integer

        Dim waApi As New PoDClient.WarehouseApi(ApiUrl, m_ssServerSettings.WarehouseApiKey, m_ssServerSettings.WarehouseApiPassword)
        Dim webHashList As List(Of PoDClient.PendingDeliveryHash)
        Dim webHashDictionary As New Dictionary(Of Integer, PoDClient.PendingDeliveryHash) 'Pending delivery ID -> PendingDeliveryHash
        Dim localPendingDeliveries As List(Of LocalPendingDelivery)
        Dim localPendingDeliveryDictionary As New Dictionary(Of Integer, LocalPendingDelivery)
        Dim webPendingDeliveriesToUpload As New List(Of PoDClient.PendingDelivery)
        Dim pendingDeliveryIDsToDelete As New List(Of Integer)

        LogDebug("Retrieving pending deliveries list hashes from website")

        'Retrieve list of hashes from website
        webHashList = waApi.GetPendingDeliveryHashList()
        For Each webHash In webHashList
            ' The indexer is used instead of Add, so a duplicate web ID overwrites the earlier one
            ' (the last wins) instead of throwing.
            webHashDictionary(webHash.ID) = webHash
        Next

        LogDebug("Populating OrderIDs in PCS Transaction table")
        LocalPendingDelivery.PopulatePcsTransactionOrderIDs(m_ssServerSettings)

        'Retrieve pending deliveries from SMS db
        LogDebug("Loading pending deliveries from local database")
        localPendingDeliveries = LocalPendingDelivery.Load(m_ssServerSettings)
        For Each localPendingDelivery In localPendingDeliveries
            ' Duplicate local PendingDeliveryIDs also keep the last one. The upload loop below
            ' still walks every entry in the list.
            localPendingDeliveryDictionary(localPendingDelivery.PendingDelivery.PendingDeliveryID) = localPendingDelivery
        Next

        'Determine which pending deliveries need to be uploaded or deleted
        LogDebug("Updating website pending deliveries list")
        ' A record present on both sides with an equal hash is skipped. A differing hash is
        ' re-uploaded as an update, and a local-only record is uploaded as an add.
        For Each localPendingDelivery In localPendingDeliveries
            If webHashDictionary.ContainsKey(localPendingDelivery.PendingDelivery.PendingDeliveryID) Then
                'Local record exists on website
                Dim webHash As PoDClient.PendingDeliveryHash = webHashDictionary(localPendingDelivery.PendingDelivery.PendingDeliveryID)

                If Not ByteArraysEqual(webHash.Hash, localPendingDelivery.PendingDelivery.Hash) Then
                    'Hash does not match, so need to update
                    webPendingDeliveriesToUpload.Add(localPendingDelivery.PendingDelivery)
                    intUpdates += 1
                End If
            Else
                'Local record does not exist on website, so add to upload list
                webPendingDeliveriesToUpload.Add(localPendingDelivery.PendingDelivery)
                intAdds += 1
            End If
        Next
        ' Web records with no local match are deleted, when deletes are enabled for this server.
        If m_ssServerSettings.PendingDeliveriesEnableDelete Then
            For Each webHash In webHashList
                If Not localPendingDeliveryDictionary.ContainsKey(webHash.ID) Then
                    'Web record does not exist in local database, so add to delete list
                    pendingDeliveryIDsToDelete.Add(webHash.ID)
                    intDeletes += 1
                End If
            Next
        End If

        'Delete orders from website
        LogDebug("Deleting {0} pending deliveries from website", pendingDeliveryIDsToDelete.Count)
        intTotalDeletes = pendingDeliveryIDsToDelete.Count
        ' Deletes run before uploads.
        For Each lstChunk In Chunk(pendingDeliveryIDsToDelete, DELETE_BATCH_SIZE)
            LogDebug("Deleting PendingDeliveryIDs (" & String.Join(", ", lstChunk) & ") - " & intTotalDeletes & " to go.")
            waApi.DeletePendingDeliveryList(lstChunk)

            intTotalDeletes -= lstChunk.Count
        Next

        'Upload orders to website
        LogDebug("Uploading {0} pending deliveries to website", webPendingDeliveriesToUpload.Count)
        intTotalUploads = webPendingDeliveriesToUpload.Count
        For Each pendingDelivery In webPendingDeliveriesToUpload
            LogDebug("Uploading PendingDeliveryID {0}: {1} - {2} to go.", pendingDelivery.PendingDeliveryID, pendingDelivery.CompanyName, intTotalUploads)
            waApi.SavePendingDelivery(pendingDelivery)
            intTotalUploads -= 1
        Next

        LogResult(intAdds, intUpdates, intDeletes)
    End Sub

    ''' <summary>
    ''' Two Nothing arrays are equal, and exactly one Nothing is unequal. Otherwise the arrays
    ''' compare by length and then byte by byte, so a record with no hash on either side counts as
    ''' unchanged.
    ''' </summary>
    Private Function ByteArraysEqual(abytArray1 As Byte(), abytArray2 As Byte()) As Boolean
        If abytArray1 Is Nothing AndAlso abytArray2 Is Nothing Then
            ByteArraysEqual = True
        ElseIf abytArray1 IsNot Nothing AndAlso abytArray2 Is Nothing Then
            ByteArraysEqual = False
        ElseIf abytArray1 Is Nothing AndAlso abytArray2 IsNot Nothing Then
            ByteArraysEqual = False
        ElseIf abytArray1.Length <> abytArray2.Length Then
            ByteArraysEqual = False
        Else
            For i = 0 To abytArray1.Length - 1
                If abytArray1(i) <> abytArray2(i) Then
                    ByteArraysEqual = False
                    Exit Function
                End If
            Next

            ByteArraysEqual = True
        End If
    End Function

    ''' <summary>
    ''' Zero counts are left out, and nothing is logged when all are zero.
    ''' </summary>
    Private Sub LogResult(intAdded As Integer, intUpdated As Integer, intDeleted As Integer)
        Dim lstDescription As New List(Of String)

        If intAdded > 0 Then
            lstDescription.Add(String.Format("{0} pending deliveries added", intAdded))
        End If

        If intUpdated > 0 Then
            lstDescription.Add(String.Format("{0} pending deliveries updated", intUpdated))
        End If

        If intDeleted > 0 Then
            lstDescription.Add(String.Format("{0} pending deliveries deleted", intDeleted))
        End If

        If lstDescription.Count > 0 Then
            LogInfo("Pending delivery sync result: " & String.Join(", ", lstDescription.ToArray()) & ".")
        End If
    End Sub
End Class
