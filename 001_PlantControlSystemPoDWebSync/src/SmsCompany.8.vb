Imports System.ComponentModel
Imports Newtonsoft.Json.Linq

Partial Public Class SmsCompany
	Implements INotifyPropertyChanged


	Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		' A plain "=" never matches NULL, so the ON clause also pairs rows where both CompanyIDs
		' are NULL. Any change to the key test must keep the same rule in CreateBulkDelete, or
		' merge and delete will disagree about which rows match.
		Dim strSql As String = "DECLARE @Output TABLE([CompanyID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & "MERGE INTO [Company] AS d" & vbNewLine & "USING [#Source] AS s" & vbNewLine & "ON (((d.[CompanyID] IS NOT NULL AND s.[CompanyID] IS NOT NULL AND d.[CompanyID] = s.[CompanyID]) OR (d.[CompanyID] IS NULL AND s.[CompanyID] IS NULL)))" & vbNewLine
		If Not (astrPartitionFields Is Nothing) AndAlso astrPartitionFields.Length > 0 Then
			' Partition fields narrow the match, so only rows with equal CompanyID and equal
			' partition values count as matched. For example, {"SiteID"} adds "AND (d.[SiteID] =
			' s.[SiteID])".
			strSql &= "AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
		End If
		If blnInsert Then
			' CompanyID is left out of the insert list. The id the new row ends up with is the one
			' OUTPUT INSERTED reports.
			strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
			strSql &= "    THEN INSERT ([SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [CompanyNote], [CompanyIsSynch], [CompanyIsEnableCarton], [HQID], [CompanyReferenceCode], [HooksOnLoan], [CompanyDiscount], [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [SiteID], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [VendorNo], [VendorName], [SalesForceAccountSFID], [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID], [IncotermID], [MinDeliveryDays])" & vbNewLine
			strSql &= "    VALUES (s.[SuburbID], s.[CompanyName], s.[CompanyAddress], s.[StateID], s.[CompanyPricingLevel], s.[CompanyInactive], s.[CompanyWebsite], s.[CompanyTruckRunNo], s.[CompanyDeliveryPriority], s.[CompanyTerminalNo], s.[CompanyTypeID], s.[CompanyCode], s.[CompanyPostalAddress], s.[CompanyStatus], s.[CompanyEditDate], s.[CompanyRebate], s.[GroupID], s.[CompanyCreditDays], s.[CompanyRequiresOrderNo], s.[CompanyEmailAddress], s.[CompanyFax], s.[CompanyTel], s.[CompanyCustomText3], s.[CompanyCustomText2], s.[CompanyCustomText1], s.[CompanyCustomText5], s.[CompanyCustomText4], s.[CompanyStandingOrderNoDate], s.[CompanyStandingOrderNo], s.[CompanyNote], s.[CompanyIsSynch], s.[CompanyIsEnableCarton], s.[HQID], s.[CompanyReferenceCode], s.[HooksOnLoan], s.[CompanyDiscount], s.[CompanyOrderNote], s.[CompanySalesNote], s.[CompanyEntity], s.[CompanyPostcode], s.[CompanyContact], s.[CountryID], s.[ExcludeExport], s.[CompanyNotifyBackOrder], s.[CompanyReqCtnPacking], s.[SiteID], s.[CompanyModified], s.[CompanyEmailOnExport], s.[CompanyMargin], s.[CompanyExoAccNo], s.[CompanyConsumerKey], s.[CompanyConsumerSecret], s.[CompanyABN], s.[CompanyEnableBatchLot], s.[FreightCompanyID], s.[VendorNo], s.[VendorName], s.[SalesForceAccountSFID], s.[SaleManager], s.[ExcludeEmailInvoice], s.[CompanyCurrencyCode], s.[IsDistributionCentre], s.[PaymentTermID], s.[IncotermID], s.[MinDeliveryDays])" & vbNewLine
		End If
		If blnDelete Then
			If Not (astrPartitionFields Is Nothing) AndAlso astrPartitionFields.Length > 0 Then
				' With partition fields set, rows outside the partition are never deleted. The
				' command then needs one parameter per partition field, named "@" plus the field
				' name exactly as passed, since the name is not escaped here.
				strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
			Else
				strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If
			strSql &= "    THEN DELETE" & vbNewLine
		End If
		If blnUpdate Then
			' Only matched rows whose staged __MODIFIED__ flag is 1 are updated, and the rest are
			' left untouched. #Source must carry this column whenever blnUpdate is true.
			strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
			' This SET list must name the same columns as the INSERT list above and the fields in
			' Ordinals. Adding a column means touching all three.
			strSql &= "    THEN UPDATE SET d.[SuburbID] = s.[SuburbID], d.[CompanyName] = s.[CompanyName], d.[CompanyAddress] = s.[CompanyAddress], d.[StateID] = s.[StateID], d.[CompanyPricingLevel] = s.[CompanyPricingLevel], d.[CompanyInactive] = s.[CompanyInactive], d.[CompanyWebsite] = s.[CompanyWebsite], d.[CompanyTruckRunNo] = s.[CompanyTruckRunNo], d.[CompanyDeliveryPriority] = s.[CompanyDeliveryPriority], d.[CompanyTerminalNo] = s.[CompanyTerminalNo], d.[CompanyTypeID] = s.[CompanyTypeID], d.[CompanyCode] = s.[CompanyCode], d.[CompanyPostalAddress] = s.[CompanyPostalAddress], d.[CompanyStatus] = s.[CompanyStatus], d.[CompanyEditDate] = s.[CompanyEditDate], d.[CompanyRebate] = s.[CompanyRebate], d.[GroupID] = s.[GroupID], d.[CompanyCreditDays] = s.[CompanyCreditDays], d.[CompanyRequiresOrderNo] = s.[CompanyRequiresOrderNo], d.[CompanyEmailAddress] = s.[CompanyEmailAddress], d.[CompanyFax] = s.[CompanyFax], d.[CompanyTel] = s.[CompanyTel], d.[CompanyCustomText3] = s.[CompanyCustomText3], d.[CompanyCustomText2] = s.[CompanyCustomText2], d.[CompanyCustomText1] = s.[CompanyCustomText1], d.[CompanyCustomText5] = s.[CompanyCustomText5], d.[CompanyCustomText4] = s.[CompanyCustomText4], d.[CompanyStandingOrderNoDate] = s.[CompanyStandingOrderNoDate], d.[CompanyStandingOrderNo] = s.[CompanyStandingOrderNo], d.[CompanyNote] = s.[CompanyNote], d.[CompanyIsSynch] = s.[CompanyIsSynch], d.[CompanyIsEnableCarton] = s.[CompanyIsEnableCarton], d.[HQID] = s.[HQID], d.[CompanyReferenceCode] = s.[CompanyReferenceCode], d.[HooksOnLoan] = s.[HooksOnLoan], d.[CompanyDiscount] = s.[CompanyDiscount], d.[CompanyOrderNote] = s.[CompanyOrderNote], d.[CompanySalesNote] = s.[CompanySalesNote], d.[CompanyEntity] = s.[CompanyEntity], d.[CompanyPostcode] = s.[CompanyPostcode], d.[CompanyContact] = s.[CompanyContact], d.[CountryID] = s.[CountryID], d.[ExcludeExport] = s.[ExcludeExport], d.[CompanyNotifyBackOrder] = s.[CompanyNotifyBackOrder], d.[CompanyReqCtnPacking] = s.[CompanyReqCtnPacking], d.[SiteID] = s.[SiteID], d.[CompanyModified] = s.[CompanyModified], d.[CompanyEmailOnExport] = s.[CompanyEmailOnExport], d.[CompanyMargin] = s.[CompanyMargin], d.[CompanyExoAccNo] = s.[CompanyExoAccNo], d.[CompanyConsumerKey] = s.[CompanyConsumerKey], d.[CompanyConsumerSecret] = s.[CompanyConsumerSecret], d.[CompanyABN] = s.[CompanyABN], d.[CompanyEnableBatchLot] = s.[CompanyEnableBatchLot], d.[FreightCompanyID] = s.[FreightCompanyID], d.[VendorNo] = s.[VendorNo], d.[VendorName] = s.[VendorName], d.[SalesForceAccountSFID] = s.[SalesForceAccountSFID], d.[SaleManager] = s.[SaleManager], d.[ExcludeEmailInvoice] = s.[ExcludeEmailInvoice], d.[CompanyCurrencyCode] = s.[CompanyCurrencyCode], d.[IsDistributionCentre] = s.[IsDistributionCentre], d.[PaymentTermID] = s.[PaymentTermID], d.[IncotermID] = s.[IncotermID], d.[MinDeliveryDays] = s.[MinDeliveryDays]" & vbNewLine
		End If
		' OUTPUT writes one row per affected target row. For a deleted row, INSERTED.[CompanyID]
		' and s.[__RecordIndex__] come back NULL because there is no inserted row and no source
		' row. For inserts and updates, __RecordIndex__ ties the new or kept id back to the staged
		' row, so #Source must carry that column.
		strSql &= "OUTPUT INSERTED.[CompanyID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
		strSql &= "SELECT * FROM @Output"
		Return New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	Private Shared Function CreateBulkDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		' Deletes every Company row whose CompanyID matches a staged row, with the same
		' NULL-equals-NULL rule as the merge. It applies no partition filter.
		Dim strSql As String = "DELETE d" & vbNewLine & "FROM [Company] d" & vbNewLine & "INNER JOIN [#Source] s ON (((d.[CompanyID] IS NOT NULL AND s.[CompanyID] IS NOT NULL AND d.[CompanyID] = s.[CompanyID]) OR (d.[CompanyID] IS NULL AND s.[CompanyID] IS NULL)))"
		Return New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	Private Shared Function EscapeSqlName(strName As String) As String
		' Wraps a name in brackets and doubles any closing bracket, so "a]b" becomes "[a]]b]".
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

	''' <summary>
	''' Holds the reader column position of each Company field. A field the reader does not return
	''' gets -1.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldCompanyID As Integer
		Public FieldSuburbID As Integer
		Public FieldCompanyName As Integer
		Public FieldCompanyAddress As Integer
		Public FieldStateID As Integer
		Public FieldCompanyPricingLevel As Integer
		Public FieldCompanyInactive As Integer
		Public FieldCompanyWebsite As Integer
		Public FieldCompanyTruckRunNo As Integer
		Public FieldCompanyDeliveryPriority As Integer
		Public FieldCompanyTerminalNo As Integer
		Public FieldCompanyTypeID As Integer
		Public FieldCompanyCode As Integer
		Public FieldCompanyPostalAddress As Integer
		Public FieldCompanyStatus As Integer
		Public FieldCompanyEditDate As Integer
		Public FieldCompanyRebate As Integer
		Public FieldGroupID As Integer
		Public FieldCompanyCreditDays As Integer
		Public FieldCompanyRequiresOrderNo As Integer
		Public FieldCompanyEmailAddress As Integer
		Public FieldCompanyFax As Integer
		Public FieldCompanyTel As Integer
		Public FieldCompanyCustomText3 As Integer
		Public FieldCompanyCustomText2 As Integer
		Public FieldCompanyCustomText1 As Integer
		Public FieldCompanyCustomText5 As Integer
		Public FieldCompanyCustomText4 As Integer
		Public FieldCompanyStandingOrderNoDate As Integer
		Public FieldCompanyStandingOrderNo As Integer
		Public FieldCompanyNote As Integer
		Public FieldCompanyIsSynch As Integer
		Public FieldCompanyIsEnableCarton As Integer
		Public FieldHQID As Integer
		Public FieldCompanyReferenceCode As Integer
		Public FieldHooksOnLoan As Integer
		Public FieldCompanyDiscount As Integer
		Public FieldCompanyOrderNote As Integer
		Public FieldCompanySalesNote As Integer
		Public FieldCompanyEntity As Integer
		Public FieldCompanyPostcode As Integer
		Public FieldCompanyContact As Integer
		Public FieldCountryID As Integer
		Public FieldExcludeExport As Integer
		Public FieldCompanyNotifyBackOrder As Integer
		Public FieldCompanyReqCtnPacking As Integer
		Public FieldSiteID As Integer
		Public FieldCompanyModified As Integer
		Public FieldCompanyEmailOnExport As Integer
		Public FieldCompanyMargin As Integer
		Public FieldCompanyExoAccNo As Integer
		Public FieldCompanyConsumerKey As Integer
		Public FieldCompanyConsumerSecret As Integer
		Public FieldCompanyABN As Integer
		Public FieldCompanyEnableBatchLot As Integer
		Public FieldFreightCompanyID As Integer
		Public FieldVendorNo As Integer
		Public FieldVendorName As Integer
		Public FieldSalesForceAccountSFID As Integer
		Public FieldSaleManager As Integer
		Public FieldExcludeEmailInvoice As Integer
		Public FieldCompanyCurrencyCode As Integer
		Public FieldIsDistributionCentre As Integer
		Public FieldPaymentTermID As Integer
		Public FieldIncotermID As Integer
		Public FieldMinDeliveryDays As Integer

		''' <summary>
		''' Reader names are lowercased before lookup, but the prefix is not. A prefix with capitals
		''' therefore never matches, and every field ends up -1. If a name appears twice, IndexOf
		''' keeps the first position.
		''' </summary>
		Public Sub New(drReader As SqlClient.SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstNames As New List(Of String)
			For intFieldIndex As Integer = 0 To drReader.FieldCount - 1
				' Lowercasing here makes the lookup ignore the case of the column names the query
				' returns.
				lstNames.Add(drReader.GetName(intFieldIndex).ToLower)
			Next
			Me.FieldCompanyID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyid")
			Me.FieldSuburbID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "suburbid")
			Me.FieldCompanyName = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyname")
			Me.FieldCompanyAddress = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyaddress")
			Me.FieldStateID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "stateid")
			Me.FieldCompanyPricingLevel = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companypricinglevel")
			Me.FieldCompanyInactive = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyinactive")
			Me.FieldCompanyWebsite = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companywebsite")
			Me.FieldCompanyTruckRunNo = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companytruckrunno")
			Me.FieldCompanyDeliveryPriority = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companydeliverypriority")
			Me.FieldCompanyTerminalNo = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyterminalno")
			Me.FieldCompanyTypeID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companytypeid")
			Me.FieldCompanyCode = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companycode")
			Me.FieldCompanyPostalAddress = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companypostaladdress")
			Me.FieldCompanyStatus = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companystatus")
			Me.FieldCompanyEditDate = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyeditdate")
			Me.FieldCompanyRebate = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyrebate")
			Me.FieldGroupID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "groupid")
			Me.FieldCompanyCreditDays = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companycreditdays")
			Me.FieldCompanyRequiresOrderNo = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyrequiresorderno")
			Me.FieldCompanyEmailAddress = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyemailaddress")
			Me.FieldCompanyFax = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyfax")
			Me.FieldCompanyTel = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companytel")
			Me.FieldCompanyCustomText3 = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companycustomtext3")
			Me.FieldCompanyCustomText2 = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companycustomtext2")
			Me.FieldCompanyCustomText1 = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companycustomtext1")
			Me.FieldCompanyCustomText5 = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companycustomtext5")
			Me.FieldCompanyCustomText4 = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companycustomtext4")
			Me.FieldCompanyStandingOrderNoDate = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companystandingordernodate")
			Me.FieldCompanyStandingOrderNo = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companystandingorderno")
			Me.FieldCompanyNote = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companynote")
			Me.FieldCompanyIsSynch = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyissynch")
			Me.FieldCompanyIsEnableCarton = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyisenablecarton")
			Me.FieldHQID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "hqid")
			Me.FieldCompanyReferenceCode = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyreferencecode")
			Me.FieldHooksOnLoan = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "hooksonloan")
			Me.FieldCompanyDiscount = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companydiscount")
			Me.FieldCompanyOrderNote = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyordernote")
			Me.FieldCompanySalesNote = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companysalesnote")
			Me.FieldCompanyEntity = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyentity")
			Me.FieldCompanyPostcode = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companypostcode")
			Me.FieldCompanyContact = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companycontact")
			Me.FieldCountryID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "countryid")
			Me.FieldExcludeExport = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "excludeexport")
			Me.FieldCompanyNotifyBackOrder = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companynotifybackorder")
			Me.FieldCompanyReqCtnPacking = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyreqctnpacking")
			Me.FieldSiteID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "siteid")
			Me.FieldCompanyModified = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companymodified")
			Me.FieldCompanyEmailOnExport = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyemailonexport")
			Me.FieldCompanyMargin = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companymargin")
			Me.FieldCompanyExoAccNo = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyexoaccno")
			Me.FieldCompanyConsumerKey = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyconsumerkey")
			Me.FieldCompanyConsumerSecret = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyconsumersecret")
			Me.FieldCompanyABN = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyabn")
			Me.FieldCompanyEnableBatchLot = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyenablebatchlot")
			Me.FieldFreightCompanyID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "freightcompanyid")
			Me.FieldVendorNo = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "vendorno")
			Me.FieldVendorName = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "vendorname")
			Me.FieldSalesForceAccountSFID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "salesforceaccountsfid")
			Me.FieldSaleManager = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "salemanager")
			Me.FieldExcludeEmailInvoice = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "excludeemailinvoice")
			Me.FieldCompanyCurrencyCode = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companycurrencycode")
			Me.FieldIsDistributionCentre = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "isdistributioncentre")
			Me.FieldPaymentTermID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "paymenttermid")
			Me.FieldIncotermID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "incotermid")
			Me.FieldMinDeliveryDays = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "mindeliverydays")
		End Sub

	End Class

	''' <summary>
	''' Per-kind counts of rows changed by a sync, with Total as their sum. For example, 3 inserted,
	''' 2 updated and 1 deleted gives a Total of 6.
	''' </summary>
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			' Total is fixed at construction. Setting Inserted, Updated or Deleted later does not
			' change it.
			Me.Total = intInserted + intUpdated + intDeleted
			Me.Inserted = intInserted
			Me.Updated = intUpdated
			Me.Deleted = intDeleted
		End Sub

	End Structure

	''' <summary>
	''' Counts Company rows using a count command built with no filter arguments.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
		' Because the result is awaited inside Using, the command is disposed only after the
		' scalar has been read.
		Using cmdCount As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(cmdCount))
		End Using
	End Function

	''' <summary>
	''' Loads every Company row into a new list using a select built with no filter, order or limit
	''' arguments. The command stays alive until the awaited load finishes.
	''' </summary>
	Public Shared Async Function LoadAllAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of SmsCompany))
		Using cmdSelectRecords As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(cmdSelectRecords)
		End Using
	End Function

End Class
