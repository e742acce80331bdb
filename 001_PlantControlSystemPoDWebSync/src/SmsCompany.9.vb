Imports Existco
Imports Existco.Logging
Imports System.ComponentModel

Imports System.Data.SqlClient

Partial Public Class SmsCompany
    Implements INotifyPropertyChanged

    Public Shared Async Function LoadByIDAsync(intCompanyID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of SmsCompany)
        Using cmdCommand As SqlCommand = CreateSelect({"[CompanyID] = @CompanyID"}, {CreateParam("@CompanyID", SqlDbType.Int, intCompanyID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(cmdCommand)
        End Using
    End Function

#Region "Save"
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        ' A record that is neither new nor dirty sends no command at all.
        If m_blnIsNew Then
            Using cmdCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(cmdCommand)
                CompanyID = CInt(Await cmdCommand.ExecuteScalarAsync())

                ' Flags are cleared only after the insert returns, so a failed insert leaves the
                ' record new and it can be saved again.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using cmdCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(cmdCommand)
                Await cmdCommand.ExecuteNonQueryAsync()

                ' As with the insert, a failed update leaves the record dirty.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstChanges As New LinkedList(Of SmsCompany)
        For Each atRecord As SmsCompany In lstRecords
            ' Only new or dirty records are sent, and delete is passed as False. An empty list
            ' still runs a merge, just with no rows.
            If atRecord.m_blnIsNew OrElse atRecord.m_blnIsDirty Then lstChanges.AddLast(atRecord)
        Next atRecord

        Return Await BulkMergeAsync(lstChanges.ToArray, True, True, False, scConnection, stTransaction)
    End Function
#End Region


#Region "Sync"
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        ' A new record has no row yet, so nothing is deleted.
        If Not m_blnIsNew Then
            Using cmdCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(cmdCommand)
                Await cmdCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' Unlike SaveAsync, this passes True for delete, and it sends every record whether or not
        ' it changed.
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function
#End Region


#Region "Synchronization"
    Private Shared Async Function BulkMergeAsync(ByVal atRecords() As SmsCompany, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim chgChanges As Changes

        ' The temp table is created before the Try, so if creating it fails, the Finally drop does
        ' not run.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using cmdCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgChanges = Await ProcessMergeAsync(atRecords, cmdCommand, scConnection, stTransaction)
            End Using
        Finally
            ' This drops the temp table even when the upload or merge throws.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Flags are reset only after the merge succeeds, so on failure every record keeps its
        ' state.
        For Each atRecord As SmsCompany In atRecords
            atRecord.m_blnIsNew = False
            atRecord.m_blnIsDirty = False
        Next atRecord

        Return chgChanges
    End Function
#End Region

End Class
