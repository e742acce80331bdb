Imports ACL
Imports Valtatia.Logging
Imports System.Data.SqlClient
Imports Valtatia.Utility.ExtensionMethods

Partial Public Class SmsCompany
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Each data setter follows one rule: when the new value differs, it stores the value, sets
    ''' m_blnIsDirty and raises PropertyChanged. When the value is equal it does nothing. The
    ''' CompanyID setter is the one exception.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' No column listed in EscapedSelectFields uses this name, so it cannot collide with a real
    ''' field.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' The fields down to m_lngCompanyTerminalNo and m_shtCompanyTypeID use plain value types and
    ''' read as 0 or False when unset. The Nullable fields can hold Nothing, which their setters
    ''' treat as distinct from 0 or False.
    ''' </summary>
    Private m_intCompanyID As Integer
    Private m_intSuburbID As Integer
    Private m_strCompanyName As String
    Private m_strCompanyAddress As String
    Private m_intStateID As Integer
    Private m_shtCompanyPricingLevel As Short
    Private m_blnCompanyInactive As Boolean
    Private m_strCompanyWebsite As String
    Private m_intCompanyTruckRunNo As Integer
    Private m_intCompanyDeliveryPriority As Integer
    Private m_lngCompanyTerminalNo As Long
    Private m_shtCompanyTypeID As Short
    Private m_strCompanyCode As String
    Private m_strCompanyPostalAddress As String
    Private m_shtCompanyStatus As Nullable(Of Short)
    Private m_dCompanyEditDate As Nullable(Of Date)
    Private m_decCompanyRebate As Nullable(Of Decimal)
    Private m_intGroupID As Nullable(Of Integer)
    Private m_strCompanyCreditDays As String
    Private m_blnCompanyRequiresOrderNo As Nullable(Of Boolean)
    Private m_strCompanyEmailAddress As String
    Private m_strCompanyFax As String
    Private m_strCompanyTel As String
    Private m_strCompanyCustomText3 As String
    Private m_strCompanyCustomText2 As String
    Private m_strCompanyCustomText1 As String
    Private m_strCompanyCustomText5 As String
    Private m_strCompanyCustomText4 As String
    Private m_dCompanyStandingOrderNoDate As Nullable(Of Date)
    Private m_strCompanyStandingOrderNo As String
    Private m_strCompanyNote As String
    Private m_blnCompanyIsSynch As Nullable(Of Boolean)
    Private m_blnCompanyIsEnableCarton As Nullable(Of Boolean)
    Private m_intHQID As Nullable(Of Integer)
    Private m_strCompanyReferenceCode As String
    Private m_intHooksOnLoan As Nullable(Of Integer)
    Private m_decCompanyDiscount As Nullable(Of Decimal)
    Private m_strCompanyOrderNote As String
    Private m_strCompanySalesNote As String
    Private m_strCompanyEntity As String
    Private m_strCompanyPostcode As String
    Private m_strCompanyContact As String
    Private m_gCountryID As Nullable(Of Guid)
    Private m_blnExcludeExport As Nullable(Of Boolean)
    Private m_blnCompanyNotifyBackOrder As Nullable(Of Boolean)
    Private m_blnCompanyReqCtnPacking As Nullable(Of Boolean)
    Private m_intSiteID As Nullable(Of Integer)
    Private m_dCompanyModified As Nullable(Of Date)
    Private m_blnCompanyEmailOnExport As Nullable(Of Boolean)
    Private m_decCompanyMargin As Nullable(Of Decimal)
    Private m_strCompanyExoAccNo As String
    Private m_strCompanyConsumerKey As String
    Private m_strCompanyConsumerSecret As String
    Private m_strCompanyABN As String
    Private m_blnCompanyEnableBatchLot As Nullable(Of Boolean)
    Private m_intFreightCompanyID As Nullable(Of Integer)
    Private m_strVendorNo As String
    Private m_strVendorName As String
    Private m_strSalesForceAccountSFID As String
    Private m_strSaleManager As String
    Private m_blnExcludeEmailInvoice As Nullable(Of Boolean)
    Private m_strCompanyCurrencyCode As String
    Private m_blnIsDistributionCentre As Nullable(Of Boolean)
    Private m_intPaymentTermID As Nullable(Of Integer)
    Private m_intIncotermID As Nullable(Of Integer)
    Private m_intMinDeliveryDays As Nullable(Of Integer)
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' This holds one SQL Server bracket-quoted column name per persisted field, listed in the same
    ''' order as the fields above. The brackets let names that clash with reserved words still
    ''' parse. m_blnIsNew and m_blnIsDirty have no entry. Adding a column needs a field, a property
    ''' and an entry here.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[CompanyID]", "[SuburbID]", "[CompanyName]", "[CompanyAddress]", "[StateID]", "[CompanyPricingLevel]", "[CompanyInactive]", "[CompanyWebsite]", "[CompanyTruckRunNo]", "[CompanyDeliveryPriority]", "[CompanyTerminalNo]", "[CompanyTypeID]", "[CompanyCode]", "[CompanyPostalAddress]", "[CompanyStatus]", "[CompanyEditDate]", "[CompanyRebate]", "[GroupID]", "[CompanyCreditDays]", "[CompanyRequiresOrderNo]", "[CompanyEmailAddress]", "[CompanyFax]", "[CompanyTel]", "[CompanyCustomText3]", "[CompanyCustomText2]", "[CompanyCustomText1]", "[CompanyCustomText5]", "[CompanyCustomText4]", "[CompanyStandingOrderNoDate]", "[CompanyStandingOrderNo]", "[CompanyNote]", "[CompanyIsSynch]", "[CompanyIsEnableCarton]", "[HQID]", "[CompanyReferenceCode]", "[HooksOnLoan]", "[CompanyDiscount]", "[CompanyOrderNote]", "[CompanySalesNote]", "[CompanyEntity]", "[CompanyPostcode]", "[CompanyContact]", "[CountryID]", "[ExcludeExport]", "[CompanyNotifyBackOrder]", "[CompanyReqCtnPacking]", "[SiteID]", "[CompanyModified]", "[CompanyEmailOnExport]", "[CompanyMargin]", "[CompanyExoAccNo]", "[CompanyConsumerKey]", "[CompanyConsumerSecret]", "[CompanyABN]", "[CompanyEnableBatchLot]", "[FreightCompanyID]", "[VendorNo]", "[VendorName]", "[SalesForceAccountSFID]", "[SaleManager]", "[ExcludeEmailInvoice]", "[CompanyCurrencyCode]", "[IsDistributionCentre]", "[PaymentTermID]", "[IncotermID]", "[MinDeliveryDays]"}

#Region "Public Properties"
    Public Property CompanyID() As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal value As Integer)
            ' Unlike every other setter, this one never sets m_blnIsDirty. Assigning the key
            ' raises PropertyChanged but is not counted as an unsaved edit. A block copied from
            ' here for a new property would silently drop the dirty flag.
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    Public Property SuburbID() As Integer
        Get
            Return m_intSuburbID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intSuburbID, value) Then
                m_intSuburbID = value
                ' The field is stored before the flag and the event. Handlers that read the
                ' property or the dirty state during PropertyChanged already see the new value.
                ' Because of the equality check, a bound control pushing back the same value does
                ' not raise the event again or mark the record dirty.
                m_blnIsDirty = True
                ' The name passed here must match the property name exactly. Renaming the property
                ' without updating this literal leaves listeners watching a name that is never
                ' raised.
                RaisePropertyChanged("SuburbID")
            End If
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return m_strCompanyName
        End Get
        Set(ByVal value As String)
            ' Object.Equals on String is ordinal and case-sensitive, and Nothing is not equal to
            ' "". Changing "abc" to "ABC", or Nothing to "", both mark the record dirty and raise
            ' the event.
            If Not Object.Equals(m_strCompanyName, value) Then
                m_strCompanyName = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyName")
            End If
        End Set
    End Property

    Public Property CompanyAddress() As String
        Get
            Return m_strCompanyAddress
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyAddress, value) Then
                m_strCompanyAddress = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyAddress")
            End If
        End Set
    End Property

    Public Property StateID() As Integer
        Get
            Return m_intStateID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intStateID, value) Then
                m_intStateID = value
                m_blnIsDirty = True
                RaisePropertyChanged("StateID")
            End If
        End Set
    End Property

    Public Property CompanyPricingLevel() As Short
        Get
            Return m_shtCompanyPricingLevel
        End Get
        Set(ByVal value As Short)
            ' Both values are boxed as Short, so the comparison is by value. Assigning the same
            ' level again neither marks the record dirty nor raises the event.
            If Not Object.Equals(m_shtCompanyPricingLevel, value) Then
                m_shtCompanyPricingLevel = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPricingLevel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is a plain Boolean, so an unset record reads as active (False). It has no third state,
    ''' unlike the Nullable(Of Boolean) flags below.
    ''' </summary>
    Public Property CompanyInactive() As Boolean
        Get
            Return m_blnCompanyInactive
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(m_blnCompanyInactive, value) Then
                m_blnCompanyInactive = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyInactive")
            End If
        End Set
    End Property

    Public Property CompanyWebsite() As String
        Get
            Return m_strCompanyWebsite
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyWebsite, value) Then
                m_strCompanyWebsite = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyWebsite")
            End If
        End Set
    End Property

    Public Property CompanyTruckRunNo() As Integer
        Get
            Return m_intCompanyTruckRunNo
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intCompanyTruckRunNo, value) Then
                m_intCompanyTruckRunNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTruckRunNo")
            End If
        End Set
    End Property

    Public Property CompanyDeliveryPriority() As Integer
        Get
            Return m_intCompanyDeliveryPriority
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intCompanyDeliveryPriority, value) Then
                m_intCompanyDeliveryPriority = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyDeliveryPriority")
            End If
        End Set
    End Property

    Public Property CompanyTerminalNo() As Long
        Get
            Return m_lngCompanyTerminalNo
        End Get
        Set(ByVal value As Long)
            ' This is a Long field, compared by value after boxing. Only a different number marks
            ' the record dirty.
            If Not Object.Equals(m_lngCompanyTerminalNo, value) Then
                m_lngCompanyTerminalNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTerminalNo")
            End If
        End Set
    End Property

    Public Property CompanyTypeID() As Short
        Get
            Return m_shtCompanyTypeID
        End Get
        Set(ByVal value As Short)
            If Not Object.Equals(m_shtCompanyTypeID, value) Then
                m_shtCompanyTypeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTypeID")
            End If
        End Set
    End Property

    Public Property CompanyCode() As String
        Get
            Return m_strCompanyCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyCode, value) Then
                m_strCompanyCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCode")
            End If
        End Set
    End Property

    Public Property CompanyPostalAddress() As String
        Get
            Return m_strCompanyPostalAddress
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyPostalAddress, value) Then
                m_strCompanyPostalAddress = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPostalAddress")
            End If
        End Set
    End Property

    Public Property CompanyStatus() As Nullable(Of Short)
        Get
            Return m_shtCompanyStatus
        End Get
        Set(ByVal value As Nullable(Of Short))
            ' Nothing and 0 are distinct states here. Moving from Nothing to 0 is recorded as a
            ' change and raises CompanyStatus.
            If Not Object.Equals(m_shtCompanyStatus, value) Then
                m_shtCompanyStatus = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStatus")
            End If
        End Set
    End Property

    Public Property CompanyEditDate() As Nullable(Of Date)
        Get
            Return m_dCompanyEditDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' Date equality compares ticks only. A value that differs just in DateTimeKind (Local
            ' versus Utc with the same ticks) is treated as equal and ignored.
            If Not Object.Equals(m_dCompanyEditDate, value) Then
                ' Changing this date marks the record dirty like any other field. Setting it to a
                ' new value while saving leaves the record flagged again.
                m_dCompanyEditDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEditDate")
            End If
        End Set
    End Property

    Public Property CompanyRebate() As Nullable(Of Decimal)
        Get
            Return m_decCompanyRebate
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            ' Object.Equals on Decimal compares numeric value, not scale. Changing 1.5 to 1.50
            ' therefore counts as no change: the record is not marked dirty and no event is
            ' raised.
            If Not Object.Equals(m_decCompanyRebate, value) Then
                m_decCompanyRebate = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyRebate")
            End If
        End Set
    End Property

    Public Property GroupID() As Nullable(Of Integer)
        Get
            Return m_intGroupID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(m_intGroupID, value) Then
                m_intGroupID = value
                m_blnIsDirty = True
                RaisePropertyChanged("GroupID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Credit days are held as text, so "30" and "30 " are different values. Each difference marks
    ''' the record dirty.
    ''' </summary>
    Public Property CompanyCreditDays() As String
        Get
            Return m_strCompanyCreditDays
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyCreditDays, value) Then
                m_strCompanyCreditDays = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCreditDays")
            End If
        End Set
    End Property

    Public Property CompanyRequiresOrderNo() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyRequiresOrderNo
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            ' A Nullable with no value boxes to Nothing, so Nothing to Nothing is equal and
            ' skipped. Nothing to False is a change. All three states are kept apart, and any move
            ' between them marks the record dirty.
            If Not Object.Equals(m_blnCompanyRequiresOrderNo, value) Then
                m_blnCompanyRequiresOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyRequiresOrderNo")
            End If
        End Set
    End Property

    Public Property CompanyEmailAddress() As String
        Get
            Return m_strCompanyEmailAddress
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyEmailAddress, value) Then
                m_strCompanyEmailAddress = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEmailAddress")
            End If
        End Set
    End Property

    Public Property CompanyFax() As String
        Get
            Return m_strCompanyFax
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyFax, value) Then
                m_strCompanyFax = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyFax")
            End If
        End Set
    End Property

    Public Property CompanyTel() As String
        Get
            Return m_strCompanyTel
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyTel, value) Then
                m_strCompanyTel = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTel")
            End If
        End Set
    End Property

    Public Property CompanyCustomText3() As String
        Get
            Return m_strCompanyCustomText3
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyCustomText3, value) Then
                m_strCompanyCustomText3 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText3")
            End If
        End Set
    End Property

    Public Property CompanyCustomText2() As String
        Get
            Return m_strCompanyCustomText2
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyCustomText2, value) Then
                m_strCompanyCustomText2 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText2")
            End If
        End Set
    End Property

    Public Property CompanyCustomText1() As String
        Get
            Return m_strCompanyCustomText1
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyCustomText1, value) Then
                m_strCompanyCustomText1 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText1")
            End If
        End Set
    End Property

    Public Property CompanyCustomText5() As String
        Get
            Return m_strCompanyCustomText5
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyCustomText5, value) Then
                m_strCompanyCustomText5 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText5")
            End If
        End Set
    End Property

    Public Property CompanyCustomText4() As String
        Get
            Return m_strCompanyCustomText4
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyCustomText4, value) Then
                m_strCompanyCustomText4 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText4")
            End If
        End Set
    End Property

    Public Property CompanyStandingOrderNoDate() As Nullable(Of Date)
        Get
            Return m_dCompanyStandingOrderNoDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not Object.Equals(m_dCompanyStandingOrderNoDate, value) Then
                m_dCompanyStandingOrderNoDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStandingOrderNoDate")
            End If
        End Set
    End Property

    Public Property CompanyStandingOrderNo() As String
        Get
            Return m_strCompanyStandingOrderNo
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyStandingOrderNo, value) Then
                m_strCompanyStandingOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStandingOrderNo")
            End If
        End Set
    End Property

    Public Property CompanyNote() As String
        Get
            Return m_strCompanyNote
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyNote, value) Then
                m_strCompanyNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyNote")
            End If
        End Set
    End Property

    Public Property CompanyIsSynch() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyIsSynch
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            ' Changing this flag also sets m_blnIsDirty. Updating it alone is enough to leave the
            ' record with unsaved edits.
            If Not Object.Equals(m_blnCompanyIsSynch, value) Then
                m_blnCompanyIsSynch = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyIsSynch")
            End If
        End Set
    End Property

    Public Property CompanyIsEnableCarton() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyIsEnableCarton
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyIsEnableCarton, value) Then
                m_blnCompanyIsEnableCarton = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyIsEnableCarton")
            End If
        End Set
    End Property

    Public Property HQID() As Nullable(Of Integer)
        Get
            Return m_intHQID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(m_intHQID, value) Then
                m_intHQID = value
                m_blnIsDirty = True
                RaisePropertyChanged("HQID")
            End If
        End Set
    End Property

    Public Property CompanyReferenceCode() As String
        Get
            Return m_strCompanyReferenceCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyReferenceCode, value) Then
                m_strCompanyReferenceCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyReferenceCode")
            End If
        End Set
    End Property

    Public Property HooksOnLoan() As Nullable(Of Integer)
        Get
            Return m_intHooksOnLoan
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(m_intHooksOnLoan, value) Then
                m_intHooksOnLoan = value
                m_blnIsDirty = True
                RaisePropertyChanged("HooksOnLoan")
            End If
        End Set
    End Property

    Public Property CompanyDiscount() As Nullable(Of Decimal)
        Get
            Return m_decCompanyDiscount
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            ' This is compared like CompanyRebate: by numeric value, ignoring scale, with Nothing
            ' kept distinct from 0.
            If Not Object.Equals(m_decCompanyDiscount, value) Then
                m_decCompanyDiscount = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyDiscount")
            End If
        End Set
    End Property

    Public Property CompanyOrderNote() As String
        Get
            Return m_strCompanyOrderNote
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyOrderNote, value) Then
                m_strCompanyOrderNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyOrderNote")
            End If
        End Set
    End Property

    Public Property CompanySalesNote() As String
        Get
            Return m_strCompanySalesNote
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanySalesNote, value) Then
                m_strCompanySalesNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanySalesNote")
            End If
        End Set
    End Property

    Public Property CompanyEntity() As String
        Get
            Return m_strCompanyEntity
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyEntity, value) Then
                m_strCompanyEntity = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEntity")
            End If
        End Set
    End Property

    Public Property CompanyPostcode() As String
        Get
            Return m_strCompanyPostcode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyPostcode, value) Then
                m_strCompanyPostcode = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPostcode")
            End If
        End Set
    End Property

    Public Property CompanyContact() As String
        Get
            Return m_strCompanyContact
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyContact, value) Then
                m_strCompanyContact = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyContact")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Guid.Empty is a value, not Nothing. Replacing Nothing with Guid.Empty is recorded as an
    ''' edit.
    ''' </summary>
    Public Property CountryID() As Nullable(Of Guid)
        Get
            Return m_gCountryID
        End Get
        Set(ByVal value As Nullable(Of Guid))
            If Not Object.Equals(m_gCountryID, value) Then
                m_gCountryID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CountryID")
            End If
        End Set
    End Property

    Public Property ExcludeExport() As Nullable(Of Boolean)
        Get
            Return m_blnExcludeExport
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnExcludeExport, value) Then
                m_blnExcludeExport = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExcludeExport")
            End If
        End Set
    End Property

    Public Property CompanyNotifyBackOrder() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyNotifyBackOrder
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyNotifyBackOrder, value) Then
                m_blnCompanyNotifyBackOrder = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyNotifyBackOrder")
            End If
        End Set
    End Property

    Public Property CompanyReqCtnPacking() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyReqCtnPacking
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyReqCtnPacking, value) Then
                m_blnCompanyReqCtnPacking = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyReqCtnPacking")
            End If
        End Set
    End Property

    Public Property SiteID() As Nullable(Of Integer)
        Get
            Return m_intSiteID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(m_intSiteID, value) Then
                m_intSiteID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SiteID")
            End If
        End Set
    End Property

    Public Property CompanyModified() As Nullable(Of Date)
        Get
            Return m_dCompanyModified
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' Writing this timestamp counts as an edit like any data field. Setting it to a new
            ' value marks the record dirty and raises PropertyChanged.
            If Not Object.Equals(m_dCompanyModified, value) Then
                m_dCompanyModified = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyModified")
            End If
        End Set
    End Property

    Public Property CompanyEmailOnExport() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyEmailOnExport
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyEmailOnExport, value) Then
                m_blnCompanyEmailOnExport = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEmailOnExport")
            End If
        End Set
    End Property

    Public Property CompanyMargin() As Nullable(Of Decimal)
        Get
            Return m_decCompanyMargin
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            ' This is compared like CompanyRebate: 0.10 and 0.1 are equal, but Nothing and 0 are
            ' not.
            If Not Object.Equals(m_decCompanyMargin, value) Then
                m_decCompanyMargin = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyMargin")
            End If
        End Set
    End Property

    Public Property CompanyExoAccNo() As String
        Get
            Return m_strCompanyExoAccNo
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyExoAccNo, value) Then
                m_strCompanyExoAccNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyExoAccNo")
            End If
        End Set
    End Property

    Public Property CompanyConsumerKey() As String
        Get
            Return m_strCompanyConsumerKey
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyConsumerKey, value) Then
                m_strCompanyConsumerKey = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyConsumerKey")
            End If
        End Set
    End Property

    Public Property CompanyConsumerSecret() As String
        Get
            Return m_strCompanyConsumerSecret
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyConsumerSecret, value) Then
                m_strCompanyConsumerSecret = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyConsumerSecret")
            End If
        End Set
    End Property

    Public Property CompanyABN() As String
        Get
            Return m_strCompanyABN
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyABN, value) Then
                m_strCompanyABN = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyABN")
            End If
        End Set
    End Property

    Public Property CompanyEnableBatchLot() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyEnableBatchLot
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyEnableBatchLot, value) Then
                m_blnCompanyEnableBatchLot = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEnableBatchLot")
            End If
        End Set
    End Property

    Public Property FreightCompanyID() As Nullable(Of Integer)
        Get
            Return m_intFreightCompanyID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(m_intFreightCompanyID, value) Then
                m_intFreightCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("FreightCompanyID")
            End If
        End Set
    End Property

    Public Property VendorNo() As String
        Get
            Return m_strVendorNo
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strVendorNo, value) Then
                m_strVendorNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorNo")
            End If
        End Set
    End Property

    Public Property VendorName() As String
        Get
            Return m_strVendorName
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strVendorName, value) Then
                m_strVendorName = value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorName")
            End If
        End Set
    End Property

    Public Property SalesForceAccountSFID() As String
        Get
            Return m_strSalesForceAccountSFID
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strSalesForceAccountSFID, value) Then
                m_strSalesForceAccountSFID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SalesForceAccountSFID")
            End If
        End Set
    End Property

    Public Property SaleManager() As String
        Get
            Return m_strSaleManager
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strSaleManager, value) Then
                m_strSaleManager = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleManager")
            End If
        End Set
    End Property

    Public Property ExcludeEmailInvoice() As Nullable(Of Boolean)
        Get
            Return m_blnExcludeEmailInvoice
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnExcludeEmailInvoice, value) Then
                m_blnExcludeEmailInvoice = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExcludeEmailInvoice")
            End If
        End Set
    End Property

    Public Property CompanyCurrencyCode() As String
        Get
            Return m_strCompanyCurrencyCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyCurrencyCode, value) Then
                m_strCompanyCurrencyCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCurrencyCode")
            End If
        End Set
    End Property

    Public Property IsDistributionCentre() As Nullable(Of Boolean)
        Get
            Return m_blnIsDistributionCentre
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnIsDistributionCentre, value) Then
                m_blnIsDistributionCentre = value
                m_blnIsDirty = True
                RaisePropertyChanged("IsDistributionCentre")
            End If
        End Set
    End Property

    Public Property PaymentTermID() As Nullable(Of Integer)
        Get
            Return m_intPaymentTermID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(m_intPaymentTermID, value) Then
                m_intPaymentTermID = value
                m_blnIsDirty = True
                RaisePropertyChanged("PaymentTermID")
            End If
        End Set
    End Property

    Public Property IncotermID() As Nullable(Of Integer)
        Get
            Return m_intIncotermID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(m_intIncotermID, value) Then
                m_intIncotermID = value
                m_blnIsDirty = True
                RaisePropertyChanged("IncotermID")
            End If
        End Set
    End Property

    Public Property MinDeliveryDays() As Nullable(Of Integer)
        Get
            Return m_intMinDeliveryDays
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Nothing and 0 are separate states. Moving between them marks the record dirty and
            ' raises MinDeliveryDays.
            If Not Object.Equals(m_intMinDeliveryDays, value) Then
                m_intMinDeliveryDays = value
                m_blnIsDirty = True
                RaisePropertyChanged("MinDeliveryDays")
            End If
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Only m_blnIsNew is set here. m_blnIsDirty starts False and every field holds its type
    ''' default (0, False or Nothing). A fresh record becomes dirty only after a setter receives a
    ''' different value. For example, setting SuburbID to 0 or CompanyName to Nothing on a new
    ''' record changes nothing.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

End Class

#Region "Public Methods"
#End Region

#Region "New"

#End Region

#Region "Public Enumerables"


#End Region
