' Pulls pending-delivery count changes from the warehouse website, writes the hook and carton
' counts into the local Orders table, and sends back a hash for each row that was updated.
' TaskProc runs on the schedule set by InitSchedule and wraps PerformSync, so a failure is logged
' and the next run tries again. PerformSync walks a saved cursor through the website's batches and
' applies them over one connection with a single reused parameterised command. It then saves the
' advanced cursor before uploading the hashes in groups. LogResult writes one summary line, only
' when something was updated or failed.
Imports Valtatia.Logging
Imports PoDClient

''' <summary>
''' Upgrades the local pending delivery counts to those from the website
''' </summary>
<ServiceTask("Updated Deliveries")>
Public Class UpdatedDeliveriesTask
    Inherits TaskBase

    ''' <summary>
    ''' Number of hashes per upload call; this is separate from the configured download batch size.
    ''' </summary>
    Private Const HASH_UPDATE_BATCH_SIZE As Integer = 20

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Count updates are switched on by their own pending-deliveries flag.
    ''' </summary>
    Protected Overrides ReadOnly Property EnabledSettingName As String
        Get
            Return NameOf(ServerSettings.PendingDeliveriesEnableCountUpdate)
        End Get
    End Property

    Public Overrides Sub InitSchedule()
        ' Five seconds first, then the configured interval; a PendingDeliveriesTaskIntervalSeconds
        ' of 300 gives a five-minute TimeSpan.
        SetSchedule(TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(m_ssServerSettings.PendingDeliveriesTaskIntervalSeconds))
    End Sub

    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            PerformSync()

            LogDebug("Complete")
        Catch e As Exception
            ' Swallowed so the schedule keeps running; if the failure came before the cursor save,
            ' the next run fetches the same records again.
            LogError("Error downloading changed deliveries", e)
        End Try
    End Sub

    Private Sub PerformSync()
        Dim waClient As New WarehouseApi(ApiUrl, m_ssServerSettings.WarehouseApiKey, m_ssServerSettings.WarehouseApiPassword)

        Dim lstUpdatedDeliveries As New List(Of PendingDelivery)
        Dim lstChecksums As New List(Of PendingDeliveryHash)

        LogDebug("Retrieving updated delivery counts from website")

        Dim intBatchSize As Integer = m_ssServerSettings.PendingDeliveriesCountUpdateBatchSize
        ' This is a saved cursor. Each call returns the next cursor in LastID and a batch in Records,
        ' and fetching stops at the first empty batch. Every batch is held in memory before any
        ' database write.
        Dim intWebID As Integer = m_ssServerSettings.PendingDeliveryLastReverseUpdateID

        Dim fdReverseUpdatedPendingDeliveries As (LastID As Integer, Records As List(Of PendingDelivery))

        Do
            fdReverseUpdatedPendingDeliveries = waClient.GetReverseUpdatedPendingDeliveries(intWebID, intBatchSize)

            lstUpdatedDeliveries.AddRange(fdReverseUpdatedPendingDeliveries.Records)
            ' Records from every batch are appended; the loop ends on the first empty batch, whose
            ' LastID becomes the cursor saved later.
            intWebID = fdReverseUpdatedPendingDeliveries.LastID
        Loop While fdReverseUpdatedPendingDeliveries.Records.Count > 0

        LogDebug("Importing updated delivery counts to local database")

        Dim intUpdated As Integer = 0, intFailed As Integer = 0

        Using cnDb As New Data.SqlClient.SqlConnection(m_ssServerSettings.SmsConnectionString)
            cnDb.Open()

            Dim strSql As String = "UPDATE [Orders] SET [OrderHookCount] = @HookCount, [OrderCartonCount] = @CartonCount WHERE [OrderID] = @OrderID"

            Using cmd As New Data.SqlClient.SqlCommand(strSql, cnDb)
                ' Parameters are added once and only their values change per delivery; the order
                ' OrderID, HookCount, CartonCount matches the indexes 0 to 2 used below.
                cmd.Parameters.Add("@OrderID", Data.SqlDbType.Int)
                cmd.Parameters.Add("@HookCount", Data.SqlDbType.Int)
                cmd.Parameters.Add("@CartonCount", Data.SqlDbType.Int)

                For Each pdUpdatedDelivery In lstUpdatedDeliveries

                    ' The website's PendingDeliveryID is matched directly against the local
                    ' OrderID.
                    cmd.Parameters(0).Value = pdUpdatedDelivery.PendingDeliveryID
                    cmd.Parameters(1).Value = pdUpdatedDelivery.OrderHookCount
                    cmd.Parameters(2).Value = pdUpdatedDelivery.OrderCartonCount

                    Dim intRowsAffected As Integer = cmd.ExecuteNonQuery()

                    ' Zero rows means no local order has that ID; it is counted as failed and gets
                    ' no hash, so the website is not sent a hash for it.
                    If intRowsAffected > 0 Then
                        LogDebug("Updated PendingDeliveryID {0}: {1}, {2}, {3}, {4}",
                                           pdUpdatedDelivery.PendingDeliveryID,
                                           pdUpdatedDelivery.OrderHookCount,
                                           pdUpdatedDelivery.OrderCartonCount,
                                           pdUpdatedDelivery.OrderTrayCount,
                                           pdUpdatedDelivery.OrderOtherCount)

                        ' The hash is computed from the downloaded record, which also carries tray
                        ' and other counts that this UPDATE does not write.
                        lstChecksums.Add(New PendingDeliveryHash() With {
                            .ID = pdUpdatedDelivery.PendingDeliveryID,
                            .Hash = LocalPendingDelivery.GenerateHash(pdUpdatedDelivery)
                        })

                        intUpdated += 1
                    Else
                        LogDebug("Failed to update PendingDeliveryID {0}: Delivery not found in local databae",
                                           pdUpdatedDelivery.PendingDeliveryID)

                        intFailed += 1
                    End If
                Next
            End Using

            cnDb.Close()
        End Using

        ' Saved after all local writes and before the hash upload; if an upload fails, the cursor
        ' already points past these records, so this task neither fetches them again nor resends
        ' their hashes.
        m_ssServerSettings.PendingDeliveryLastReverseUpdateID = intWebID
        Settings.SaveSettings()

        LogDebug("Updating pending delivery hashes on website")

        ' Chunk is given HASH_UPDATE_BATCH_SIZE, so hashes go up over several calls rather than
        ' one; an exception in any call skips the remaining ones and the summary log.
        For Each lstChunk In Chunk(lstChecksums, HASH_UPDATE_BATCH_SIZE)
            LogDebug("Updating hashes for PendingDeliveryIDs (" & String.Join(", ", lstChunk.Select(Function(pdh) pdh.ID)) & ")")

            waClient.UpdatePendingDeliveryHashList(lstChunk)
        Next

        LogResult(intUpdated, intFailed)
    End Sub

    Private Sub LogResult(intUpdated As Integer, intFailed As Integer)
        Dim lstMessageParts As New List(Of String)

        ' With 7 updated and 0 failed this logs "Pending delivery count sync result: 7 pending
        ' delivery counts updated."; with both at zero nothing is logged.
        If intUpdated > 0 Then
            lstMessageParts.Add(String.Format("{0} pending delivery counts updated",
                                              intUpdated))
        End If

        If intFailed > 0 Then
            lstMessageParts.Add(String.Format("{0} pending delivery counts failed",
                                              intFailed))
        End If

        If lstMessageParts.Count > 0 Then
            LogInfo("Pending delivery count sync result: " & String.Join(", ", lstMessageParts.ToArray()) & ".")
        End If
    End Sub
End Class
