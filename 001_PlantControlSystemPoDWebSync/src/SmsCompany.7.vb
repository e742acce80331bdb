Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Data

Imports System.Data.SqlClient


Partial Public Class SmsCompany
	Implements INotifyPropertyChanged

#Region " Public Constants "

#End Region

#Region " Protected Constants "

#End Region

#Region " Public Instance Properties "

	''' <summary>
	''' Key of the row. Insert never sends it, because the server returns it through OUTPUT; update
	''' and delete match rows on it.
	''' </summary>
	Public Property CompanyID As Integer
	Public Property SuburbID As Integer
	Public Property CompanyName As String
	Public Property CompanyAddress As String
	Public Property StateID As Integer
	Public Property CompanyPricingLevel As Short
	Public Property CompanyInactive As Boolean
	Public Property CompanyWebsite As String
	Public Property CompanyTruckRunNo As Integer
	Public Property CompanyDeliveryPriority As Integer
	Public Property CompanyTerminalNo As Long
	Public Property CompanyTypeID As Short
	Public Property CompanyCode As String
	Public Property CompanyPostalAddress As String
	''' <summary>
	''' The nullable properties from here on correspond to columns that may hold NULL. Non-nullable
	''' value properties always send a value, with 0 or False when unset.
	''' </summary>
	Public Property CompanyStatus As Short?
	Public Property CompanyEditDate As Date?
	Public Property CompanyRebate As Decimal?
	Public Property GroupID As Integer?
	Public Property CompanyCreditDays As String
	Public Property CompanyRequiresOrderNo As Boolean?
	Public Property CompanyEmailAddress As String
	Public Property CompanyFax As String
	Public Property CompanyTel As String
	Public Property CompanyCustomText3 As String
	Public Property CompanyCustomText2 As String
	Public Property CompanyCustomText1 As String
	Public Property CompanyCustomText5 As String
	Public Property CompanyCustomText4 As String
	Public Property CompanyStandingOrderNoDate As Date?
	Public Property CompanyStandingOrderNo As String
	Public Property CompanyNote As String
	Public Property CompanyIsSynch As Boolean?
	Public Property CompanyIsEnableCarton As Boolean?
	Public Property HQID As Integer?
	Public Property CompanyReferenceCode As String
	Public Property HooksOnLoan As Integer?
	Public Property CompanyDiscount As Decimal?
	Public Property CompanyOrderNote As String
	Public Property CompanySalesNote As String
	Public Property CompanyEntity As String
	Public Property CompanyPostcode As String
	Public Property CompanyContact As String
	Public Property CountryID As Guid?
	Public Property ExcludeExport As Boolean?
	Public Property CompanyNotifyBackOrder As Boolean?
	Public Property CompanyReqCtnPacking As Boolean?
	Public Property SiteID As Integer?
	Public Property CompanyModified As Date?
	Public Property CompanyEmailOnExport As Boolean?
	Public Property CompanyMargin As Decimal?
	Public Property CompanyExoAccNo As String
	Public Property CompanyConsumerKey As String
	Public Property CompanyConsumerSecret As String
	Public Property CompanyABN As String
	Public Property CompanyEnableBatchLot As Boolean?
	Public Property FreightCompanyID As Integer?
	Public Property VendorNo As String
	Public Property VendorName As String
	Public Property SalesForceAccountSFID As String
	Public Property SaleManager As String
	Public Property ExcludeEmailInvoice As Boolean?
	Public Property CompanyCurrencyCode As String
	Public Property IsDistributionCentre As Boolean?
	Public Property PaymentTermID As Integer?
	Public Property IncotermID As Integer?
	Public Property MinDeliveryDays As Integer?


#End Region

