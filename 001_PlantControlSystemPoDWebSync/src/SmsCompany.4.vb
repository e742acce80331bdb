Imports System.Data.SqlClient

Partial Public Class SmsCompany
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Class Members "

#End Region

    ''' <summary>
    ''' Copies every field into the insert command by position, so parameter n must be the nth
    ''' parameter the command was built with. Reordering fields here or parameters there shifts
    ''' values into the wrong columns without any error as long as the types convert. The command
    ''' must already hold at least 65 parameters (indexes 0 to 64), or the first missing index
    ''' throws before anything is sent.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' The numeric and Boolean fields in parameters 0 to 11 are not nullable, so they can never
        ' be sent as NULL. An unset suburb, state or truck run goes in as 0, and an unset inactive
        ' flag goes in as False.
        scCommand.Parameters(0).Value = m_intSuburbID
        scCommand.Parameters(1).Value = m_strCompanyName
        scCommand.Parameters(2).Value = m_strCompanyAddress
        scCommand.Parameters(3).Value = m_intStateID
        scCommand.Parameters(4).Value = m_shtCompanyPricingLevel
        scCommand.Parameters(5).Value = m_blnCompanyInactive
        scCommand.Parameters(6).Value = m_strCompanyWebsite
        scCommand.Parameters(7).Value = m_intCompanyTruckRunNo
        scCommand.Parameters(8).Value = m_intCompanyDeliveryPriority
        scCommand.Parameters(9).Value = m_lngCompanyTerminalNo
        scCommand.Parameters(10).Value = m_shtCompanyTypeID
        scCommand.Parameters(11).Value = m_strCompanyCode
        ' From here on each value is wrapped in If. The CType to Object gives both branches the
        ' common type Object, so DBNull.Value and the string can share one expression. Only
        ' Nothing becomes NULL; an empty string is not Nothing, so it is stored as an empty
        ' string.
        scCommand.Parameters(12).Value = If(m_strCompanyPostalAddress Is Nothing, DBNull.Value, CType(m_strCompanyPostalAddress, Object))
        ' HasValue is False only for a value that was never assigned, and that case is sent as
        ' NULL. A real 0 still has a value, so it is stored as 0, which keeps "unset" and "zero"
        ' apart in the table.
        scCommand.Parameters(13).Value = If(m_shtCompanyStatus.HasValue, CType(m_shtCompanyStatus.Value, Object), DBNull.Value)
        scCommand.Parameters(14).Value = If(m_dCompanyEditDate.HasValue, CType(m_dCompanyEditDate.Value, Object), DBNull.Value)
        scCommand.Parameters(15).Value = If(m_decCompanyRebate.HasValue, CType(m_decCompanyRebate.Value, Object), DBNull.Value)
        scCommand.Parameters(16).Value = If(m_intGroupID.HasValue, CType(m_intGroupID.Value, Object), DBNull.Value)
        scCommand.Parameters(17).Value = If(m_strCompanyCreditDays Is Nothing, DBNull.Value, CType(m_strCompanyCreditDays, Object))
        scCommand.Parameters(18).Value = If(m_blnCompanyRequiresOrderNo.HasValue, CType(m_blnCompanyRequiresOrderNo.Value, Object), DBNull.Value)
        scCommand.Parameters(19).Value = If(m_strCompanyEmailAddress Is Nothing, DBNull.Value, CType(m_strCompanyEmailAddress, Object))
        scCommand.Parameters(20).Value = If(m_strCompanyFax Is Nothing, DBNull.Value, CType(m_strCompanyFax, Object))
        scCommand.Parameters(21).Value = If(m_strCompanyTel Is Nothing, DBNull.Value, CType(m_strCompanyTel, Object))
        scCommand.Parameters(22).Value = If(m_strCompanyCustomText3 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText3, Object))
        scCommand.Parameters(23).Value = If(m_strCompanyCustomText2 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText2, Object))
        scCommand.Parameters(24).Value = If(m_strCompanyCustomText1 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText1, Object))
        scCommand.Parameters(25).Value = If(m_strCompanyCustomText5 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText5, Object))
        scCommand.Parameters(26).Value = If(m_strCompanyCustomText4 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText4, Object))
        scCommand.Parameters(27).Value = If(m_dCompanyStandingOrderNoDate.HasValue, CType(m_dCompanyStandingOrderNoDate.Value, Object), DBNull.Value)
        scCommand.Parameters(28).Value = If(m_strCompanyStandingOrderNo Is Nothing, DBNull.Value, CType(m_strCompanyStandingOrderNo, Object))
        scCommand.Parameters(29).Value = If(m_strCompanyNote Is Nothing, DBNull.Value, CType(m_strCompanyNote, Object))
        scCommand.Parameters(30).Value = If(m_blnCompanyIsSynch.HasValue, CType(m_blnCompanyIsSynch.Value, Object), DBNull.Value)
        scCommand.Parameters(31).Value = If(m_blnCompanyIsEnableCarton.HasValue, CType(m_blnCompanyIsEnableCarton.Value, Object), DBNull.Value)
        scCommand.Parameters(32).Value = If(m_intHQID.HasValue, CType(m_intHQID.Value, Object), DBNull.Value)
        scCommand.Parameters(33).Value = If(m_strCompanyReferenceCode Is Nothing, DBNull.Value, CType(m_strCompanyReferenceCode, Object))
        scCommand.Parameters(34).Value = If(m_intHooksOnLoan.HasValue, CType(m_intHooksOnLoan.Value, Object), DBNull.Value)
        scCommand.Parameters(35).Value = If(m_decCompanyDiscount.HasValue, CType(m_decCompanyDiscount.Value, Object), DBNull.Value)
        scCommand.Parameters(36).Value = If(m_strCompanyOrderNote Is Nothing, DBNull.Value, CType(m_strCompanyOrderNote, Object))
        scCommand.Parameters(37).Value = If(m_strCompanySalesNote Is Nothing, DBNull.Value, CType(m_strCompanySalesNote, Object))
        scCommand.Parameters(38).Value = If(m_strCompanyEntity Is Nothing, DBNull.Value, CType(m_strCompanyEntity, Object))
        scCommand.Parameters(39).Value = If(m_strCompanyPostcode Is Nothing, DBNull.Value, CType(m_strCompanyPostcode, Object))
        scCommand.Parameters(40).Value = If(m_strCompanyContact Is Nothing, DBNull.Value, CType(m_strCompanyContact, Object))
        ' Follows the same rule with a Guid?: an unset country goes in as NULL, while Guid.Empty
        ' has a value and is stored as it stands.
        scCommand.Parameters(41).Value = If(m_gCountryID.HasValue, CType(m_gCountryID.Value, Object), DBNull.Value)
        scCommand.Parameters(42).Value = If(m_blnExcludeExport.HasValue, CType(m_blnExcludeExport.Value, Object), DBNull.Value)
        scCommand.Parameters(43).Value = If(m_blnCompanyNotifyBackOrder.HasValue, CType(m_blnCompanyNotifyBackOrder.Value, Object), DBNull.Value)
        scCommand.Parameters(44).Value = If(m_blnCompanyReqCtnPacking.HasValue, CType(m_blnCompanyReqCtnPacking.Value, Object), DBNull.Value)
        scCommand.Parameters(45).Value = If(m_intSiteID.HasValue, CType(m_intSiteID.Value, Object), DBNull.Value)
        scCommand.Parameters(46).Value = If(m_dCompanyModified.HasValue, CType(m_dCompanyModified.Value, Object), DBNull.Value)
        scCommand.Parameters(47).Value = If(m_blnCompanyEmailOnExport.HasValue, CType(m_blnCompanyEmailOnExport.Value, Object), DBNull.Value)
        scCommand.Parameters(48).Value = If(m_decCompanyMargin.HasValue, CType(m_decCompanyMargin.Value, Object), DBNull.Value)
        scCommand.Parameters(49).Value = If(m_strCompanyExoAccNo Is Nothing, DBNull.Value, CType(m_strCompanyExoAccNo, Object))
        scCommand.Parameters(50).Value = If(m_strCompanyConsumerKey Is Nothing, DBNull.Value, CType(m_strCompanyConsumerKey, Object))
        scCommand.Parameters(51).Value = If(m_strCompanyConsumerSecret Is Nothing, DBNull.Value, CType(m_strCompanyConsumerSecret, Object))
        scCommand.Parameters(52).Value = If(m_strCompanyABN Is Nothing, DBNull.Value, CType(m_strCompanyABN, Object))
        scCommand.Parameters(53).Value = If(m_blnCompanyEnableBatchLot.HasValue, CType(m_blnCompanyEnableBatchLot.Value, Object), DBNull.Value)
        scCommand.Parameters(54).Value = If(m_intFreightCompanyID.HasValue, CType(m_intFreightCompanyID.Value, Object), DBNull.Value)
        scCommand.Parameters(55).Value = If(m_strVendorNo Is Nothing, DBNull.Value, CType(m_strVendorNo, Object))
        scCommand.Parameters(56).Value = If(m_strVendorName Is Nothing, DBNull.Value, CType(m_strVendorName, Object))
        scCommand.Parameters(57).Value = If(m_strSalesForceAccountSFID Is Nothing, DBNull.Value, CType(m_strSalesForceAccountSFID, Object))
        scCommand.Parameters(58).Value = If(m_strSaleManager Is Nothing, DBNull.Value, CType(m_strSaleManager, Object))
        scCommand.Parameters(59).Value = If(m_blnExcludeEmailInvoice.HasValue, CType(m_blnExcludeEmailInvoice.Value, Object), DBNull.Value)
        scCommand.Parameters(60).Value = If(m_strCompanyCurrencyCode Is Nothing, DBNull.Value, CType(m_strCompanyCurrencyCode, Object))
        scCommand.Parameters(61).Value = If(m_blnIsDistributionCentre.HasValue, CType(m_blnIsDistributionCentre.Value, Object), DBNull.Value)
        scCommand.Parameters(62).Value = If(m_intPaymentTermID.HasValue, CType(m_intPaymentTermID.Value, Object), DBNull.Value)
        scCommand.Parameters(63).Value = If(m_intIncotermID.HasValue, CType(m_intIncotermID.Value, Object), DBNull.Value)
        ' This is the highest index written. A field added to the insert needs a new parameter at
        ' index 65 or above on the command, in the same position as the column it fills.
        scCommand.Parameters(64).Value = If(m_intMinDeliveryDays.HasValue, CType(m_intMinDeliveryDays.Value, Object), DBNull.Value)
    End Sub

End Class
