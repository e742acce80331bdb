Option Explicit On
Option Infer Off
Option Strict On

Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class SmsOrder
  Implements INotifyPropertyChanged

#Region "Shared Methods"

  Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of SmsOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of SmsOrder.Changes)
    Dim lstSave As New LinkedList(Of SmsOrder)
    For Each trO As SmsOrder In lstRecords
      ' Only new or dirty records are uploaded. The merge runs with delete disabled, so leaving
      ' unchanged records out cannot remove them.
      If trO.m_blnIsNew OrElse trO.m_blnIsDirty Then lstSave.AddLast(trO)
    Next

    Return Await BulkMergeAsync(lstSave.ToArray, True, True, False, scConnection, stTransaction)
  End Function

  Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of SmsOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of SmsOrder.Changes)
    ' Unlike SaveAsync, every record is sent and the delete branch of the merge is enabled.
    Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
  End Function

  Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of SmsOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
  End Function

  Private Shared Async Function BulkMergeAsync(ByVal atRecords() As SmsOrder, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of SmsOrder.Changes)
    ' This is created before Try, so a failed creation has no table to drop.
    Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

    Dim atChanges As SmsOrder.Changes
    Try
      Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

      Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        atChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Finally
      ' Dropping #Source in Finally keeps a failed upload or merge from leaving it on the
      ' connection, so later calls on this connection can create it again.
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    ' Flags are cleared only after the merge succeeds. An exception skips this and leaves the
    ' records pending.
    For Each trO As SmsOrder In atRecords
      trO.m_blnIsNew = False
      trO.m_blnIsDirty = False
    Next

    Return atChanges
  End Function

  Private Shared Async Function BulkDeleteAsync(ByVal atRecords() As SmsOrder, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

    Try
      Dim intAffectedRowsCount As Integer
      Using tblSource As DataTable = CreateBulkDeleteTable()

        For Each trO As SmsOrder In atRecords
          Dim drSource As DataRow = tblSource.NewRow
          trO.SetRowDelete(drSource)
          tblSource.Rows.Add(drSource)
        Next

        ' upload incoming values
        Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          scBulk.DestinationTableName = "#Source"
          For Each trC As DataColumn In tblSource.Columns
            scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(trC.ColumnName, trC.ColumnName))
          Next
          scBulk.WriteToServer(tblSource)
        End Using
      End Using
      'Perform DELETE
      Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        intAffectedRowsCount = Await scDelete.ExecuteNonQueryAsync
      End Using

      Return intAffectedRowsCount
    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try
  End Function

#End Region

  Private Shared Async Function ProcessMergeAsync(ByVal atRecords() As SmsOrder, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of SmsOrder.Changes)
    Using rdData As SqlDataReader = Await scMerge.ExecuteReaderAsync

      ' gather statistic and new record ids after merge
      Dim intNewRecords As Integer = 0
      Dim intUpdatedRecords As Integer = 0
      Dim intDeletedRecords As Integer = 0

      Try
        While Await rdData.ReadAsync
          ' Update new record identifier after merge
          If Not rdData.IsDBNull(2) Then atRecords(CInt(rdData(2))).OrderID = CInt(rdData(0))

          ' The action name is compared case-insensitively.
          Select Case CStr(rdData(1)).ToLower
            Case "insert" : intNewRecords += 1
            Case "update" : intUpdatedRecords += 1
            Case "delete" : intDeletedRecords += 1
          End Select
        End While
      Finally
        rdData.Close()
      End Try

      Return New SmsOrder.Changes(intNewRecords, intUpdatedRecords, intDeletedRecords)
    End Using
  End Function


End Class