#Region " Shared Methods "

	''' <summary>
	''' Builds an empty table shaped like a Company row for bulk merges. Column names and CLR types
	''' follow the properties one for one, with CompanyID first. For nullable properties the column
	''' type is the underlying type, and a missing value is stored as DBNull.
	''' </summary>
	Private Shared Function CreateBulkMergeTable() As DataTable

		Dim dataTable As DataTable = new DataTable("Company")

		' Generate the id columns
		dataTable.Columns.Add("CompanyID", GetType(Integer))

		' Generate the data columns
		dataTable.Columns.Add("SuburbID", GetType(Integer))
		dataTable.Columns.Add("CompanyName", GetType(String))
		dataTable.Columns.Add("CompanyAddress", GetType(String))
		dataTable.Columns.Add("StateID", GetType(Integer))
		dataTable.Columns.Add("CompanyPricingLevel", GetType(Short))
		dataTable.Columns.Add("CompanyInactive", GetType(Boolean))
		dataTable.Columns.Add("CompanyWebsite", GetType(String))
		dataTable.Columns.Add("CompanyTruckRunNo", GetType(Integer))
		dataTable.Columns.Add("CompanyDeliveryPriority", GetType(Integer))
		dataTable.Columns.Add("CompanyTerminalNo", GetType(Long))
		dataTable.Columns.Add("CompanyTypeID", GetType(Short))
		dataTable.Columns.Add("CompanyCode", GetType(String))
		dataTable.Columns.Add("CompanyPostalAddress", GetType(String))
		dataTable.Columns.Add("CompanyStatus", GetType(Short))
		dataTable.Columns.Add("CompanyEditDate", GetType(Date))
		dataTable.Columns.Add("CompanyRebate", GetType(Decimal))
		dataTable.Columns.Add("GroupID", GetType(Integer))
		dataTable.Columns.Add("CompanyCreditDays", GetType(String))
		dataTable.Columns.Add("CompanyRequiresOrderNo", GetType(Boolean))
		dataTable.Columns.Add("CompanyEmailAddress", GetType(String))
		dataTable.Columns.Add("CompanyFax", GetType(String))
		dataTable.Columns.Add("CompanyTel", GetType(String))
		dataTable.Columns.Add("CompanyCustomText3", GetType(String))
		dataTable.Columns.Add("CompanyCustomText2", GetType(String))
		dataTable.Columns.Add("CompanyCustomText1", GetType(String))
		dataTable.Columns.Add("CompanyCustomText5", GetType(String))
		dataTable.Columns.Add("CompanyCustomText4", GetType(String))
		dataTable.Columns.Add("CompanyStandingOrderNoDate", GetType(Date))
		dataTable.Columns.Add("CompanyStandingOrderNo", GetType(String))
		dataTable.Columns.Add("CompanyNote", GetType(String))
		dataTable.Columns.Add("CompanyIsSynch", GetType(Boolean))
		dataTable.Columns.Add("CompanyIsEnableCarton", GetType(Boolean))
		dataTable.Columns.Add("HQID", GetType(Integer))
		dataTable.Columns.Add("CompanyReferenceCode", GetType(String))
		dataTable.Columns.Add("HooksOnLoan", GetType(Integer))
		dataTable.Columns.Add("CompanyDiscount", GetType(Decimal))
		dataTable.Columns.Add("CompanyOrderNote", GetType(String))
		dataTable.Columns.Add("CompanySalesNote", GetType(String))
		dataTable.Columns.Add("CompanyEntity", GetType(String))
		dataTable.Columns.Add("CompanyPostcode", GetType(String))
		dataTable.Columns.Add("CompanyContact", GetType(String))
		dataTable.Columns.Add("CountryID", GetType(Guid))
		dataTable.Columns.Add("ExcludeExport", GetType(Boolean))
		dataTable.Columns.Add("CompanyNotifyBackOrder", GetType(Boolean))
		dataTable.Columns.Add("CompanyReqCtnPacking", GetType(Boolean))
		dataTable.Columns.Add("SiteID", GetType(Integer))
		dataTable.Columns.Add("CompanyModified", GetType(Date))
		dataTable.Columns.Add("CompanyEmailOnExport", GetType(Boolean))
		dataTable.Columns.Add("CompanyMargin", GetType(Decimal))
		dataTable.Columns.Add("CompanyExoAccNo", GetType(String))
		dataTable.Columns.Add("CompanyConsumerKey", GetType(String))
		dataTable.Columns.Add("CompanyConsumerSecret", GetType(String))
		dataTable.Columns.Add("CompanyABN", GetType(String))
		dataTable.Columns.Add("CompanyEnableBatchLot", GetType(Boolean))
		dataTable.Columns.Add("FreightCompanyID", GetType(Integer))
		dataTable.Columns.Add("VendorNo", GetType(String))
		dataTable.Columns.Add("VendorName", GetType(String))
		dataTable.Columns.Add("SalesForceAccountSFID", GetType(String))
		dataTable.Columns.Add("SaleManager", GetType(String))
		dataTable.Columns.Add("ExcludeEmailInvoice", GetType(Boolean))
		dataTable.Columns.Add("CompanyCurrencyCode", GetType(String))
		dataTable.Columns.Add("IsDistributionCentre", GetType(Boolean))
		dataTable.Columns.Add("PaymentTermID", GetType(Integer))
		dataTable.Columns.Add("IncotermID", GetType(Integer))
		dataTable.Columns.Add("MinDeliveryDays", GetType(Integer))

		' Generate the extra modified field
		dataTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

		Return dataTable

	End Function

	''' <summary>
	''' Only the key is needed to identify rows for a bulk delete.
	''' </summary>
	Private Shared Function CreateBulkDeleteTable() As DataTable

		Dim dataTable As DataTable = new DataTable("Company")

		' Generate the id columns
		dataTable.Columns.Add("CompanyID", GetType(Integer))

		Return dataTable

	End Function


	''' <summary>
	'''	Executes the command and returns its scalar result.
	''' </summary>
	Protected Shared Function LoadFromScalar(ByVal scCommand As SqlClient.SqlCommand) As Object

			' ExecuteScalar returns the first column of the first row. It gives Nothing when there
			' are no rows and DBNull.Value when that column is NULL, so callers must handle both.
			Return scCommand.ExecuteScalar()

	End Function


	''' <summary>
	'''	Loads a SmsCompany record from the data reader.
	''' </summary>
	Protected Shared Function LoadFromCommand(ByVal scCommand As SqlClient.SqlCommand) As SmsCompany

			' Stays Nothing when the command returns no rows, and callers receive Nothing in that
			' case.
			Dim obj As SmsCompany = Nothing
			Using drdReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
				Try
					' Only the first row is read. Any further rows are left unread when the reader
					' closes.
					If drdReader.Read() Then

						obj = new SmsCompany(drdReader)
					End If
				Finally
					drdReader.Close()
				End Try
			End Using
			Return obj

	End Function


	''' <summary>
	'''	Loads a list of SmsCompany records from the data reader.
	''' </summary>
	Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlClient.SqlCommand) As List(Of SmsCompany)

			' An empty result gives an empty list, never Nothing.
			Dim lst As New List(Of SmsCompany)
			Using drdReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
				Try
					Do While drdReader.Read()

						lst.Add(new SmsCompany(drdReader))
					Loop
				Finally
					drdReader.Close()
				End Try
			End Using
			Return lst

	End Function


	''' <summary>
	'''	Creates a parameter for the command based on the field specified.
	''' </summary>
	Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter

			' Value is set after the type is fixed, so the given SqlDbType is kept rather than
			' inferred from the value. A Nothing value is not sent as NULL; pass DBNull.Value for
			' that.
			Return New SqlParameter(strName, sdtType) With {.Value = objValue}

	End Function


	''' <summary>
	''' Creates an SqlCommand object that can be used
	'''	to execute a count based on the specified
	'''	where clause and parameters.
	''' </summary>
	Protected Shared Function CreateCount(ByVal astrWhere() As String, ByVal aspParams As SqlParameter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

			Dim strCommand As String

			strCommand = "SELECT COUNT(*)" & vbCrLf & _
				"FROM [Company]"

			' Nothing or an empty array leaves the count unfiltered, giving the number of all
			' Company rows.
			If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

				' Each fragment is wrapped in its own parentheses and the fragments are joined
				' with AND. This keeps an OR inside one fragment from widening the whole filter.
				' For example, {"[StateID] = @s", "[CompanyInactive] = 0 OR [HQID] IS NULL"} gives
				' WHERE ([StateID] = @s) AND ([CompanyInactive] = 0 OR [HQID] IS NULL). Fragments
				' go into the text exactly as written, and values reach the server only through
				' aspParams.
				strCommand &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
			End If

			Dim scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT

			If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then

				' A SqlParameter can belong to only one command's collection at a time. Passing
				' the same parameter objects to a second command throws ArgumentException.
				scCommand.Parameters.AddRange(aspParams)

			End If

			Return scCommand

	End Function


	''' <summary>
	''' Creates an SqlCommand object that can be used
	'''	to execute a select based on the specified
	'''	where clause, sort order and parameters.
	''' </summary>
	Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams As SqlParameter(), ByVal astrSort() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

			' A limit of -1 means no TOP clause, so all matching rows are returned.
			Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

	End Function


	''' <summary>
	''' Creates an SqlCommand object that can be used
	'''	to execute a select based on the specified
	'''	where clause, sort order, row limit and parameters.
	''' </summary>
	Protected Shared Function CreateSelect(
				ByVal astrWhere() As String,
				ByVal aspParams As SqlParameter(),
				ByVal astrSort() As String,
				ByVal intLimit As Integer,
				ByVal scConnection As SqlConnection,
				ByVal stTransaction As SqlTransaction
			) As SqlCommand

			Dim strCommand As String

			' Any negative limit omits TOP. Zero gives TOP (0), which returns no rows. A limit of
			' 10 gives "SELECT TOP (10) [CompanyID], ...".
			If intLimit < 0 Then

				strCommand = "SELECT "
			Else

				strCommand = "SELECT TOP (" & intLimit & ") "
			End If

			' The column list names every property of the class. A column added here needs a
			' matching property and matching entries in the insert, the update and the bulk merge
			' table.
			strCommand &= "[CompanyID], [SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [CompanyNote], [CompanyIsSynch], [CompanyIsEnableCarton], [HQID], [CompanyReferenceCode], [HooksOnLoan], [CompanyDiscount], [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [SiteID], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [VendorNo], [VendorName], [SalesForceAccountSFID], [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID], [IncotermID], [MinDeliveryDays]" & vbCrLf &
				"FROM [Company]"

			If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

				' The same parenthesised AND joining as in CreateCount, so a fragment list gives
				' identical filtering for counts and selects.
				strCommand &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
			End If

			' Without a sort, the rows chosen by TOP and their order are not defined by SQL
			' Server.
			If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then

				strCommand &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
			End If

			Dim scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT

			If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then

				scCommand.Parameters.AddRange(aspParams)
			End If

			Return scCommand

	End Function


	''' <summary>
	''' Creates an SqlCommand object that can be used
	'''	to insert a new SmsCompany record.
	''' </summary>
	Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

			Dim strCommand As String
			' The table variable lets the insert return the new key even if [Company] has enabled
			' triggers. A bare OUTPUT clause is rejected on such a table, while OUTPUT ... INTO is
			' allowed. The final SELECT yields one row with one column, so ExecuteScalar on this
			' command gives the new CompanyID.
			strCommand = "DECLARE @Output TABLE([CompanyID] INT);" & vbCrLf &
				"INSERT INTO [Company] ([SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [CompanyNote], [CompanyIsSynch], [CompanyIsEnableCarton], [HQID], [CompanyReferenceCode], [HooksOnLoan], [CompanyDiscount], [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [SiteID], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [VendorNo], [VendorName], [SalesForceAccountSFID], [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID], [IncotermID], [MinDeliveryDays])" & vbCrLf &
				"OUTPUT INSERTED.[CompanyID] INTO @Output" & vbCrLf &
				"VALUES (@SuburbID, @CompanyName, @CompanyAddress, @StateID, @CompanyPricingLevel, @CompanyInactive, @CompanyWebsite, @CompanyTruckRunNo, @CompanyDeliveryPriority, @CompanyTerminalNo, @CompanyTypeID, @CompanyCode, @CompanyPostalAddress, @CompanyStatus, @CompanyEditDate, @CompanyRebate, @GroupID, @CompanyCreditDays, @CompanyRequiresOrderNo, @CompanyEmailAddress, @CompanyFax, @CompanyTel, @CompanyCustomText3, @CompanyCustomText2, @CompanyCustomText1, @CompanyCustomText5, @CompanyCustomText4, @CompanyStandingOrderNoDate, @CompanyStandingOrderNo, @CompanyNote, @CompanyIsSynch, @CompanyIsEnableCarton, @HQID, @CompanyReferenceCode, @HooksOnLoan, @CompanyDiscount, @CompanyOrderNote, @CompanySalesNote, @CompanyEntity, @CompanyPostcode, @CompanyContact, @CountryID, @ExcludeExport, @CompanyNotifyBackOrder, @CompanyReqCtnPacking, @SiteID, @CompanyModified, @CompanyEmailOnExport, @CompanyMargin, @CompanyExoAccNo, @CompanyConsumerKey, @CompanyConsumerSecret, @CompanyABN, @CompanyEnableBatchLot, @FreightCompanyID, @VendorNo, @VendorName, @SalesForceAccountSFID, @SaleManager, @ExcludeEmailInvoice, @CompanyCurrencyCode, @IsDistributionCentre, @PaymentTermID, @IncotermID, @MinDeliveryDays);" & vbCrLf &
				"SELECT * FROM @Output"

			' Parameters are created without values. The caller must set every Value before
			' executing, with DBNull.Value for SQL NULL, since a parameter whose Value is Nothing
			' is not sent at all. SqlClient binds by name, so each name must match the @ name in
			' the text exactly; the order of Add calls does not matter.
			Dim scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			scCommand.Parameters.Add("@SuburbID", SqlDbType.Int)
			' No Size is given for VarChar and NVarChar parameters, so SqlClient takes the size
			' from each value at execution time.
			scCommand.Parameters.Add("@CompanyName", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyAddress", SqlDbType.VarChar)
			scCommand.Parameters.Add("@StateID", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyPricingLevel", SqlDbType.SmallInt)
			scCommand.Parameters.Add("@CompanyInactive", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyWebsite", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyTruckRunNo", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyDeliveryPriority", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyTerminalNo", SqlDbType.BigInt)
			scCommand.Parameters.Add("@CompanyTypeID", SqlDbType.SmallInt)
			scCommand.Parameters.Add("@CompanyCode", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyPostalAddress", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyStatus", SqlDbType.SmallInt)
			' SqlDbType.DateTime cannot hold Date.MinValue. An unset date must be sent as
			' DBNull.Value, not as a default Date.
			scCommand.Parameters.Add("@CompanyEditDate", SqlDbType.DateTime)
			' SmallMoney holds only -214,748.3648 to 214,748.3647 with four decimals. A
			' CompanyRebate or CompanyDiscount outside that range fails at execution.
			scCommand.Parameters.Add("@CompanyRebate", SqlDbType.SmallMoney)
			scCommand.Parameters.Add("@GroupID", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyCreditDays", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyRequiresOrderNo", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyEmailAddress", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyFax", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyTel", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText3", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText2", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText1", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText5", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText4", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime)
			scCommand.Parameters.Add("@CompanyStandingOrderNo", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyNote", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyIsSynch", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyIsEnableCarton", SqlDbType.Bit)
			scCommand.Parameters.Add("@HQID", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyReferenceCode", SqlDbType.VarChar)
			scCommand.Parameters.Add("@HooksOnLoan", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyDiscount", SqlDbType.SmallMoney)
			scCommand.Parameters.Add("@CompanyOrderNote", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanySalesNote", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyEntity", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyPostcode", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyContact", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CountryID", SqlDbType.UniqueIdentifier)
			scCommand.Parameters.Add("@ExcludeExport", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyNotifyBackOrder", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyReqCtnPacking", SqlDbType.Bit)
			scCommand.Parameters.Add("@SiteID", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyModified", SqlDbType.DateTime)
			scCommand.Parameters.Add("@CompanyEmailOnExport", SqlDbType.Bit)
			' Decimal has no precision or scale here, so both are taken from the value being sent.
			scCommand.Parameters.Add("@CompanyMargin", SqlDbType.Decimal)
			scCommand.Parameters.Add("@CompanyExoAccNo", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CompanyConsumerKey", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CompanyConsumerSecret", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CompanyABN", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CompanyEnableBatchLot", SqlDbType.Bit)
			scCommand.Parameters.Add("@FreightCompanyID", SqlDbType.Int)
			scCommand.Parameters.Add("@VendorNo", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@VendorName", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@SalesForceAccountSFID", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@SaleManager", SqlDbType.VarChar)
			scCommand.Parameters.Add("@ExcludeEmailInvoice", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyCurrencyCode", SqlDbType.VarChar)
			scCommand.Parameters.Add("@IsDistributionCentre", SqlDbType.Bit)
			scCommand.Parameters.Add("@PaymentTermID", SqlDbType.Int)
			scCommand.Parameters.Add("@IncotermID", SqlDbType.Int)
			scCommand.Parameters.Add("@MinDeliveryDays", SqlDbType.Int)

			Return scCommand

	End Function


	''' <summary>
	''' Creates an SqlCommand object that can be used
	'''	to update this SmsCompany record.
	''' </summary>
	Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

			Dim strCommand As String
			' Every column is overwritten from its parameter, so a field left unset on the object
			' writes NULL or its default over the stored value. If no row has @CompanyID, the
			' statement affects zero rows and raises no error.
			strCommand = "UPDATE [Company]" & vbCrLf &
				"SET [SuburbID] = @SuburbID, [CompanyName] = @CompanyName, [CompanyAddress] = @CompanyAddress, [StateID] = @StateID, [CompanyPricingLevel] = @CompanyPricingLevel, [CompanyInactive] = @CompanyInactive, [CompanyWebsite] = @CompanyWebsite, [CompanyTruckRunNo] = @CompanyTruckRunNo, [CompanyDeliveryPriority] = @CompanyDeliveryPriority, [CompanyTerminalNo] = @CompanyTerminalNo, [CompanyTypeID] = @CompanyTypeID, [CompanyCode] = @CompanyCode, [CompanyPostalAddress] = @CompanyPostalAddress, [CompanyStatus] = @CompanyStatus, [CompanyEditDate] = @CompanyEditDate, [CompanyRebate] = @CompanyRebate, [GroupID] = @GroupID, [CompanyCreditDays] = @CompanyCreditDays, [CompanyRequiresOrderNo] = @CompanyRequiresOrderNo, [CompanyEmailAddress] = @CompanyEmailAddress, [CompanyFax] = @CompanyFax, [CompanyTel] = @CompanyTel, [CompanyCustomText3] = @CompanyCustomText3, [CompanyCustomText2] = @CompanyCustomText2, [CompanyCustomText1] = @CompanyCustomText1, [CompanyCustomText5] = @CompanyCustomText5, [CompanyCustomText4] = @CompanyCustomText4, [CompanyStandingOrderNoDate] = @CompanyStandingOrderNoDate, [CompanyStandingOrderNo] = @CompanyStandingOrderNo, [CompanyNote] = @CompanyNote, [CompanyIsSynch] = @CompanyIsSynch, [CompanyIsEnableCarton] = @CompanyIsEnableCarton, [HQID] = @HQID, [CompanyReferenceCode] = @CompanyReferenceCode, [HooksOnLoan] = @HooksOnLoan, [CompanyDiscount] = @CompanyDiscount, [CompanyOrderNote] = @CompanyOrderNote, [CompanySalesNote] = @CompanySalesNote, [CompanyEntity] = @CompanyEntity, [CompanyPostcode] = @CompanyPostcode, [CompanyContact] = @CompanyContact, [CountryID] = @CountryID, [ExcludeExport] = @ExcludeExport, [CompanyNotifyBackOrder] = @CompanyNotifyBackOrder, [CompanyReqCtnPacking] = @CompanyReqCtnPacking, [SiteID] = @SiteID, [CompanyModified] = @CompanyModified, [CompanyEmailOnExport] = @CompanyEmailOnExport, [CompanyMargin] = @CompanyMargin, [CompanyExoAccNo] = @CompanyExoAccNo, [CompanyConsumerKey] = @CompanyConsumerKey, [CompanyConsumerSecret] = @CompanyConsumerSecret, [CompanyABN] = @CompanyABN, [CompanyEnableBatchLot] = @CompanyEnableBatchLot, [FreightCompanyID] = @FreightCompanyID, [VendorNo] = @VendorNo, [VendorName] = @VendorName, [SalesForceAccountSFID] = @SalesForceAccountSFID, [SaleManager] = @SaleManager, [ExcludeEmailInvoice] = @ExcludeEmailInvoice, [CompanyCurrencyCode] = @CompanyCurrencyCode, [IsDistributionCentre] = @IsDistributionCentre, [PaymentTermID] = @PaymentTermID, [IncotermID] = @IncotermID, [MinDeliveryDays] = @MinDeliveryDays" & vbCrLf &
				"WHERE ([CompanyID] = @CompanyID)"

			Dim scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			' @CompanyID is used only in the WHERE clause and is not in the SET list, so the key
			' itself is never changed by this command.
			scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)
			scCommand.Parameters.Add("@SuburbID", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyName", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyAddress", SqlDbType.VarChar)
			scCommand.Parameters.Add("@StateID", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyPricingLevel", SqlDbType.SmallInt)
			scCommand.Parameters.Add("@CompanyInactive", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyWebsite", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyTruckRunNo", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyDeliveryPriority", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyTerminalNo", SqlDbType.BigInt)
			scCommand.Parameters.Add("@CompanyTypeID", SqlDbType.SmallInt)
			scCommand.Parameters.Add("@CompanyCode", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyPostalAddress", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyStatus", SqlDbType.SmallInt)
			scCommand.Parameters.Add("@CompanyEditDate", SqlDbType.DateTime)
			scCommand.Parameters.Add("@CompanyRebate", SqlDbType.SmallMoney)
			scCommand.Parameters.Add("@GroupID", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyCreditDays", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyRequiresOrderNo", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyEmailAddress", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyFax", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyTel", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText3", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText2", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText1", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText5", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyCustomText4", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime)
			scCommand.Parameters.Add("@CompanyStandingOrderNo", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyNote", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyIsSynch", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyIsEnableCarton", SqlDbType.Bit)
			scCommand.Parameters.Add("@HQID", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyReferenceCode", SqlDbType.VarChar)
			scCommand.Parameters.Add("@HooksOnLoan", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyDiscount", SqlDbType.SmallMoney)
			scCommand.Parameters.Add("@CompanyOrderNote", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanySalesNote", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyEntity", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyPostcode", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CompanyContact", SqlDbType.VarChar)
			scCommand.Parameters.Add("@CountryID", SqlDbType.UniqueIdentifier)
			scCommand.Parameters.Add("@ExcludeExport", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyNotifyBackOrder", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyReqCtnPacking", SqlDbType.Bit)
			scCommand.Parameters.Add("@SiteID", SqlDbType.Int)
			scCommand.Parameters.Add("@CompanyModified", SqlDbType.DateTime)
			scCommand.Parameters.Add("@CompanyEmailOnExport", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyMargin", SqlDbType.Decimal)
			scCommand.Parameters.Add("@CompanyExoAccNo", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CompanyConsumerKey", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CompanyConsumerSecret", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CompanyABN", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@CompanyEnableBatchLot", SqlDbType.Bit)
			scCommand.Parameters.Add("@FreightCompanyID", SqlDbType.Int)
			scCommand.Parameters.Add("@VendorNo", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@VendorName", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@SalesForceAccountSFID", SqlDbType.NVarChar)
			scCommand.Parameters.Add("@SaleManager", SqlDbType.VarChar)
			scCommand.Parameters.Add("@ExcludeEmailInvoice", SqlDbType.Bit)
			scCommand.Parameters.Add("@CompanyCurrencyCode", SqlDbType.VarChar)
			scCommand.Parameters.Add("@IsDistributionCentre", SqlDbType.Bit)
			scCommand.Parameters.Add("@PaymentTermID", SqlDbType.Int)
			scCommand.Parameters.Add("@IncotermID", SqlDbType.Int)
			scCommand.Parameters.Add("@MinDeliveryDays", SqlDbType.Int)

			Return scCommand

	End Function


	''' <summary>
	''' Creates an SqlCommand object that can be used
	'''	to delete this SmsCompany record.
	''' </summary>
	Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

			Dim strCommand As String
			' Removes at most the one row whose key equals @CompanyID. A missing key affects zero
			' rows without error.
			strCommand = "DELETE FROM [Company]" & vbCrLf &
				"WHERE [CompanyID] = @CompanyID"

			Dim scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)

			Return scCommand

	End Function

#End Region

End Class
