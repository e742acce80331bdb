Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class SmsCompany
  Implements INotifyPropertyChanged


#Region " Bulk Update "

  Private Shared Async Function BulkDeleteAsync(atRecords() As SmsCompany, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

    ' The temp table is created outside the Try, so the Finally below only drops a table that
    ' exists. Only one #Source can exist on this connection at a time.
    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction) 'create temp table

    Dim intReturn As Integer

    Try

      Using ttTable As DataTable = CreateBulkDeleteTable()

        For Each tRecord As SmsCompany In atRecords 'populate temp table
          Dim rwRow As DataRow = ttTable.NewRow

          tRecord.SetRowDelete(rwRow)
          ttTable.Rows.Add(rwRow)

        Next

        ' Bulk copy must join the caller's transaction; otherwise it cannot run on a connection
        ' that has a pending transaction.
        Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          bcCopy.DestinationTableName = "#Source"

          ' Columns are mapped by name rather than position, so the order of columns in the
          ' DataTable does not have to match #Source.
          For Each objColumn As DataColumn In ttTable.Columns
            bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(objColumn.ColumnName, objColumn.ColumnName))
          Next

          bcCopy.WriteToServer(ttTable)

        End Using

      End Using

      ' The delete runs only after every row is in #Source. It returns the rows affected in the
      ' target table.
      Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction) 'execute command

        intReturn = Await scDelete.ExecuteNonQueryAsync()

      End Using

    Finally
      ' This runs whether the copy or the delete succeeded or threw, so a failed batch does not
      ' leave #Source behind for the next create.
      DropSourceTempTable(scConnection, stTransaction) 'drop temp table
    End Try

    Return intReturn

  End Function

#End Region

#Region " Bulk Merge "

  Private Shared Async Function ProcessMergeAsync(atRecords() As SmsCompany, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer

    ' Result columns are read by position: 0 is the target CompanyID, 1 is the action, and 2 is
    ' the record index.
    Using drResults As SqlDataReader = Await scMerge.ExecuteReaderAsync()

      Try

        While Await drResults.ReadAsync()

          ' The record index comes from __RecordIndex__, which numbers rows in upload order from
          ' 0. With three records, rows 0, 1 and 2 write their IDs back to atRecords(0), (1) and
          ' (2). Rows with a null index change no record.
          If Not drResults.IsDBNull(2) Then atRecords(CInt(drResults(2))).CompanyID = CInt(drResults(0))

          ' The action is matched in lower case. Any other value is not counted.
          Select Case CStr(drResults(1)).ToLower

            Case "insert"

              intInserted += 1

            Case "update"

              intUpdated += 1

            Case "delete"

              intDeleted += 1

            Case Else

              'Do nothing

          End Select

        End While

      Finally
        drResults.Close()
      End Try

    End Using

    ' Counts are passed in the order inserted, updated, deleted.
    Return New Changes(intInserted, intUpdated, intDeleted)

  End Function

  Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As SmsCompany, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Using ttTable As DataTable = CreateBulkMergeTable()

      ' Rows are added in array order, so the identity values match the array positions.
      For Each tRecord As SmsCompany In atRecords 'populate temp table
        Dim rwRow As DataRow = ttTable.NewRow

        tRecord.SetRowMerge(rwRow)
        ttTable.Rows.Add(rwRow)

      Next

      Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
        bcCopy.DestinationTableName = "#Source"

        For Each objColumn As DataColumn In ttTable.Columns
          bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(objColumn.ColumnName, objColumn.ColumnName))
        Next

        Await bcCopy.WriteToServerAsync(ttTable)

      End Using

    End Using

  End Function

#End Region

