Imports System.ComponentModel

Partial Public Class SmsCompany
    Implements INotifyPropertyChanged

#Region " Class Member Declarations "

#End Region

    ''' <summary>
    ''' Loads one company from the row the reader currently sits on, so Read must already have
    ''' returned True. Each column is fetched by the position held in oOrdinals rather than by name.
    ''' Those positions must therefore match this reader's column layout, or values land in the
    ''' wrong fields or fail to convert. No PropertyChanged events are raised while loading.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlClient.SqlDataReader, ByVal oOrdinals As Ordinals)
        With Me
            ' An ordinal of -1 means the query did not select this column, and the field then
            ' keeps its default: 0, False or Nothing. This check has to come before IsDBNull or
            ' the reader indexer, because both throw for a position of -1.
            If oOrdinals.FieldCompanyID > -1 Then
                ' The fields up to CompanyCode are read with no IsDBNull check. Any of these
                ' columns the query selects must therefore hold a value, because converting DBNull
                ' to Integer, Short, Long, Boolean or String throws InvalidCastException and stops
                ' the whole constructor. Assigning the Object from the reader straight to a typed
                ' field relies on Option Strict being Off.
                .m_intCompanyID = drReader(oOrdinals.FieldCompanyID)
            End If
            If oOrdinals.FieldSuburbID > -1 Then
                .m_intSuburbID = drReader(oOrdinals.FieldSuburbID)
            End If
            If oOrdinals.FieldCompanyName > -1 Then
                .m_strCompanyName = drReader(oOrdinals.FieldCompanyName)
            End If
            If oOrdinals.FieldCompanyAddress > -1 Then
                .m_strCompanyAddress = drReader(oOrdinals.FieldCompanyAddress)
            End If
            If oOrdinals.FieldStateID > -1 Then
                .m_intStateID = drReader(oOrdinals.FieldStateID)
            End If
            If oOrdinals.FieldCompanyPricingLevel > -1 Then
                .m_shtCompanyPricingLevel = drReader(oOrdinals.FieldCompanyPricingLevel)
            End If
            If oOrdinals.FieldCompanyInactive > -1 Then
                .m_blnCompanyInactive = drReader(oOrdinals.FieldCompanyInactive)
            End If
            If oOrdinals.FieldCompanyWebsite > -1 Then
                .m_strCompanyWebsite = drReader(oOrdinals.FieldCompanyWebsite)
            End If
            If oOrdinals.FieldCompanyTruckRunNo > -1 Then
                .m_intCompanyTruckRunNo = drReader(oOrdinals.FieldCompanyTruckRunNo)
            End If
            If oOrdinals.FieldCompanyDeliveryPriority > -1 Then
                .m_intCompanyDeliveryPriority = drReader(oOrdinals.FieldCompanyDeliveryPriority)
            End If
            If oOrdinals.FieldCompanyTerminalNo > -1 Then
                .m_lngCompanyTerminalNo = drReader(oOrdinals.FieldCompanyTerminalNo)
            End If
            If oOrdinals.FieldCompanyTypeID > -1 Then
                .m_shtCompanyTypeID = drReader(oOrdinals.FieldCompanyTypeID)
            End If
            If oOrdinals.FieldCompanyCode > -1 Then
                .m_strCompanyCode = drReader(oOrdinals.FieldCompanyCode)
            End If
            If oOrdinals.FieldCompanyPostalAddress > -1 Then
                ' A null column becomes Nothing, not an empty string, and a stored empty string
                ' stays empty. Every string read with IsDBNull below follows the same rule.
                .m_strCompanyPostalAddress = If(drReader.IsDBNull(oOrdinals.FieldCompanyPostalAddress) = True, Nothing, drReader(oOrdinals.FieldCompanyPostalAddress))
            End If
            If oOrdinals.FieldCompanyStatus > -1 Then
                ' The true branch is cast to Short? so that the If result stays nullable. With a
                ' plain Short branch, Nothing would convert to 0 and a null status would read as
                ' zero. The same cast in the nullable reads below keeps a null column at Nothing
                ' rather than 0, False or a default date.
                .m_shtCompanyStatus = If(drReader.IsDBNull(oOrdinals.FieldCompanyStatus) = False, CType(drReader(oOrdinals.FieldCompanyStatus), Short?), Nothing)
            End If
            If oOrdinals.FieldCompanyEditDate > -1 Then
                .m_dCompanyEditDate = If(drReader.IsDBNull(oOrdinals.FieldCompanyEditDate) = False, CType(drReader(oOrdinals.FieldCompanyEditDate), Date?), Nothing)
            End If
            If oOrdinals.FieldCompanyRebate > -1 Then
                .m_decCompanyRebate = If(drReader.IsDBNull(oOrdinals.FieldCompanyRebate) = False, CType(drReader(oOrdinals.FieldCompanyRebate), Decimal?), Nothing)
            End If
            If oOrdinals.FieldGroupID > -1 Then
                .m_intGroupID = If(drReader.IsDBNull(oOrdinals.FieldGroupID) = False, CType(drReader(oOrdinals.FieldGroupID), Integer?), Nothing)
            End If
            If oOrdinals.FieldCompanyCreditDays > -1 Then
                ' Credit days are held as a String, so they are read like the text columns, with a
                ' null mapped to Nothing rather than 0.
                .m_strCompanyCreditDays = If(drReader.IsDBNull(oOrdinals.FieldCompanyCreditDays) = True, Nothing, drReader(oOrdinals.FieldCompanyCreditDays))
            End If
            If oOrdinals.FieldCompanyRequiresOrderNo > -1 Then
                .m_blnCompanyRequiresOrderNo = If(drReader.IsDBNull(oOrdinals.FieldCompanyRequiresOrderNo) = False, CType(drReader(oOrdinals.FieldCompanyRequiresOrderNo), Boolean?), Nothing)
            End If
            If oOrdinals.FieldCompanyEmailAddress > -1 Then
                .m_strCompanyEmailAddress = If(drReader.IsDBNull(oOrdinals.FieldCompanyEmailAddress) = True, Nothing, drReader(oOrdinals.FieldCompanyEmailAddress))
            End If
            If oOrdinals.FieldCompanyFax > -1 Then
                .m_strCompanyFax = If(drReader.IsDBNull(oOrdinals.FieldCompanyFax) = True, Nothing, drReader(oOrdinals.FieldCompanyFax))
            End If
            If oOrdinals.FieldCompanyTel > -1 Then
                .m_strCompanyTel = If(drReader.IsDBNull(oOrdinals.FieldCompanyTel) = True, Nothing, drReader(oOrdinals.FieldCompanyTel))
            End If
            If oOrdinals.FieldCompanyCustomText3 > -1 Then
                .m_strCompanyCustomText3 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText3) = True, Nothing, drReader(oOrdinals.FieldCompanyCustomText3))
            End If
            If oOrdinals.FieldCompanyCustomText2 > -1 Then
                .m_strCompanyCustomText2 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText2) = True, Nothing, drReader(oOrdinals.FieldCompanyCustomText2))
            End If
            If oOrdinals.FieldCompanyCustomText1 > -1 Then
                .m_strCompanyCustomText1 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText1) = True, Nothing, drReader(oOrdinals.FieldCompanyCustomText1))
            End If
            If oOrdinals.FieldCompanyCustomText5 > -1 Then
                .m_strCompanyCustomText5 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText5) = True, Nothing, drReader(oOrdinals.FieldCompanyCustomText5))
            End If
            If oOrdinals.FieldCompanyCustomText4 > -1 Then
                .m_strCompanyCustomText4 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText4) = True, Nothing, drReader(oOrdinals.FieldCompanyCustomText4))
            End If
            If oOrdinals.FieldCompanyStandingOrderNoDate > -1 Then
                .m_dCompanyStandingOrderNoDate = If(drReader.IsDBNull(oOrdinals.FieldCompanyStandingOrderNoDate) = False, CType(drReader(oOrdinals.FieldCompanyStandingOrderNoDate), Date?), Nothing)
            End If
            If oOrdinals.FieldCompanyStandingOrderNo > -1 Then
                .m_strCompanyStandingOrderNo = If(drReader.IsDBNull(oOrdinals.FieldCompanyStandingOrderNo) = True, Nothing, drReader(oOrdinals.FieldCompanyStandingOrderNo))
            End If
            If oOrdinals.FieldCompanyNote > -1 Then
                .m_strCompanyNote = If(drReader.IsDBNull(oOrdinals.FieldCompanyNote) = True, Nothing, drReader(oOrdinals.FieldCompanyNote))
            End If
            If oOrdinals.FieldCompanyIsSynch > -1 Then
                .m_blnCompanyIsSynch = If(drReader.IsDBNull(oOrdinals.FieldCompanyIsSynch) = False, CType(drReader(oOrdinals.FieldCompanyIsSynch), Boolean?), Nothing)
            End If
            If oOrdinals.FieldCompanyIsEnableCarton > -1 Then
                .m_blnCompanyIsEnableCarton = If(drReader.IsDBNull(oOrdinals.FieldCompanyIsEnableCarton) = False, CType(drReader(oOrdinals.FieldCompanyIsEnableCarton), Boolean?), Nothing)
            End If
            If oOrdinals.FieldHQID > -1 Then
                .m_intHQID = If(drReader.IsDBNull(oOrdinals.FieldHQID) = False, CType(drReader(oOrdinals.FieldHQID), Integer?), Nothing)
            End If
            If oOrdinals.FieldCompanyReferenceCode > -1 Then
                .m_strCompanyReferenceCode = If(drReader.IsDBNull(oOrdinals.FieldCompanyReferenceCode) = True, Nothing, drReader(oOrdinals.FieldCompanyReferenceCode))
            End If
            If oOrdinals.FieldHooksOnLoan > -1 Then
                .m_intHooksOnLoan = If(drReader.IsDBNull(oOrdinals.FieldHooksOnLoan) = False, CType(drReader(oOrdinals.FieldHooksOnLoan), Integer?), Nothing)
            End If
            If oOrdinals.FieldCompanyDiscount > -1 Then
                .m_decCompanyDiscount = If(drReader.IsDBNull(oOrdinals.FieldCompanyDiscount) = False, CType(drReader(oOrdinals.FieldCompanyDiscount), Decimal?), Nothing)
            End If
            If oOrdinals.FieldCompanyOrderNote > -1 Then
                .m_strCompanyOrderNote = If(drReader.IsDBNull(oOrdinals.FieldCompanyOrderNote) = True, Nothing, drReader(oOrdinals.FieldCompanyOrderNote))
            End If
            If oOrdinals.FieldCompanySalesNote > -1 Then
                .m_strCompanySalesNote = If(drReader.IsDBNull(oOrdinals.FieldCompanySalesNote) = True, Nothing, drReader(oOrdinals.FieldCompanySalesNote))
            End If
            If oOrdinals.FieldCompanyEntity > -1 Then
                .m_strCompanyEntity = If(drReader.IsDBNull(oOrdinals.FieldCompanyEntity) = True, Nothing, drReader(oOrdinals.FieldCompanyEntity))
            End If
            If oOrdinals.FieldCompanyPostcode > -1 Then
                .m_strCompanyPostcode = If(drReader.IsDBNull(oOrdinals.FieldCompanyPostcode) = True, Nothing, drReader(oOrdinals.FieldCompanyPostcode))
            End If
            If oOrdinals.FieldCompanyContact > -1 Then
                .m_strCompanyContact = If(drReader.IsDBNull(oOrdinals.FieldCompanyContact) = True, Nothing, drReader(oOrdinals.FieldCompanyContact))
            End If
            If oOrdinals.FieldCountryID > -1 Then
                .m_gCountryID = If(drReader.IsDBNull(oOrdinals.FieldCountryID) = False, CType(drReader(oOrdinals.FieldCountryID), Guid?), Nothing)
            End If
            If oOrdinals.FieldExcludeExport > -1 Then
                .m_blnExcludeExport = If(drReader.IsDBNull(oOrdinals.FieldExcludeExport) = False, CType(drReader(oOrdinals.FieldExcludeExport), Boolean?), Nothing)
            End If
            If oOrdinals.FieldCompanyNotifyBackOrder > -1 Then
                .m_blnCompanyNotifyBackOrder = If(drReader.IsDBNull(oOrdinals.FieldCompanyNotifyBackOrder) = False, CType(drReader(oOrdinals.FieldCompanyNotifyBackOrder), Boolean?), Nothing)
            End If
            If oOrdinals.FieldCompanyReqCtnPacking > -1 Then
                .m_blnCompanyReqCtnPacking = If(drReader.IsDBNull(oOrdinals.FieldCompanyReqCtnPacking) = False, CType(drReader(oOrdinals.FieldCompanyReqCtnPacking), Boolean?), Nothing)
            End If
            If oOrdinals.FieldSiteID > -1 Then
                .m_intSiteID = If(drReader.IsDBNull(oOrdinals.FieldSiteID) = False, CType(drReader(oOrdinals.FieldSiteID), Integer?), Nothing)
            End If
            If oOrdinals.FieldCompanyModified > -1 Then
                .m_dCompanyModified = If(drReader.IsDBNull(oOrdinals.FieldCompanyModified) = False, CType(drReader(oOrdinals.FieldCompanyModified), Date?), Nothing)
            End If
            If oOrdinals.FieldCompanyEmailOnExport > -1 Then
                .m_blnCompanyEmailOnExport = If(drReader.IsDBNull(oOrdinals.FieldCompanyEmailOnExport) = False, CType(drReader(oOrdinals.FieldCompanyEmailOnExport), Boolean?), Nothing)
            End If
            If oOrdinals.FieldCompanyMargin > -1 Then
                .m_decCompanyMargin = If(drReader.IsDBNull(oOrdinals.FieldCompanyMargin) = False, CType(drReader(oOrdinals.FieldCompanyMargin), Decimal?), Nothing)
            End If
            If oOrdinals.FieldCompanyExoAccNo > -1 Then
                .m_strCompanyExoAccNo = If(drReader.IsDBNull(oOrdinals.FieldCompanyExoAccNo) = True, Nothing, drReader(oOrdinals.FieldCompanyExoAccNo))
            End If
            If oOrdinals.FieldCompanyConsumerKey > -1 Then
                .m_strCompanyConsumerKey = If(drReader.IsDBNull(oOrdinals.FieldCompanyConsumerKey) = True, Nothing, drReader(oOrdinals.FieldCompanyConsumerKey))
            End If
            If oOrdinals.FieldCompanyConsumerSecret > -1 Then
                .m_strCompanyConsumerSecret = If(drReader.IsDBNull(oOrdinals.FieldCompanyConsumerSecret) = True, Nothing, drReader(oOrdinals.FieldCompanyConsumerSecret))
            End If
            If oOrdinals.FieldCompanyABN > -1 Then
                .m_strCompanyABN = If(drReader.IsDBNull(oOrdinals.FieldCompanyABN) = True, Nothing, drReader(oOrdinals.FieldCompanyABN))
            End If
            If oOrdinals.FieldCompanyEnableBatchLot > -1 Then
                .m_blnCompanyEnableBatchLot = If(drReader.IsDBNull(oOrdinals.FieldCompanyEnableBatchLot) = False, CType(drReader(oOrdinals.FieldCompanyEnableBatchLot), Boolean?), Nothing)
            End If
            If oOrdinals.FieldFreightCompanyID > -1 Then
                .m_intFreightCompanyID = If(drReader.IsDBNull(oOrdinals.FieldFreightCompanyID) = False, CType(drReader(oOrdinals.FieldFreightCompanyID), Integer?), Nothing)
            End If
            If oOrdinals.FieldVendorNo > -1 Then
                .m_strVendorNo = If(drReader.IsDBNull(oOrdinals.FieldVendorNo) = True, Nothing, drReader(oOrdinals.FieldVendorNo))
            End If
            If oOrdinals.FieldVendorName > -1 Then
                .m_strVendorName = If(drReader.IsDBNull(oOrdinals.FieldVendorName) = True, Nothing, drReader(oOrdinals.FieldVendorName))
            End If
            If oOrdinals.FieldSalesForceAccountSFID > -1 Then
                .m_strSalesForceAccountSFID = If(drReader.IsDBNull(oOrdinals.FieldSalesForceAccountSFID) = True, Nothing, drReader(oOrdinals.FieldSalesForceAccountSFID))
            End If
            If oOrdinals.FieldSaleManager > -1 Then
                .m_strSaleManager = If(drReader.IsDBNull(oOrdinals.FieldSaleManager) = True, Nothing, drReader(oOrdinals.FieldSaleManager))
            End If
            If oOrdinals.FieldExcludeEmailInvoice > -1 Then
                .m_blnExcludeEmailInvoice = If(drReader.IsDBNull(oOrdinals.FieldExcludeEmailInvoice) = False, CType(drReader(oOrdinals.FieldExcludeEmailInvoice), Boolean?), Nothing)
            End If
            If oOrdinals.FieldCompanyCurrencyCode > -1 Then
                .m_strCompanyCurrencyCode = If(drReader.IsDBNull(oOrdinals.FieldCompanyCurrencyCode) = True, Nothing, drReader(oOrdinals.FieldCompanyCurrencyCode))
            End If
            If oOrdinals.FieldIsDistributionCentre > -1 Then
                .m_blnIsDistributionCentre = If(drReader.IsDBNull(oOrdinals.FieldIsDistributionCentre) = False, CType(drReader(oOrdinals.FieldIsDistributionCentre), Boolean?), Nothing)
            End If
            If oOrdinals.FieldPaymentTermID > -1 Then
                .m_intPaymentTermID = If(drReader.IsDBNull(oOrdinals.FieldPaymentTermID) = False, CType(drReader(oOrdinals.FieldPaymentTermID), Integer?), Nothing)
            End If
            If oOrdinals.FieldIncotermID > -1 Then
                .m_intIncotermID = If(drReader.IsDBNull(oOrdinals.FieldIncotermID) = False, CType(drReader(oOrdinals.FieldIncotermID), Integer?), Nothing)
            End If
            If oOrdinals.FieldMinDeliveryDays > -1 Then
                .m_intMinDeliveryDays = If(drReader.IsDBNull(oOrdinals.FieldMinDeliveryDays) = False, CType(drReader(oOrdinals.FieldMinDeliveryDays), Integer?), Nothing)
            End If
            
        End With
    End Sub

#Region " INotifyPropertyChanged Interface Implementation "
    ''' <summary>
    ''' Handlers receive this instance as the sender. The name passed must match the public property
    ''' name exactly, or a bound control will not refresh that property. RaiseEvent does nothing
    ''' when no handler is attached.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub
#End Region

End Class
