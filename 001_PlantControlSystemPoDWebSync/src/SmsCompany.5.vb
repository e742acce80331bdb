Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class SmsCompany
    Implements INotifyPropertyChanged

#Region " Parameters for Update Method"

    ''' <summary>
    ''' Fills the update command's parameters by position, not by name. Index 0 is the company ID,
    ''' and 1 to 65 follow the field order below. A parameter inserted or reordered in the command
    ''' shifts every later value onto the wrong column, with no error unless the types clash.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As System.Data.SqlClient.SqlCommand)
        ' Indexes 0 to 12 are assigned as they stand, with no DBNull substitution. The value types
        ' among them always carry a value, so a zero or False is written as that value, never as
        ' NULL.
        scCommand.Parameters(0).Value = Me.m_intCompanyID
        scCommand.Parameters(1).Value = Me.m_intSuburbID
        ' The name, address, website and code strings also go in as they stand, unlike the strings
        ' from index 13 on.
        scCommand.Parameters(2).Value = Me.m_strCompanyName
        scCommand.Parameters(3).Value = Me.m_strCompanyAddress
        scCommand.Parameters(4).Value = Me.m_intStateID
        scCommand.Parameters(5).Value = Me.m_shtCompanyPricingLevel
        scCommand.Parameters(6).Value = Me.m_blnCompanyInactive
        scCommand.Parameters(7).Value = Me.m_strCompanyWebsite
        scCommand.Parameters(8).Value = Me.m_intCompanyTruckRunNo
        scCommand.Parameters(9).Value = Me.m_intCompanyDeliveryPriority
        scCommand.Parameters(10).Value = Me.m_lngCompanyTerminalNo
        scCommand.Parameters(11).Value = Me.m_shtCompanyTypeID
        scCommand.Parameters(12).Value = Me.m_strCompanyCode
        ' A Nothing string becomes DBNull.Value so the column is written as NULL. An empty string
        ' is not Nothing, so it is stored as an empty string rather than NULL.
        scCommand.Parameters(13).Value = If(Me.m_strCompanyPostalAddress, DBNull.Value)
        ' HasValue is checked so that a nullable with no value is sent as DBNull.Value. Boxing an
        ' empty nullable gives Nothing, and ADO.NET treats a parameter whose Value is Nothing
        ' differently from SQL NULL. When a value is present it is boxed as its underlying type;
        ' for example, a status of 3 is sent as the Short 3. The same pattern is used for every
        ' nullable field from here to index 65.
        scCommand.Parameters(14).Value = If(Me.m_shtCompanyStatus.HasValue, Me.m_shtCompanyStatus, DBNull.Value)
        scCommand.Parameters(15).Value = If(Me.m_dCompanyEditDate.HasValue, Me.m_dCompanyEditDate, DBNull.Value)
        scCommand.Parameters(16).Value = If(Me.m_decCompanyRebate.HasValue, Me.m_decCompanyRebate, DBNull.Value)
        scCommand.Parameters(17).Value = If(Me.m_intGroupID.HasValue, Me.m_intGroupID, DBNull.Value)
        scCommand.Parameters(18).Value = If(Me.m_strCompanyCreditDays, DBNull.Value)
        scCommand.Parameters(19).Value = If(Me.m_blnCompanyRequiresOrderNo.HasValue, Me.m_blnCompanyRequiresOrderNo, DBNull.Value)
        scCommand.Parameters(20).Value = If(Me.m_strCompanyEmailAddress, DBNull.Value)
        scCommand.Parameters(21).Value = If(Me.m_strCompanyFax, DBNull.Value)
        scCommand.Parameters(22).Value = If(Me.m_strCompanyTel, DBNull.Value)
        scCommand.Parameters(23).Value = If(Me.m_strCompanyCustomText3, DBNull.Value)
        scCommand.Parameters(24).Value = If(Me.m_strCompanyCustomText2, DBNull.Value)
        scCommand.Parameters(25).Value = If(Me.m_strCompanyCustomText1, DBNull.Value)
        scCommand.Parameters(26).Value = If(Me.m_strCompanyCustomText5, DBNull.Value)
        scCommand.Parameters(27).Value = If(Me.m_strCompanyCustomText4, DBNull.Value)
        scCommand.Parameters(28).Value = If(Me.m_dCompanyStandingOrderNoDate.HasValue, Me.m_dCompanyStandingOrderNoDate, DBNull.Value)
        scCommand.Parameters(29).Value = If(Me.m_strCompanyStandingOrderNo, DBNull.Value)
        scCommand.Parameters(30).Value = If(Me.m_strCompanyNote, DBNull.Value)
        scCommand.Parameters(31).Value = If(Me.m_blnCompanyIsSynch.HasValue, Me.m_blnCompanyIsSynch, DBNull.Value)
        scCommand.Parameters(32).Value = If(Me.m_blnCompanyIsEnableCarton.HasValue, Me.m_blnCompanyIsEnableCarton, DBNull.Value)
        scCommand.Parameters(33).Value = If(Me.m_intHQID.HasValue, Me.m_intHQID, DBNull.Value)
        scCommand.Parameters(34).Value = If(Me.m_strCompanyReferenceCode, DBNull.Value)
        scCommand.Parameters(35).Value = If(Me.m_intHooksOnLoan.HasValue, Me.m_intHooksOnLoan, DBNull.Value)
        scCommand.Parameters(36).Value = If(Me.m_decCompanyDiscount.HasValue, Me.m_decCompanyDiscount, DBNull.Value)
        scCommand.Parameters(37).Value = If(Me.m_strCompanyOrderNote, DBNull.Value)
        scCommand.Parameters(38).Value = If(Me.m_strCompanySalesNote, DBNull.Value)
        scCommand.Parameters(39).Value = If(Me.m_strCompanyEntity, DBNull.Value)
        scCommand.Parameters(40).Value = If(Me.m_strCompanyPostcode, DBNull.Value)
        scCommand.Parameters(41).Value = If(Me.m_strCompanyContact, DBNull.Value)
        ' The country ID is a Guid?, so the command's parameter at index 42 must accept a
        ' uniqueidentifier. Every other ID here is an integer.
        scCommand.Parameters(42).Value = If(Me.m_gCountryID.HasValue, Me.m_gCountryID, DBNull.Value)
        scCommand.Parameters(43).Value = If(Me.m_blnExcludeExport.HasValue, Me.m_blnExcludeExport, DBNull.Value)
        scCommand.Parameters(44).Value = If(Me.m_blnCompanyNotifyBackOrder.HasValue, Me.m_blnCompanyNotifyBackOrder, DBNull.Value)
        scCommand.Parameters(45).Value = If(Me.m_blnCompanyReqCtnPacking.HasValue, Me.m_blnCompanyReqCtnPacking, DBNull.Value)
        scCommand.Parameters(46).Value = If(Me.m_intSiteID.HasValue, Me.m_intSiteID, DBNull.Value)
        scCommand.Parameters(47).Value = If(Me.m_dCompanyModified.HasValue, Me.m_dCompanyModified, DBNull.Value)
        scCommand.Parameters(48).Value = If(Me.m_blnCompanyEmailOnExport.HasValue, Me.m_blnCompanyEmailOnExport, DBNull.Value)
        scCommand.Parameters(49).Value = If(Me.m_decCompanyMargin.HasValue, Me.m_decCompanyMargin, DBNull.Value)
        scCommand.Parameters(50).Value = If(Me.m_strCompanyExoAccNo, DBNull.Value)
        scCommand.Parameters(51).Value = If(Me.m_strCompanyConsumerKey, DBNull.Value)
        scCommand.Parameters(52).Value = If(Me.m_strCompanyConsumerSecret, DBNull.Value)
        scCommand.Parameters(53).Value = If(Me.m_strCompanyABN, DBNull.Value)
        scCommand.Parameters(54).Value = If(Me.m_blnCompanyEnableBatchLot.HasValue, Me.m_blnCompanyEnableBatchLot, DBNull.Value)
        scCommand.Parameters(55).Value = If(Me.m_intFreightCompanyID.HasValue, Me.m_intFreightCompanyID, DBNull.Value)
        scCommand.Parameters(56).Value = If(Me.m_strVendorNo, DBNull.Value)
        scCommand.Parameters(57).Value = If(Me.m_strVendorName, DBNull.Value)
        scCommand.Parameters(58).Value = If(Me.m_strSalesForceAccountSFID, DBNull.Value)
        scCommand.Parameters(59).Value = If(Me.m_strSaleManager, DBNull.Value)
        scCommand.Parameters(60).Value = If(Me.m_blnExcludeEmailInvoice.HasValue, Me.m_blnExcludeEmailInvoice, DBNull.Value)
        scCommand.Parameters(61).Value = If(Me.m_strCompanyCurrencyCode, DBNull.Value)
        scCommand.Parameters(62).Value = If(Me.m_blnIsDistributionCentre.HasValue, Me.m_blnIsDistributionCentre, DBNull.Value)
        scCommand.Parameters(63).Value = If(Me.m_intPaymentTermID.HasValue, Me.m_intPaymentTermID, DBNull.Value)
        scCommand.Parameters(64).Value = If(Me.m_intIncotermID.HasValue, Me.m_intIncotermID, DBNull.Value)
        scCommand.Parameters(65).Value = If(Me.m_intMinDeliveryDays.HasValue, Me.m_intMinDeliveryDays, DBNull.Value)
    End Sub

#End Region

#Region " Parameters for Delete Method"

    ''' <summary>
    ''' The delete command takes only the company ID, at index 0, the same position the update
    ''' command uses for it.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As System.Data.SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = Me.m_intCompanyID
    End Sub

#End Region

End Class