#Region " Bulk Temp "

  ''' <summary>
  ''' The merge and delete paths share the #Source name. A second create before the drop fails.
  ''' </summary>
  Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Dim strCreate As String

    strCreate = "CREATE TABLE [#Source] (" &
                "[CompanyID] INT, " &
                "[SuburbID] INT, " &
                "[CompanyName] VARCHAR(MAX), " &
                "[CompanyAddress] VARCHAR(MAX), " &
                "[StateID] INT, " &
                "[CompanyPricingLevel] SMALLINT, " &
                "[CompanyInactive] BIT, " &
                "[CompanyWebsite] VARCHAR(MAX), " &
                "[CompanyTruckRunNo] INT, " &
                "[CompanyDeliveryPriority] INT, " &
                "[CompanyTerminalNo] BIGINT, " &
                "[CompanyTypeID] SMALLINT, " &
                "[CompanyCode] VARCHAR(MAX), " &
                "[CompanyPostalAddress] VARCHAR(MAX), " &
                "[CompanyStatus] SMALLINT, " &
                "[CompanyEditDate] DATETIME, " &
                "[CompanyRebate] SMALLMONEY, " &
                "[GroupID] INT, " &
                "[CompanyCreditDays] VARCHAR(MAX), " &
                "[CompanyRequiresOrderNo] BIT, " &
                "[CompanyEmailAddress] VARCHAR(MAX), " &
                "[CompanyFax] VARCHAR(MAX), " &
                "[CompanyTel] VARCHAR(MAX), " &
                "[CompanyCustomText3] VARCHAR(MAX), " &
                "[CompanyCustomText2] VARCHAR(MAX), " &
                "[CompanyCustomText1] VARCHAR(MAX), " &
                "[CompanyCustomText5] VARCHAR(MAX), " &
                "[CompanyCustomText4] VARCHAR(MAX), " &
                "[CompanyStandingOrderNoDate] DATETIME, " &
                "[CompanyStandingOrderNo] VARCHAR(MAX), " &
                "[CompanyNote] VARCHAR(MAX), " &
                "[CompanyIsSynch] BIT, " &
                "[CompanyIsEnableCarton] BIT, " &
                "[HQID] INT, " &
                "[CompanyReferenceCode] VARCHAR(MAX), " &
                "[HooksOnLoan] INT, " &
                "[CompanyDiscount] SMALLMONEY, " &
                "[CompanyOrderNote] VARCHAR(MAX), " &
                "[CompanySalesNote] VARCHAR(MAX), " &
                "[CompanyEntity] VARCHAR(MAX), " &
                "[CompanyPostcode] VARCHAR(MAX), " &
                "[CompanyContact] VARCHAR(MAX), " &
                "[CountryID] UNIQUEIDENTIFIER, " &
                "[ExcludeExport] BIT, " &
                "[CompanyNotifyBackOrder] BIT, " &
                "[CompanyReqCtnPacking] BIT, " &
                "[SiteID] INT, " &
                "[CompanyModified] DATETIME, " &
                "[CompanyEmailOnExport] BIT, " &
                "[CompanyMargin] DECIMAL(29,9), " &
                "[CompanyExoAccNo] NVARCHAR(MAX), " &
                "[CompanyConsumerKey] NVARCHAR(MAX), " &
                "[CompanyConsumerSecret] NVARCHAR(MAX), " &
                "[CompanyABN] NVARCHAR(MAX), " &
                "[CompanyEnableBatchLot] BIT, " &
                "[FreightCompanyID] INT, " &
                "[VendorNo] NVARCHAR(MAX), " &
                "[VendorName] NVARCHAR(MAX), " &
                "[SalesForceAccountSFID] NVARCHAR(MAX), " &
                "[SaleManager] VARCHAR(MAX), " &
                "[ExcludeEmailInvoice] BIT, " &
                "[CompanyCurrencyCode] VARCHAR(MAX), " &
                "[IsDistributionCentre] BIT, " &
                "[PaymentTermID] INT, " &
                "[IncotermID] INT, " &
                "[MinDeliveryDays] INT, " &
                "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                "[__MODIFIED__] BIT NOT NULL)"

    Using scCommand As New SqlCommand(strCreate, scConnection, stTransaction)
      ' Each command must be given the open transaction; otherwise ADO.NET rejects it on this
      ' connection.
      scCommand.CommandTimeout = SQLTIMEOUT

      Await scCommand.ExecuteNonQueryAsync()

    End Using

  End Function

  Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Dim strCreate As String

    strCreate = "CREATE TABLE [#Source] (" &
                "[CompanyID] INT)"

    Using scCommand As New SqlCommand(strCreate, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT

      Await scCommand.ExecuteNonQueryAsync()

    End Using

  End Function

  Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Dim strDrop As String

    strDrop = "DROP TABLE [#Source]"

    Using scCommand As New SqlCommand(strDrop, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT

      Await scCommand.ExecuteNonQueryAsync()

    End Using

  End Function

#End Region

End Class
