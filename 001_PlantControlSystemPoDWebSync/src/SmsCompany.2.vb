Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class SmsCompany
	Implements INotifyPropertyChanged

#Region "Member Variables"

#End Region

#Region "Constructors"

	''' <summary>
	''' Reads one row by ordinal, not by column name, so the row's column order must match these
	''' positions exactly. A shifted column lands in the wrong field or fails its cast. The reader
	''' must already be positioned on a row. Being Protected, only this class or a derived one can
	''' build an instance from a reader.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)
		' Ordinals 0 to 12 have no DBNull check, so a null in any of them throws
		' InvalidCastException. These columns must always hold a value.
		m_intCompanyID = CType(drReader.Item(0), Integer)
		m_intSuburbID = CType(drReader.Item(1), Integer)
		m_strCompanyName = CType(drReader.Item(2), String)
		m_strCompanyAddress = CType(drReader.Item(3), String)
		m_intStateID = CType(drReader.Item(4), Integer)

		' CType narrows the stored value to Short. A value outside -32768 to 32767 throws
		' OverflowException rather than being truncated, and the same holds at ordinals 11 and 14.
		m_shtCompanyPricingLevel = CType(drReader.Item(5), Short)
		m_blnCompanyInactive = CType(drReader.Item(6), Boolean)
		m_strCompanyWebsite = CType(drReader.Item(7), String)
		m_intCompanyTruckRunNo = CType(drReader.Item(8), Integer)
		m_intCompanyDeliveryPriority = CType(drReader.Item(9), Integer)
		m_lngCompanyTerminalNo = CType(drReader.Item(10), Long)
		m_shtCompanyTypeID = CType(drReader.Item(11), Short)
		m_strCompanyCode = CType(drReader.Item(12), String)
		' A null string column becomes Nothing, not an empty string, because CType of DBNull.Value
		' straight to String would throw. Callers must allow for Nothing in every optional text
		' field.
		m_strCompanyPostalAddress = CType(If(drReader.IsDBNull(13), Nothing, drReader.Item(13)), String)
		' New Short?() is used rather than Nothing because If(cond, Nothing, shortValue) would
		' type the result as Short. A database null would then become 0 and could not be told
		' apart from a stored 0. The same pattern keeps every nullable field below empty on null.
		m_shtCompanyStatus = If(drReader.IsDBNull(14), New Short?(), CType(drReader.Item(14), Short))
		m_dCompanyEditDate = If(drReader.IsDBNull(15), New Date?(), CType(drReader.Item(15), Date))
		m_decCompanyRebate = If(drReader.IsDBNull(16), New Decimal?(), CType(drReader.Item(16), Decimal))
		m_intGroupID = If(drReader.IsDBNull(17), New Integer?(), CType(drReader.Item(17), Integer))
		' Credit days is kept as text, so no numeric check or conversion happens on load.
		m_strCompanyCreditDays = CType(If(drReader.IsDBNull(18), Nothing, drReader.Item(18)), String)
		m_blnCompanyRequiresOrderNo = If(drReader.IsDBNull(19), New Boolean?(), CType(drReader.Item(19), Boolean))
		m_strCompanyEmailAddress = CType(If(drReader.IsDBNull(20), Nothing, drReader.Item(20)), String)
		m_strCompanyFax = CType(If(drReader.IsDBNull(21), Nothing, drReader.Item(21)), String)
		m_strCompanyTel = CType(If(drReader.IsDBNull(22), Nothing, drReader.Item(22)), String)
		m_strCompanyCustomText3 = CType(If(drReader.IsDBNull(23), Nothing, drReader.Item(23)), String)
		m_strCompanyCustomText2 = CType(If(drReader.IsDBNull(24), Nothing, drReader.Item(24)), String)
		m_strCompanyCustomText1 = CType(If(drReader.IsDBNull(25), Nothing, drReader.Item(25)), String)
		m_strCompanyCustomText5 = CType(If(drReader.IsDBNull(26), Nothing, drReader.Item(26)), String)
		m_strCompanyCustomText4 = CType(If(drReader.IsDBNull(27), Nothing, drReader.Item(27)), String)
		m_dCompanyStandingOrderNoDate = If(drReader.IsDBNull(28), New Date?(), CType(drReader.Item(28), Date))
		m_strCompanyStandingOrderNo = CType(If(drReader.IsDBNull(29), Nothing, drReader.Item(29)), String)
		m_strCompanyNote = CType(If(drReader.IsDBNull(30), Nothing, drReader.Item(30)), String)
		m_blnCompanyIsSynch = If(drReader.IsDBNull(31), New Boolean?(), CType(drReader.Item(31), Boolean))
		m_blnCompanyIsEnableCarton = If(drReader.IsDBNull(32), New Boolean?(), CType(drReader.Item(32), Boolean))
		m_intHQID = If(drReader.IsDBNull(33), New Integer?(), CType(drReader.Item(33), Integer))
		m_strCompanyReferenceCode = CType(If(drReader.IsDBNull(34), Nothing, drReader.Item(34)), String)
		m_intHooksOnLoan = If(drReader.IsDBNull(35), New Integer?(), CType(drReader.Item(35), Integer))
		m_decCompanyDiscount = If(drReader.IsDBNull(36), New Decimal?(), CType(drReader.Item(36), Decimal))
		m_strCompanyOrderNote = CType(If(drReader.IsDBNull(37), Nothing, drReader.Item(37)), String)
		m_strCompanySalesNote = CType(If(drReader.IsDBNull(38), Nothing, drReader.Item(38)), String)
		m_strCompanyEntity = CType(If(drReader.IsDBNull(39), Nothing, drReader.Item(39)), String)
		m_strCompanyPostcode = CType(If(drReader.IsDBNull(40), Nothing, drReader.Item(40)), String)
		m_strCompanyContact = CType(If(drReader.IsDBNull(41), Nothing, drReader.Item(41)), String)
		' The value must already be a Guid, as from a uniqueidentifier column. Any other type
		' fails the cast with InvalidCastException.
		m_gCountryID = If(drReader.IsDBNull(42), New Guid?(), CType(drReader.Item(42), Guid))
		m_blnExcludeExport = If(drReader.IsDBNull(43), New Boolean?(), CType(drReader.Item(43), Boolean))
		m_blnCompanyNotifyBackOrder = If(drReader.IsDBNull(44), New Boolean?(), CType(drReader.Item(44), Boolean))
		m_blnCompanyReqCtnPacking = If(drReader.IsDBNull(45), New Boolean?(), CType(drReader.Item(45), Boolean))
		m_intSiteID = If(drReader.IsDBNull(46), New Integer?(), CType(drReader.Item(46), Integer))
		m_dCompanyModified = If(drReader.IsDBNull(47), New Date?(), CType(drReader.Item(47), Date))
		m_blnCompanyEmailOnExport = If(drReader.IsDBNull(48), New Boolean?(), CType(drReader.Item(48), Boolean))
		m_decCompanyMargin = If(drReader.IsDBNull(49), New Decimal?(), CType(drReader.Item(49), Decimal))
		m_strCompanyExoAccNo = CType(If(drReader.IsDBNull(50), Nothing, drReader.Item(50)), String)
		m_strCompanyConsumerKey = CType(If(drReader.IsDBNull(51), Nothing, drReader.Item(51)), String)
		m_strCompanyConsumerSecret = CType(If(drReader.IsDBNull(52), Nothing, drReader.Item(52)), String)
		m_strCompanyABN = CType(If(drReader.IsDBNull(53), Nothing, drReader.Item(53)), String)
		m_blnCompanyEnableBatchLot = If(drReader.IsDBNull(54), New Boolean?(), CType(drReader.Item(54), Boolean))
		m_intFreightCompanyID = If(drReader.IsDBNull(55), New Integer?(), CType(drReader.Item(55), Integer))
		m_strVendorNo = CType(If(drReader.IsDBNull(56), Nothing, drReader.Item(56)), String)
		m_strVendorName = CType(If(drReader.IsDBNull(57), Nothing, drReader.Item(57)), String)
		m_strSalesForceAccountSFID = CType(If(drReader.IsDBNull(58), Nothing, drReader.Item(58)), String)
		m_strSaleManager = CType(If(drReader.IsDBNull(59), Nothing, drReader.Item(59)), String)
		m_blnExcludeEmailInvoice = If(drReader.IsDBNull(60), New Boolean?(), CType(drReader.Item(60), Boolean))
		m_strCompanyCurrencyCode = CType(If(drReader.IsDBNull(61), Nothing, drReader.Item(61)), String)
		m_blnIsDistributionCentre = If(drReader.IsDBNull(62), New Boolean?(), CType(drReader.Item(62), Boolean))
		m_intPaymentTermID = If(drReader.IsDBNull(63), New Integer?(), CType(drReader.Item(63), Integer))
		m_intIncotermID = If(drReader.IsDBNull(64), New Integer?(), CType(drReader.Item(64), Integer))
		m_intMinDeliveryDays = If(drReader.IsDBNull(65), New Integer?(), CType(drReader.Item(65), Integer))
	End Sub

#End Region

End Class
