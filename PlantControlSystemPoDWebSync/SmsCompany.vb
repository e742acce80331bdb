' Maps rows of the [Company] table to SmsCompany objects that track their own changes, and moves
' them between memory and the database over an open SqlConnection and an optional SqlTransaction
' supplied by the caller. Reads go through CreateSelect and the positional reader constructor, or
' through the Ordinals-based constructor when columns are located by name. Single records are
' written with parameterised INSERT, UPDATE or DELETE commands, chosen from the m_blnIsNew and
' m_blnIsDirty flags. Lists are written in bulk: rows are copied into a session temp table named
' #Source with SqlBulkCopy, a MERGE or a joined DELETE then runs against [Company], and the temp
' table is dropped afterwards. Most operations come in a blocking form and an Async form that
' follow the same steps.
Imports Valtatia.Logging
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System
Imports System.Data
Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq

Partial Public Class SmsCompany
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Raised through RaisePropertyChanged by each property setter, and only when the stored value
    ''' actually changes. Save, SaveAsync and the merge result readers also trigger it, because they
    ''' assign a database-assigned key through the CompanyID property.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Command timeout in seconds, applied to every SqlCommand built in this class, including the
    ''' temp-table CREATE and DROP statements. The SqlBulkCopy uploads do not set it and keep their
    ''' own BulkCopyTimeout.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30
    ''' <summary>
    ''' Name of the extra BIT column that carries each record's dirty flag into #Source.
    ''' CreateBulkMergeTable uses it as a DataTable column name and CreateBulkMerge uses it in the
    ''' WHEN MATCHED condition. The two temp-table CREATE strings spell the name out literally, so
    ''' they must match this constant or the bulk copy mapping and the MERGE fail.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Primary key of the row. A record made with New() holds 0 here until an insert or a merge
    ''' writes the database-assigned value back through the CompanyID property.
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
    ''' <summary>
    ''' Every field from this one down to m_intMinDeliveryDays may be empty. Reads turn DBNull into
    ''' Nothing or into an empty Nullable, and each write path turns Nothing back into DBNull. The
    ''' thirteen fields above this one are read without a DBNull test.
    ''' </summary>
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
    ''' <summary>
    ''' True only for records built with the public New(); both reader constructors leave it False.
    ''' Save and SaveAsync use it to choose INSERT over UPDATE, Delete skips the database while it
    ''' is set, and a successful single save or bulk merge clears it.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every property setter except CompanyID's whenever a value changes, and cleared by a
    ''' successful save or merge. It decides whether Save sends an UPDATE and whether the list Save
    ''' includes the record. SetRowMerge also copies it into the __MODIFIED__ column that gates the
    ''' MERGE update branch.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' The 66 column names in brackets, in the same order as CreateSelect's column list and the
    ''' positional reader constructor's ordinals 0 to 65, so index n here names reader column n.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[CompanyID]", "[SuburbID]", "[CompanyName]", "[CompanyAddress]", "[StateID]", "[CompanyPricingLevel]", "[CompanyInactive]", "[CompanyWebsite]", "[CompanyTruckRunNo]", "[CompanyDeliveryPriority]", "[CompanyTerminalNo]", "[CompanyTypeID]", "[CompanyCode]", "[CompanyPostalAddress]", "[CompanyStatus]", "[CompanyEditDate]", "[CompanyRebate]", "[GroupID]", "[CompanyCreditDays]", "[CompanyRequiresOrderNo]", "[CompanyEmailAddress]", "[CompanyFax]", "[CompanyTel]", "[CompanyCustomText3]", "[CompanyCustomText2]", "[CompanyCustomText1]", "[CompanyCustomText5]", "[CompanyCustomText4]", "[CompanyStandingOrderNoDate]", "[CompanyStandingOrderNo]", "[CompanyNote]", "[CompanyIsSynch]", "[CompanyIsEnableCarton]", "[HQID]", "[CompanyReferenceCode]", "[HooksOnLoan]", "[CompanyDiscount]", "[CompanyOrderNote]", "[CompanySalesNote]", "[CompanyEntity]", "[CompanyPostcode]", "[CompanyContact]", "[CountryID]", "[ExcludeExport]", "[CompanyNotifyBackOrder]", "[CompanyReqCtnPacking]", "[SiteID]", "[CompanyModified]", "[CompanyEmailOnExport]", "[CompanyMargin]", "[CompanyExoAccNo]", "[CompanyConsumerKey]", "[CompanyConsumerSecret]", "[CompanyABN]", "[CompanyEnableBatchLot]", "[FreightCompanyID]", "[VendorNo]", "[VendorName]", "[SalesForceAccountSFID]", "[SaleManager]", "[ExcludeEmailInvoice]", "[CompanyCurrencyCode]", "[IsDistributionCentre]", "[PaymentTermID]", "[IncotermID]", "[MinDeliveryDays]"}

#Region "Public Properties"
    ''' <summary>
    ''' Unlike the other setters, this one does not mark the record dirty. Giving a loaded record a
    ''' new CompanyID and calling Save therefore sends no UPDATE unless another property changed
    ''' too. Save, SaveAsync and the merge result readers assign through this property, so the
    ''' change event fires when a database-assigned key arrives.
    ''' </summary>
    Public Property CompanyID() As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setters below follow this pattern: they compare the old and new value with Object.Equals
    ''' and, only when they differ, store the value, set m_blnIsDirty and raise PropertyChanged with
    ''' the property's name. Reassigning the current value does nothing. For example, setting
    ''' SuburbID to 5 when it already holds 5 fires no event and leaves the dirty flag as it was.
    ''' </summary>
    Public Property SuburbID() As Integer
        Get
            Return m_intSuburbID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intSuburbID, value) Then
                m_intSuburbID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SuburbID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Strings compare ordinally and case-sensitively through Object.Equals, so changing "abc" to
    ''' "ABC" marks the record dirty, while assigning Nothing over Nothing does not. The value is
    ''' sent as VARCHAR by the insert and update commands and is staged as VARCHAR(MAX) in #Source.
    ''' </summary>
    Public Property CompanyName() As String
        Get
            Return m_strCompanyName
        End Get
        Set(ByVal value As String)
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

    ''' <summary>
    ''' Short maps to SMALLINT in the parameters and in #Source, so every Short value fits without
    ''' conversion. The positional constructor casts ordinal 5 straight to Short, so that column
    ''' must not be NULL.
    ''' </summary>
    Public Property CompanyPricingLevel() As Short
        Get
            Return m_shtCompanyPricingLevel
        End Get
        Set(ByVal value As Short)
            If Not Object.Equals(m_shtCompanyPricingLevel, value) Then
                m_shtCompanyPricingLevel = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPricingLevel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean maps to BIT. This column is read without a DBNull test, so the query must return 0
    ''' or 1 for it in every row.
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

    ''' <summary>
    ''' Held as Long and sent as BIGINT. The positional reader constructor casts column 10 straight
    ''' to Long, so that column must not be NULL.
    ''' </summary>
    Public Property CompanyTerminalNo() As Long
        Get
            Return m_lngCompanyTerminalNo
        End Get
        Set(ByVal value As Long)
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

    ''' <summary>
    ''' Nullable setters treat an empty value as equal only to another empty value. Nothing over
    ''' Nothing is no change, but Nothing to 0 or 0 to Nothing marks the record dirty, and the two
    ''' are stored differently: DBNull versus 0.
    ''' </summary>
    Public Property CompanyStatus() As Nullable(Of Short)
        Get
            Return m_shtCompanyStatus
        End Get
        Set(ByVal value As Nullable(Of Short))
            If Not Object.Equals(m_shtCompanyStatus, value) Then
                m_shtCompanyStatus = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStatus")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sent and staged as DATETIME, which rounds times to steps of about 1/300 of a second and
    ''' cannot hold Date.MinValue. A value read back after saving may therefore differ slightly from
    ''' the one that was assigned.
    ''' </summary>
    Public Property CompanyEditDate() As Nullable(Of Date)
        Get
            Return m_dCompanyEditDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not Object.Equals(m_dCompanyEditDate, value) Then
                m_dCompanyEditDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEditDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sent as SmallMoney and staged as SMALLMONEY, which keeps four decimal places and a range of
    ''' about plus or minus 214,748. For example, 1.23456 is stored with four decimals, and a value
    ''' outside the range makes the command fail.
    ''' </summary>
    Public Property CompanyRebate() As Nullable(Of Decimal)
        Get
            Return m_decCompanyRebate
        End Get
        Set(ByVal value As Nullable(Of Decimal))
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
    ''' Kept as text rather than a number: it is read, stored and sent as VARCHAR, so any numeric
    ''' meaning is up to the callers.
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

    ''' <summary>
    ''' Nullable Booleans have three states. True, False and Nothing are each distinct to the
    ''' setter, and Nothing is written as NULL rather than as False.
    ''' </summary>
    Public Property CompanyRequiresOrderNo() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyRequiresOrderNo
        End Get
        Set(ByVal value As Nullable(Of Boolean))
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

    ''' <summary>
    ''' Nullable Integer: 0 and Nothing are different values here, both to the setter's change test
    ''' and in the database, where Nothing becomes NULL.
    ''' </summary>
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

    ''' <summary>
    ''' Uses the same SMALLMONEY handling as CompanyRebate, keeping four decimal places in both the
    ''' single-record parameters and the bulk temp table.
    ''' </summary>
    Public Property CompanyDiscount() As Nullable(Of Decimal)
        Get
            Return m_decCompanyDiscount
        End Get
        Set(ByVal value As Nullable(Of Decimal))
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
    ''' Held as Nullable(Of Guid) and sent as UNIQUEIDENTIFIER. An empty value reaches the database
    ''' as NULL.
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

    ''' <summary>
    ''' No code in this class sets this value when other properties change. It is written exactly as
    ''' the caller left it, so stamping it is the caller's job.
    ''' </summary>
    Public Property CompanyModified() As Nullable(Of Date)
        Get
            Return m_dCompanyModified
        End Get
        Set(ByVal value As Nullable(Of Date))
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

    ''' <summary>
    ''' Staged in #Source as DECIMAL(29,9), so bulk writes keep at most nine decimal places. The
    ''' single-record commands send it as SqlDbType.Decimal with no explicit precision or scale.
    ''' </summary>
    Public Property CompanyMargin() As Nullable(Of Decimal)
        Get
            Return m_decCompanyMargin
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            If Not Object.Equals(m_decCompanyMargin, value) Then
                m_decCompanyMargin = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyMargin")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Several strings from here on (this one, CompanyConsumerKey, CompanyConsumerSecret,
    ''' CompanyABN, VendorNo, VendorName and SalesForceAccountSFID) are NVARCHAR in the parameters
    ''' and in #Source. They can keep characters that the VARCHAR columns might not represent in the
    ''' database's code page.
    ''' </summary>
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

    ''' <summary>
    ''' Last mapped column. It is ordinal 65 in the SELECT, SetParamsUpdate parameter 65,
    ''' SetParamsInsert parameter 64, and the last data column before __MODIFIED__ in the merge
    ''' DataTable.
    ''' </summary>
    Public Property MinDeliveryDays() As Nullable(Of Integer)
        Get
            Return m_intMinDeliveryDays
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(m_intMinDeliveryDays, value) Then
                m_intMinDeliveryDays = value
                m_blnIsDirty = True
                RaisePropertyChanged("MinDeliveryDays")
            End If
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Creates an unsaved record: m_blnIsNew is True and every field holds its type's default.
    ''' CompanyID is therefore 0, and the non-nullable columns would be saved as 0, False or Nothing
    ''' unless they are set first.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub


#Region "Member Variables"

#End Region

#Region "Constructors"

	''' <summary>
	''' Fills every field from the reader's current row by position only, expecting CreateSelect's
	''' column order. A SELECT with another column order fills the wrong fields or fails a cast.
	''' Records built here count as existing ones: m_blnIsNew and m_blnIsDirty stay False.
	''' LoadFromCommand, LoadFromCommandList and their Async forms use this constructor.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)
		' Ordinals 0 to 12 are cast without a DBNull test, so the query must return values in
		' those columns for every row.
		m_intCompanyID = CType(drReader.Item(0), Integer)
		m_intSuburbID = CType(drReader.Item(1), Integer)
		m_strCompanyName = CType(drReader.Item(2), String)
		m_strCompanyAddress = CType(drReader.Item(3), String)
		m_intStateID = CType(drReader.Item(4), Integer)

		m_shtCompanyPricingLevel = CType(drReader.Item(5), Short)
		m_blnCompanyInactive = CType(drReader.Item(6), Boolean)
		m_strCompanyWebsite = CType(drReader.Item(7), String)
		m_intCompanyTruckRunNo = CType(drReader.Item(8), Integer)
		m_intCompanyDeliveryPriority = CType(drReader.Item(9), Integer)
		m_lngCompanyTerminalNo = CType(drReader.Item(10), Long)
		m_shtCompanyTypeID = CType(drReader.Item(11), Short)
		m_strCompanyCode = CType(drReader.Item(12), String)
		' The DBNull test yields Nothing, which the String cast keeps as Nothing. The column's
		' value is read only when it is not DBNull.
		m_strCompanyPostalAddress = CType(If(drReader.IsDBNull(13), Nothing, drReader.Item(13)), String)
		' New Short?() gives an empty Nullable. Writing Nothing here instead would type the If
		' expression as Short and turn DBNull into 0, so this form keeps NULL distinct from zero.
		' The same applies to each nullable value column below.
		m_shtCompanyStatus = If(drReader.IsDBNull(14), New Short?(), CType(drReader.Item(14), Short))
		m_dCompanyEditDate = If(drReader.IsDBNull(15), New Date?(), CType(drReader.Item(15), Date))
		m_decCompanyRebate = If(drReader.IsDBNull(16), New Decimal?(), CType(drReader.Item(16), Decimal))
		m_intGroupID = If(drReader.IsDBNull(17), New Integer?(), CType(drReader.Item(17), Integer))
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


#Region " Class Member Declarations "

#End Region

    ''' <summary>
    ''' Public constructor that builds a record from a reader whose columns were located by name in
    ''' an Ordinals instance. The query may return any subset of columns, in any order, possibly
    ''' with a name prefix. A field whose ordinal is -1 keeps its default. As with the positional
    ''' constructor, m_blnIsNew stays False, so the record counts as already stored.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlClient.SqlDataReader, ByVal oOrdinals As Ordinals)
        With Me
            ' -1 is what List.IndexOf returned in Ordinals when no column had that name; any other
            ' value is a valid reader ordinal.
            If oOrdinals.FieldCompanyID > -1 Then
                ' The reader returns Object, which is assigned straight to the typed field through
                ' an implicit late-bound conversion. The first thirteen columns here take the
                ' value as it is, with no DBNull test.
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
                ' String columns from here on map DBNull to Nothing before the implicit conversion
                ' to String.
                .m_strCompanyPostalAddress = If(drReader.IsDBNull(oOrdinals.FieldCompanyPostalAddress) = True, Nothing, drReader(oOrdinals.FieldCompanyPostalAddress))
            End If
            If oOrdinals.FieldCompanyStatus > -1 Then
                ' Casting to Short? types the If expression as Nullable, so the Nothing branch
                ' yields an empty value rather than 0. Each nullable value column below uses the
                ' same pattern.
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
    ''' Raises PropertyChanged with the given name. The setters pass their property's name as a
    ''' string literal, so renaming a property also means changing that string.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub
#End Region


#Region " Class Members "

#End Region

    ''' <summary>
    ''' Copies the fields into the parameters created by CreateInsert, by index, so index n must
    ''' match the nth Parameters.Add call there. CompanyID is not sent, because the INSERT omits it
    ''' and reads the new value back through OUTPUT.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' Index 0 is SuburbID here but CompanyID in SetParamsUpdate; the two lists are offset by
        ' one.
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
        ' Nothing becomes DBNull.Value so the parameter sends SQL NULL. SqlClient treats a
        ' parameter whose Value is Nothing as not supplied, which a parameterised statement
        ' rejects.
        scCommand.Parameters(12).Value = If(m_strCompanyPostalAddress Is Nothing, DBNull.Value, CType(m_strCompanyPostalAddress, Object))
        ' An empty Nullable becomes DBNull. A filled one is unwrapped with .Value and boxed, so
        ' the SmallInt parameter receives a plain Short.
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
        scCommand.Parameters(64).Value = If(m_intMinDeliveryDays.HasValue, CType(m_intMinDeliveryDays.Value, Object), DBNull.Value)
    End Sub


#Region " Parameters for Update Method"

    Protected Sub SetParamsUpdate(ByVal scCommand As System.Data.SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = Me.m_intCompanyID
        scCommand.Parameters(1).Value = Me.m_intSuburbID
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
        ' The two-argument If returns the string when it is not Nothing and DBNull.Value
        ' otherwise, the same result SetParamsInsert gets with an explicit Is Nothing test.
        scCommand.Parameters(13).Value = If(Me.m_strCompanyPostalAddress, DBNull.Value)
        ' The three-argument If yields Object here. Boxing a filled Short? stores the plain Short,
        ' so the result matches the insert path's explicit .Value unwrapping.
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

    Protected Sub SetParamsDelete(ByVal scCommand As System.Data.SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = Me.m_intCompanyID
    End Sub

#End Region


#Region "Methods - Protected"
	''' <summary>
	''' Writes one DataRow of the bulk merge table, by column index in CreateBulkMergeTable's order:
	''' 0 is CompanyID, 1 to 65 are the data columns and 66 is the __MODIFIED__ flag. A new record
	''' contributes CompanyID 0, which the MERGE treats as unmatched unless a row with key 0 exists.
	''' </summary>
	Protected Sub SetRowMerge(ByVal drRow As DataRow)
		drRow.Item(0) = m_intCompanyID
		drRow.Item(1) = m_intSuburbID
		drRow.Item(2) = m_strCompanyName
		drRow.Item(3) = m_strCompanyAddress
		drRow.Item(4) = m_intStateID
		drRow.Item(5) = m_shtCompanyPricingLevel
		drRow.Item(6) = m_blnCompanyInactive
		drRow.Item(7) = m_strCompanyWebsite
		drRow.Item(8) = m_intCompanyTruckRunNo
		drRow.Item(9) = m_intCompanyDeliveryPriority
		drRow.Item(10) = m_lngCompanyTerminalNo
		drRow.Item(11) = m_shtCompanyTypeID
		drRow.Item(12) = m_strCompanyCode
		drRow.Item(13) = If(m_strCompanyPostalAddress Is Nothing, DBNull.Value, CType(m_strCompanyPostalAddress, Object))
		' For a Nullable, Is Nothing is True when it holds no value. A filled one is boxed as its
		' underlying type, which the typed DataColumn accepts.
		drRow.Item(14) = If(m_shtCompanyStatus Is Nothing, DBNull.Value, CType(m_shtCompanyStatus, Object))
		drRow.Item(15) = If(m_dCompanyEditDate Is Nothing, DBNull.Value, CType(m_dCompanyEditDate, Object))
		drRow.Item(16) = If(m_decCompanyRebate Is Nothing, DBNull.Value, CType(m_decCompanyRebate, Object))
		drRow.Item(17) = If(m_intGroupID Is Nothing, DBNull.Value, CType(m_intGroupID, Object))
		drRow.Item(18) = If(m_strCompanyCreditDays Is Nothing, DBNull.Value, CType(m_strCompanyCreditDays, Object))
		drRow.Item(19) = If(m_blnCompanyRequiresOrderNo Is Nothing, DBNull.Value, CType(m_blnCompanyRequiresOrderNo, Object))
		drRow.Item(20) = If(m_strCompanyEmailAddress Is Nothing, DBNull.Value, CType(m_strCompanyEmailAddress, Object))
		drRow.Item(21) = If(m_strCompanyFax Is Nothing, DBNull.Value, CType(m_strCompanyFax, Object))
		drRow.Item(22) = If(m_strCompanyTel Is Nothing, DBNull.Value, CType(m_strCompanyTel, Object))
		drRow.Item(23) = If(m_strCompanyCustomText3 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText3, Object))
		drRow.Item(24) = If(m_strCompanyCustomText2 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText2, Object))
		drRow.Item(25) = If(m_strCompanyCustomText1 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText1, Object))
		drRow.Item(26) = If(m_strCompanyCustomText5 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText5, Object))
		drRow.Item(27) = If(m_strCompanyCustomText4 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText4, Object))
		drRow.Item(28) = If(m_dCompanyStandingOrderNoDate Is Nothing, DBNull.Value, CType(m_dCompanyStandingOrderNoDate, Object))
		drRow.Item(29) = If(m_strCompanyStandingOrderNo Is Nothing, DBNull.Value, CType(m_strCompanyStandingOrderNo, Object))
		drRow.Item(30) = If(m_strCompanyNote Is Nothing, DBNull.Value, CType(m_strCompanyNote, Object))
		drRow.Item(31) = If(m_blnCompanyIsSynch Is Nothing, DBNull.Value, CType(m_blnCompanyIsSynch, Object))
		drRow.Item(32) = If(m_blnCompanyIsEnableCarton Is Nothing, DBNull.Value, CType(m_blnCompanyIsEnableCarton, Object))
		drRow.Item(33) = If(m_intHQID Is Nothing, DBNull.Value, CType(m_intHQID, Object))
		drRow.Item(34) = If(m_strCompanyReferenceCode Is Nothing, DBNull.Value, CType(m_strCompanyReferenceCode, Object))
		drRow.Item(35) = If(m_intHooksOnLoan Is Nothing, DBNull.Value, CType(m_intHooksOnLoan, Object))
		drRow.Item(36) = If(m_decCompanyDiscount Is Nothing, DBNull.Value, CType(m_decCompanyDiscount, Object))
		drRow.Item(37) = If(m_strCompanyOrderNote Is Nothing, DBNull.Value, CType(m_strCompanyOrderNote, Object))
		drRow.Item(38) = If(m_strCompanySalesNote Is Nothing, DBNull.Value, CType(m_strCompanySalesNote, Object))
		drRow.Item(39) = If(m_strCompanyEntity Is Nothing, DBNull.Value, CType(m_strCompanyEntity, Object))
		drRow.Item(40) = If(m_strCompanyPostcode Is Nothing, DBNull.Value, CType(m_strCompanyPostcode, Object))
		drRow.Item(41) = If(m_strCompanyContact Is Nothing, DBNull.Value, CType(m_strCompanyContact, Object))
		drRow.Item(42) = If(m_gCountryID Is Nothing, DBNull.Value, CType(m_gCountryID, Object))
		drRow.Item(43) = If(m_blnExcludeExport Is Nothing, DBNull.Value, CType(m_blnExcludeExport, Object))
		drRow.Item(44) = If(m_blnCompanyNotifyBackOrder Is Nothing, DBNull.Value, CType(m_blnCompanyNotifyBackOrder, Object))
		drRow.Item(45) = If(m_blnCompanyReqCtnPacking Is Nothing, DBNull.Value, CType(m_blnCompanyReqCtnPacking, Object))
		drRow.Item(46) = If(m_intSiteID Is Nothing, DBNull.Value, CType(m_intSiteID, Object))
		drRow.Item(47) = If(m_dCompanyModified Is Nothing, DBNull.Value, CType(m_dCompanyModified, Object))
		drRow.Item(48) = If(m_blnCompanyEmailOnExport Is Nothing, DBNull.Value, CType(m_blnCompanyEmailOnExport, Object))
		drRow.Item(49) = If(m_decCompanyMargin Is Nothing, DBNull.Value, CType(m_decCompanyMargin, Object))
		drRow.Item(50) = If(m_strCompanyExoAccNo Is Nothing, DBNull.Value, CType(m_strCompanyExoAccNo, Object))
		drRow.Item(51) = If(m_strCompanyConsumerKey Is Nothing, DBNull.Value, CType(m_strCompanyConsumerKey, Object))
		drRow.Item(52) = If(m_strCompanyConsumerSecret Is Nothing, DBNull.Value, CType(m_strCompanyConsumerSecret, Object))
		drRow.Item(53) = If(m_strCompanyABN Is Nothing, DBNull.Value, CType(m_strCompanyABN, Object))
		drRow.Item(54) = If(m_blnCompanyEnableBatchLot Is Nothing, DBNull.Value, CType(m_blnCompanyEnableBatchLot, Object))
		drRow.Item(55) = If(m_intFreightCompanyID Is Nothing, DBNull.Value, CType(m_intFreightCompanyID, Object))
		drRow.Item(56) = If(m_strVendorNo Is Nothing, DBNull.Value, CType(m_strVendorNo, Object))
		drRow.Item(57) = If(m_strVendorName Is Nothing, DBNull.Value, CType(m_strVendorName, Object))
		drRow.Item(58) = If(m_strSalesForceAccountSFID Is Nothing, DBNull.Value, CType(m_strSalesForceAccountSFID, Object))
		drRow.Item(59) = If(m_strSaleManager Is Nothing, DBNull.Value, CType(m_strSaleManager, Object))
		drRow.Item(60) = If(m_blnExcludeEmailInvoice Is Nothing, DBNull.Value, CType(m_blnExcludeEmailInvoice, Object))
		drRow.Item(61) = If(m_strCompanyCurrencyCode Is Nothing, DBNull.Value, CType(m_strCompanyCurrencyCode, Object))
		drRow.Item(62) = If(m_blnIsDistributionCentre Is Nothing, DBNull.Value, CType(m_blnIsDistributionCentre, Object))
		drRow.Item(63) = If(m_intPaymentTermID Is Nothing, DBNull.Value, CType(m_intPaymentTermID, Object))
		drRow.Item(64) = If(m_intIncotermID Is Nothing, DBNull.Value, CType(m_intIncotermID, Object))
		drRow.Item(65) = If(m_intMinDeliveryDays Is Nothing, DBNull.Value, CType(m_intMinDeliveryDays, Object))
		' Column 66 carries m_blnIsDirty. The MERGE updates a matched row only when this is True,
		' so a clean record that matches an existing row is left unchanged.
		drRow.Item(66) = m_blnIsDirty
	End Sub
	''' <summary>
	''' The delete table has only the CompanyID column, so the key is all that is copied.
	''' </summary>
	Protected Sub SetRowDelete(ByVal drRow As DataRow)
		drRow.Item(0) = m_intCompanyID
	End Sub
#End Region

#Region "Shared Methods - Public"
	''' <summary>
	''' Counts every row of [Company], because CreateCount gets no WHERE clause and no parameters.
	''' </summary>
	Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		Using scComm As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			' COUNT(*) returns an INT, so CInt only unboxes the scalar.
			Return CInt(LoadFromScalar(scComm))
		End Using
	End Function
	''' <summary>
	''' Returns every row in whatever order the server chooses, since no sort is passed. An empty
	''' table gives an empty list, not Nothing.
	''' </summary>
	Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of SmsCompany)
		Using scComm As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scComm)
		End Using
	End Function
	''' <summary>
	''' Returns the record with that key, or Nothing when no row matches.
	''' </summary>
	Public Shared Function LoadByID(ByVal intCompanyID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As SmsCompany

		' The key goes in as an Int parameter rather than into the SQL text, and CreateSelect
		' wraps the condition as WHERE ([CompanyID] = @CompanyID).
		Using scComm As SqlCommand = CreateSelect(New String() {"[CompanyID] = @CompanyID"}, New SqlParameter() {CreateParam("@CompanyID", Data.SqlDbType.Int, intCompanyID)}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scComm)
		End Using
	End Function
#End Region


#Region "Bulk Methods - Public"
	''' <summary>
	''' Writes this record alone: an INSERT when it was never saved, an UPDATE when it was loaded
	''' and is dirty, and nothing otherwise. The connection must already be open, because nothing
	''' here opens or closes it.
	''' </summary>
	Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		If m_blnIsNew Then
			Using scComm As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scComm)
				' ExecuteScalar returns the first column of the first row of SELECT * FROM
				' @Output, which is the key the database assigned. It is stored through the
				' property, so PropertyChanged for CompanyID fires before the flags are cleared.
				CompanyID = CType(scComm.ExecuteScalar(), Integer)
				' Flags are cleared only after the command succeeds. If it throws, the record
				' stays new and is inserted again on the next Save.
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf m_blnIsDirty Then
			' The UPDATE is keyed on m_intCompanyID and rewrites every data column, not just the
			' ones that changed.
			Using scComm As SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scComm)
				' The affected row count is discarded, and the flags below are cleared whether or
				' not a row matched the key.
				scComm.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If
	End Sub
	''' <summary>
	''' Deletes this record's row by key. A record that was never saved has no row, so the method
	''' returns without touching the database.
	''' </summary>
	Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		If m_blnIsNew Then Return

		Using scComm As SqlCommand = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(scComm)
			' The flags stay as they were after the delete, so the record still counts as loaded,
			' and a later Save would send an UPDATE only if the record is dirty.
			scComm.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Saves only the records that are new or dirty, using one temp-table upload and one MERGE with
	''' inserts and updates on and deletes off. Returns the counts the MERGE reported, and new
	''' records get their assigned keys written back by array index. An empty list, or one with no
	''' changes, runs the MERGE on an empty #Source and returns all zeros.
	''' </summary>
	Public Shared Function Save(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As SmsCompany.Changes

		Dim lstChanges As New LinkedList(Of SmsCompany)
		For Each itmRecord As SmsCompany In lstRecords
			' Clean loaded records are skipped, so they are neither uploaded nor counted; for
			' example, 5 loaded records of which 2 are dirty upload 2 rows.
			If itmRecord.m_blnIsNew OrElse itmRecord.m_blnIsDirty Then
				lstChanges.AddLast(itmRecord)
			End If
		Next

		' The array order fixes each record's __RecordIndex__ in #Source, and ProcessMerge uses
		' that index to find the record that receives an inserted key.
		Return BulkMerge(lstChanges.ToArray(), True, True, False, scConnection, stTransaction)
	End Function
	''' <summary>
	''' Makes [Company] match the list: rows whose key is not in the list are deleted, unmatched
	''' records are inserted, and matched records are updated only when dirty. Example: the table
	''' holds keys 1, 2 and 3, and the list holds a clean 1, a dirty 2 and a new record. Key 2 is
	''' updated, 3 is deleted, the new record is inserted and 1 is untouched, giving Changes(1, 1,
	''' 1) with Total 3. An empty list deletes every row in the table.
	''' </summary>
	Public Shared Function Sync(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As SmsCompany.Changes
		' The whole list is uploaded, clean records included, because the delete branch needs
		' every key that should survive.
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function
	''' <summary>
	''' Deletes the rows whose keys appear in the list and returns the number of rows the DELETE
	''' removed. Keys with no matching row are not counted, and the records' flags are left
	''' unchanged.
	''' </summary>
	Public Shared Function Delete(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
	End Function


	''' <summary>
	''' Shared path of the bulk Save and Sync. It creates #Source, uploads the records, runs the
	''' MERGE built from the three switches and counts its OUTPUT, then drops #Source. The temp
	''' table belongs to the connection's session, so every step must use the same connection and
	''' transaction.
	''' </summary>
	Private Shared Function BulkMerge(ByVal atRecords() As SmsCompany, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SmsCompany.Changes
		' Created before the Try. If the CREATE fails, for example because #Source already exists
		' on this session, the Finally is not entered and that existing table is left in place.
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Dim cgResults As Changes
		Try
			' Uploads every record in atRecords, in array order, into #Source.
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' No partition fields are passed, so the ON clause matches on CompanyID alone, and the
			' delete branch, when enabled, covers the whole [Company] table.
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				' ProcessMerge runs the MERGE, reads its OUTPUT rows and writes new keys into
				' atRecords.
				cgResults = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Finally
			' Runs on success and on failure, so the session is free for the next bulk call, which
			' creates a table with the same name.
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		' Reached only when the merge finished. Every uploaded record is marked saved, including
		' clean matched ones that the MERGE left unchanged. On an exception the flags stay as they
		' were.
		For Each itmRecord As SmsCompany In atRecords
			itmRecord.m_blnIsNew = False
			itmRecord.m_blnIsDirty = False
		Next

		Return cgResults
	End Function
	''' <summary>
	''' Copies only the keys into a one-column #Source and deletes the [Company] rows joined to
	''' them, returning the affected count. The records' flags are not touched, and #Source is
	''' dropped in the Finally whether or not the delete succeeds.
	''' </summary>
	Private Shared Function BulkDelete(ByVal atRecords() As SmsCompany, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try
			' The key-only DataTable is filled through SetRowDelete, one row per record; new
			' records are included with key 0.
			Using dtDelete As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow
				For Each itmRecord As SmsCompany In atRecords
					drRow = dtDelete.NewRow()
					itmRecord.SetRowDelete(drRow)
					dtDelete.Rows.Add(drRow)
				Next

				' The bulk copy runs inside the caller's transaction, so the staged keys are
				' visible to the DELETE that follows on the same connection.
				Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scBulk.DestinationTableName = "#Source"
					For Each dcColumn As DataColumn In dtDelete.Columns
						' Columns are mapped by name, so DataTable column names must equal the
						' #Source column names, while their order does not matter.
						scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next
					scBulk.WriteToServer(dtDelete)
				End Using
			End Using

			Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' ExecuteNonQuery returns the number of rows the joined DELETE removed; for
				' example, deleting keys 4 and 9 when only 4 exists returns 1.
				Return scMerge.ExecuteNonQuery()
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
	End Function

	''' <summary>
	''' Reads the MERGE's OUTPUT rows: column 0 is the resulting CompanyID, column 1 the action text
	''' and column 2 the source row's __RecordIndex__. It writes keys back into the matching array
	''' elements and tallies the three actions into a Changes value.
	''' </summary>
	Private Shared Function ProcessMerge(ByVal atRecords() As SmsCompany, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SmsCompany.Changes
		Dim intInsertCount As Integer, intUpdateCount As Integer, intDeleteCount As Integer

		' ExecuteReader runs the whole MERGE, and the final SELECT from @Output becomes the
		' reader's result set.
		Using drResult As SqlDataReader = scMerge.ExecuteReader()
			Try
				While drResult.Read()
					' Deleted rows have no source row, so column 2 is NULL and no record is
					' touched. Otherwise column 2 is the record's position in atRecords, since
					' #Source numbers rows from 0 in upload order. Example: a new record at index
					' 1 that receives key 57 yields (57, INSERT, 1), so atRecords(1).CompanyID
					' becomes 57. For updates the key is unchanged, so the setter fires no event.
					If Not drResult.IsDBNull(2) Then atRecords(CInt(drResult(2))).CompanyID = CInt(drResult(0))
					' MERGE reports INSERT, UPDATE or DELETE in $action. Lower-casing makes the
					' comparison independent of case, and any other text would simply not be
					' counted.
					Select Case CStr(drResult(1)).ToLower()
						Case "insert"
							intInsertCount = intInsertCount + 1
						Case "update"
							intUpdateCount = intUpdateCount + 1
						Case "delete"
							intDeleteCount = intDeleteCount + 1
					End Select
				End While
			Finally
				drResult.Close()
			End Try
		End Using

		' Total is computed inside the Changes constructor as the sum of the three counts.
		Return New Changes(intInsertCount, intUpdateCount, intDeleteCount)
	End Function
	''' <summary>
	''' Fills a DataTable shaped by CreateBulkMergeTable, one row per record in array order through
	''' SetRowMerge, then bulk-copies it into #Source inside the caller's transaction. #Source must
	''' already exist on this connection.
	''' </summary>
	Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As SmsCompany, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		Using dtMerge As DataTable = CreateBulkMergeTable()
			Dim drRow As DataRow
			For Each rRecord As SmsCompany In atRecords
				drRow = dtMerge.NewRow()
				rRecord.SetRowMerge(drRow)
				dtMerge.Rows.Add(drRow)
			Next

			Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scBulk.DestinationTableName = "#Source"
				For Each dcColumn As DataColumn In dtMerge.Columns
					' __RecordIndex__ has no DataTable column and so is not mapped; the server
					' fills it from its IDENTITY(0, 1) definition.
					scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				' Rows are sent in DataTable order. ProcessMerge assumes the identity numbers
				' follow that order when it maps OUTPUT rows back to array positions.
				scBulk.WriteToServer(dtMerge)
			End Using
		End Using
	End Sub
	''' <summary>
	''' Creates the session temp table the MERGE reads from. It has one column per data field, typed
	''' like the target columns, plus __RecordIndex__, numbered 0, 1, 2 and so on as rows arrive,
	''' and the NOT NULL __MODIFIED__ flag. Because its name starts with #, the table exists only
	''' for this connection's session.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		' These types govern conversion during the bulk copy and match the single-record parameter
		' types: VARCHAR(MAX) and NVARCHAR(MAX) accept any string length, SMALLMONEY keeps four
		' decimals and DATETIME rounds times. Because __MODIFIED__ is NOT NULL, every uploaded row
		' must carry the flag, which SetRowMerge always sets.
		Dim strQuery As String = "CREATE TABLE [#Source] ([CompanyID] INT, [SuburbID] INT, [CompanyName] VARCHAR(MAX), [CompanyAddress] VARCHAR(MAX), [StateID] INT, [CompanyPricingLevel] SMALLINT, [CompanyInactive] BIT, [CompanyWebsite] VARCHAR(MAX), [CompanyTruckRunNo] INT, [CompanyDeliveryPriority] INT, [CompanyTerminalNo] BIGINT, [CompanyTypeID] SMALLINT, [CompanyCode] VARCHAR(MAX), [CompanyPostalAddress] VARCHAR(MAX), [CompanyStatus] SMALLINT, [CompanyEditDate] DATETIME, [CompanyRebate] SMALLMONEY, [GroupID] INT, [CompanyCreditDays] VARCHAR(MAX), [CompanyRequiresOrderNo] BIT, [CompanyEmailAddress] VARCHAR(MAX), [CompanyFax] VARCHAR(MAX), [CompanyTel] VARCHAR(MAX), [CompanyCustomText3] VARCHAR(MAX), [CompanyCustomText2] VARCHAR(MAX), [CompanyCustomText1] VARCHAR(MAX), [CompanyCustomText5] VARCHAR(MAX), [CompanyCustomText4] VARCHAR(MAX), [CompanyStandingOrderNoDate] DATETIME, [CompanyStandingOrderNo] VARCHAR(MAX), [CompanyNote] VARCHAR(MAX), [CompanyIsSynch] BIT, [CompanyIsEnableCarton] BIT, [HQID] INT, [CompanyReferenceCode] VARCHAR(MAX), [HooksOnLoan] INT, [CompanyDiscount] SMALLMONEY, [CompanyOrderNote] VARCHAR(MAX), [CompanySalesNote] VARCHAR(MAX), [CompanyEntity] VARCHAR(MAX), [CompanyPostcode] VARCHAR(MAX), [CompanyContact] VARCHAR(MAX), [CountryID] UNIQUEIDENTIFIER, [ExcludeExport] BIT, [CompanyNotifyBackOrder] BIT, [CompanyReqCtnPacking] BIT, [SiteID] INT, [CompanyModified] DATETIME, [CompanyEmailOnExport] BIT, [CompanyMargin] DECIMAL(29,9), [CompanyExoAccNo] NVARCHAR(MAX), [CompanyConsumerKey] NVARCHAR(MAX), [CompanyConsumerSecret] NVARCHAR(MAX), [CompanyABN] NVARCHAR(MAX), [CompanyEnableBatchLot] BIT, [FreightCompanyID] INT, [VendorNo] NVARCHAR(MAX), [VendorName] NVARCHAR(MAX), [SalesForceAccountSFID] NVARCHAR(MAX), [SaleManager] VARCHAR(MAX), [ExcludeEmailInvoice] BIT, [CompanyCurrencyCode] VARCHAR(MAX), [IsDistributionCentre] BIT, [PaymentTermID] INT, [IncotermID] INT, [MinDeliveryDays] INT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

		Using scComm As New SqlCommand(strQuery, scConnection, stTransaction)
			scComm.CommandTimeout = SQLTIMEOUT
			scComm.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Creates the key-only #Source used by the blocking bulk delete.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Dim strQuery As String = "CREATE TABLE [#Source] ([CompanyID] INT)"

		Using scComm As New SqlCommand(strQuery, scConnection, stTransaction)
			scComm.CommandTimeout = SQLTIMEOUT
			scComm.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Removes #Source after a bulk call. The merge table and the delete table share this name, so
	''' only one of them can exist on a session at a time.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Dim strQuery As String = "DROP TABLE [#Source]"

		Using scComm As New SqlCommand(strQuery, scConnection, stTransaction)
			scComm.CommandTimeout = SQLTIMEOUT
			scComm.ExecuteNonQuery()
		End Using
	End Sub
#End Region


#Region " Public Constants "

#End Region

#Region " Protected Constants "

#End Region

#Region " Public Instance Properties "



#End Region

#Region " Shared Methods "

	''' <summary>
	''' Defines the in-memory rows for the merge upload. Column order must match the indices
	''' SetRowMerge writes (0 CompanyID, 1 to 65 data, 66 flag), and names must match #Source. The
	''' .NET types follow the SQL types, with Decimal used for both the SMALLMONEY and the DECIMAL
	''' columns.
	''' </summary>
	Private Shared Function CreateBulkMergeTable() As DataTable

		' The DataTable's own name plays no part in the copy, because DestinationTableName is set
		' to #Source explicitly.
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
	''' One Integer CompanyID column, filled by SetRowDelete and mapped by name onto the key-only
	''' #Source.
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

			' Returns the first column of the first row. For the COUNT(*) command that is always a
			' single Integer, even when the table is empty.
			Return scCommand.ExecuteScalar()

	End Function


	''' <summary>
	'''	Loads a SmsCompany record from the data reader.
	''' </summary>
	Protected Shared Function LoadFromCommand(ByVal scCommand As SqlClient.SqlCommand) As SmsCompany

			' Stays Nothing when the command returns no rows.
			Dim obj As SmsCompany = Nothing
			Using drdReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
				Try
					' Only the first row is read and any further rows are ignored, so the command
					' should select at most one record.
					If drdReader.Read() Then

						' Uses the positional constructor, so the command must select
						' CreateSelect's columns in CreateSelect's order.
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

			' Returns an empty list, not Nothing, when there are no rows.
			Dim lst As New List(Of SmsCompany)
			Using drdReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
				Try
					Do While drdReader.Read()

						' One record per row through the positional constructor, with the same
						' column-order rule as LoadFromCommand.
						lst.Add(new SmsCompany(drdReader))
					Loop
				Finally
					drdReader.Close()
				End Try
			End Using
			Return lst

	End Function


	Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of Object)

			' Awaited counterpart of LoadFromScalar, whose result GetCountAsync converts with
			' CInt.
			Return Await scCommand.ExecuteScalarAsync()

	End Function


	''' <summary>
	''' Same as LoadFromCommand, except that the reader is opened and advanced asynchronously; the
	''' field copying itself runs synchronously in the constructor.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of SmsCompany)

			Dim obj As SmsCompany = Nothing
			Using drdReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync()
				Try
					If Await drdReader.ReadAsync() Then

						obj = new SmsCompany(drdReader)
					End If
				Finally
					drdReader.Close()
				End Try
			End Using
			Return obj

	End Function


	''' <summary>
	''' Awaited counterpart of LoadFromCommandList: each row is fetched with ReadAsync before the
	''' positional constructor copies it.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of List(Of SmsCompany))

			Dim lst As New List(Of SmsCompany)
			Using drdReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync()
				Try
					Do While Await drdReader.ReadAsync()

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

			' The value is assigned as given. A caller that wants SQL NULL passes DBNull.Value,
			' since a Nothing value leaves the parameter unsupplied.
			Return New SqlParameter(strName, sdtType) With {.Value = objValue}

	End Function


	''' <summary>
	''' Creates an SqlCommand object that can be used
	'''	to execute a count based on the specified
	'''	where clause and parameters.
	''' </summary>
	Protected Shared Function CreateCount(ByVal astrWhere() As String, ByVal aspParams As SqlParameter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

			' Builds SELECT COUNT(*) FROM [Company] with optional conditions joined by AND;
			' GetCount and GetCountAsync pass none.
			Dim strCommand As String

			strCommand = "SELECT COUNT(*)" & vbCrLf & _
				"FROM [Company]"

			If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

				' Each string becomes one parenthesised condition, so {"A = @a", "B > 0"} yields
				' WHERE (A = @a), then a line break and AND (B > 0). The strings are inserted as
				' SQL text, and values belong in aspParams.
				strCommand &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
			End If

			Dim scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT

			' Parameters are added only when supplied; Nothing or an empty array leaves the
			' command with none.
			If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then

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

			' Passes -1 as the limit, which the full overload reads as no TOP clause.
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

			' A negative limit means no row limit. 0 is a real limit and produces TOP (0), which
			' returns no rows.
			If intLimit < 0 Then

				strCommand = "SELECT "
			Else

				' The limit is written into the SQL text as a number; for example, 25 gives SELECT
				' TOP (25) followed by the column list.
				strCommand = "SELECT TOP (" & intLimit & ") "
			End If

			' This column order is the contract with the positional reader constructor and
			' EscapedSelectFields: position n here is ordinal n there, so adding or moving a
			' column means changing all three.
			strCommand &= "[CompanyID], [SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [CompanyNote], [CompanyIsSynch], [CompanyIsEnableCarton], [HQID], [CompanyReferenceCode], [HooksOnLoan], [CompanyDiscount], [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [SiteID], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [VendorNo], [VendorName], [SalesForceAccountSFID], [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID], [IncotermID], [MinDeliveryDays]" & vbCrLf &
				"FROM [Company]"

			If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

				strCommand &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
			End If

			If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then

				' Sort strings are SQL text joined with commas, so {"[CompanyName]", "[CompanyID]
				' DESC"} gives ORDER BY [CompanyName], [CompanyID] DESC. Without them the row
				' order is up to the server.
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
			' The new key comes back through OUTPUT INSERTED into a table variable followed by a
			' final SELECT, which is what Save reads with ExecuteScalar. Sending OUTPUT into a
			' table variable also keeps the statement valid when [Company] has triggers, where a
			' bare OUTPUT clause is refused.
			strCommand = "DECLARE @Output TABLE([CompanyID] INT);" & vbCrLf &
				"INSERT INTO [Company] ([SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [CompanyNote], [CompanyIsSynch], [CompanyIsEnableCarton], [HQID], [CompanyReferenceCode], [HooksOnLoan], [CompanyDiscount], [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [SiteID], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [VendorNo], [VendorName], [SalesForceAccountSFID], [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID], [IncotermID], [MinDeliveryDays])" & vbCrLf &
				"OUTPUT INSERTED.[CompanyID] INTO @Output" & vbCrLf &
				"VALUES (@SuburbID, @CompanyName, @CompanyAddress, @StateID, @CompanyPricingLevel, @CompanyInactive, @CompanyWebsite, @CompanyTruckRunNo, @CompanyDeliveryPriority, @CompanyTerminalNo, @CompanyTypeID, @CompanyCode, @CompanyPostalAddress, @CompanyStatus, @CompanyEditDate, @CompanyRebate, @GroupID, @CompanyCreditDays, @CompanyRequiresOrderNo, @CompanyEmailAddress, @CompanyFax, @CompanyTel, @CompanyCustomText3, @CompanyCustomText2, @CompanyCustomText1, @CompanyCustomText5, @CompanyCustomText4, @CompanyStandingOrderNoDate, @CompanyStandingOrderNo, @CompanyNote, @CompanyIsSynch, @CompanyIsEnableCarton, @HQID, @CompanyReferenceCode, @HooksOnLoan, @CompanyDiscount, @CompanyOrderNote, @CompanySalesNote, @CompanyEntity, @CompanyPostcode, @CompanyContact, @CountryID, @ExcludeExport, @CompanyNotifyBackOrder, @CompanyReqCtnPacking, @SiteID, @CompanyModified, @CompanyEmailOnExport, @CompanyMargin, @CompanyExoAccNo, @CompanyConsumerKey, @CompanyConsumerSecret, @CompanyABN, @CompanyEnableBatchLot, @FreightCompanyID, @VendorNo, @VendorName, @SalesForceAccountSFID, @SaleManager, @ExcludeEmailInvoice, @CompanyCurrencyCode, @IsDistributionCentre, @PaymentTermID, @IncotermID, @MinDeliveryDays);" & vbCrLf &
				"SELECT * FROM @Output"

			Dim scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			' Parameters are added in the column order of the VALUES list, and SetParamsInsert
			' fills them by this index, so any reordering here must be repeated there. Only types
			' are set; sizes are left to the values.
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
	'''	to update this SmsCompany record.
	''' </summary>
	Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

			Dim strCommand As String
			' Rewrites every data column of the row with the matching key; this statement never
			' changes the key itself.
			strCommand = "UPDATE [Company]" & vbCrLf &
				"SET [SuburbID] = @SuburbID, [CompanyName] = @CompanyName, [CompanyAddress] = @CompanyAddress, [StateID] = @StateID, [CompanyPricingLevel] = @CompanyPricingLevel, [CompanyInactive] = @CompanyInactive, [CompanyWebsite] = @CompanyWebsite, [CompanyTruckRunNo] = @CompanyTruckRunNo, [CompanyDeliveryPriority] = @CompanyDeliveryPriority, [CompanyTerminalNo] = @CompanyTerminalNo, [CompanyTypeID] = @CompanyTypeID, [CompanyCode] = @CompanyCode, [CompanyPostalAddress] = @CompanyPostalAddress, [CompanyStatus] = @CompanyStatus, [CompanyEditDate] = @CompanyEditDate, [CompanyRebate] = @CompanyRebate, [GroupID] = @GroupID, [CompanyCreditDays] = @CompanyCreditDays, [CompanyRequiresOrderNo] = @CompanyRequiresOrderNo, [CompanyEmailAddress] = @CompanyEmailAddress, [CompanyFax] = @CompanyFax, [CompanyTel] = @CompanyTel, [CompanyCustomText3] = @CompanyCustomText3, [CompanyCustomText2] = @CompanyCustomText2, [CompanyCustomText1] = @CompanyCustomText1, [CompanyCustomText5] = @CompanyCustomText5, [CompanyCustomText4] = @CompanyCustomText4, [CompanyStandingOrderNoDate] = @CompanyStandingOrderNoDate, [CompanyStandingOrderNo] = @CompanyStandingOrderNo, [CompanyNote] = @CompanyNote, [CompanyIsSynch] = @CompanyIsSynch, [CompanyIsEnableCarton] = @CompanyIsEnableCarton, [HQID] = @HQID, [CompanyReferenceCode] = @CompanyReferenceCode, [HooksOnLoan] = @HooksOnLoan, [CompanyDiscount] = @CompanyDiscount, [CompanyOrderNote] = @CompanyOrderNote, [CompanySalesNote] = @CompanySalesNote, [CompanyEntity] = @CompanyEntity, [CompanyPostcode] = @CompanyPostcode, [CompanyContact] = @CompanyContact, [CountryID] = @CountryID, [ExcludeExport] = @ExcludeExport, [CompanyNotifyBackOrder] = @CompanyNotifyBackOrder, [CompanyReqCtnPacking] = @CompanyReqCtnPacking, [SiteID] = @SiteID, [CompanyModified] = @CompanyModified, [CompanyEmailOnExport] = @CompanyEmailOnExport, [CompanyMargin] = @CompanyMargin, [CompanyExoAccNo] = @CompanyExoAccNo, [CompanyConsumerKey] = @CompanyConsumerKey, [CompanyConsumerSecret] = @CompanyConsumerSecret, [CompanyABN] = @CompanyABN, [CompanyEnableBatchLot] = @CompanyEnableBatchLot, [FreightCompanyID] = @FreightCompanyID, [VendorNo] = @VendorNo, [VendorName] = @VendorName, [SalesForceAccountSFID] = @SalesForceAccountSFID, [SaleManager] = @SaleManager, [ExcludeEmailInvoice] = @ExcludeEmailInvoice, [CompanyCurrencyCode] = @CompanyCurrencyCode, [IsDistributionCentre] = @IsDistributionCentre, [PaymentTermID] = @PaymentTermID, [IncotermID] = @IncotermID, [MinDeliveryDays] = @MinDeliveryDays" & vbCrLf &
				"WHERE ([CompanyID] = @CompanyID)"

			Dim scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			' @CompanyID is added first, which makes it index 0 for SetParamsUpdate even though it
			' appears last in the SQL text; because parameters bind by name, the positions may
			' differ.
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
			' Removes the single row whose key is in @CompanyID, which SetParamsDelete fills.
			strCommand = "DELETE FROM [Company]" & vbCrLf &
				"WHERE [CompanyID] = @CompanyID"

			Dim scCommand As New SqlClient.SqlCommand(strCommand, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)

			Return scCommand

	End Function

#End Region


	Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		' Keys match when they are equal or both NULL; the uploaded key always comes from an
		' Integer field, so only equal keys match in practice. Several new records that all carry
		' key 0 are each inserted when no row has key 0. A target row matched by more than one
		' source row that qualifies for update makes the MERGE raise an error.
		Dim strSql As String = "DECLARE @Output TABLE([CompanyID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & "MERGE INTO [Company] AS d" & vbNewLine & "USING [#Source] AS s" & vbNewLine & "ON (((d.[CompanyID] IS NOT NULL AND s.[CompanyID] IS NOT NULL AND d.[CompanyID] = s.[CompanyID]) OR (d.[CompanyID] IS NULL AND s.[CompanyID] IS NULL)))" & vbNewLine
		If Not (astrPartitionFields Is Nothing) AndAlso astrPartitionFields.Length > 0 Then
			' Each partition field adds a condition such as d.[SiteID] = s.[SiteID] to the ON
			' clause, with names escaped by EscapeSqlName.
			strSql &= "AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
		End If
		If blnInsert Then
			' The insert branch has no __MODIFIED__ condition, so every unmatched source row is
			' inserted, dirty or not. CompanyID is omitted from the column list and comes from the
			' database.
			strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
			strSql &= "    THEN INSERT ([SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [CompanyNote], [CompanyIsSynch], [CompanyIsEnableCarton], [HQID], [CompanyReferenceCode], [HooksOnLoan], [CompanyDiscount], [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [SiteID], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [VendorNo], [VendorName], [SalesForceAccountSFID], [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID], [IncotermID], [MinDeliveryDays])" & vbNewLine
			strSql &= "    VALUES (s.[SuburbID], s.[CompanyName], s.[CompanyAddress], s.[StateID], s.[CompanyPricingLevel], s.[CompanyInactive], s.[CompanyWebsite], s.[CompanyTruckRunNo], s.[CompanyDeliveryPriority], s.[CompanyTerminalNo], s.[CompanyTypeID], s.[CompanyCode], s.[CompanyPostalAddress], s.[CompanyStatus], s.[CompanyEditDate], s.[CompanyRebate], s.[GroupID], s.[CompanyCreditDays], s.[CompanyRequiresOrderNo], s.[CompanyEmailAddress], s.[CompanyFax], s.[CompanyTel], s.[CompanyCustomText3], s.[CompanyCustomText2], s.[CompanyCustomText1], s.[CompanyCustomText5], s.[CompanyCustomText4], s.[CompanyStandingOrderNoDate], s.[CompanyStandingOrderNo], s.[CompanyNote], s.[CompanyIsSynch], s.[CompanyIsEnableCarton], s.[HQID], s.[CompanyReferenceCode], s.[HooksOnLoan], s.[CompanyDiscount], s.[CompanyOrderNote], s.[CompanySalesNote], s.[CompanyEntity], s.[CompanyPostcode], s.[CompanyContact], s.[CountryID], s.[ExcludeExport], s.[CompanyNotifyBackOrder], s.[CompanyReqCtnPacking], s.[SiteID], s.[CompanyModified], s.[CompanyEmailOnExport], s.[CompanyMargin], s.[CompanyExoAccNo], s.[CompanyConsumerKey], s.[CompanyConsumerSecret], s.[CompanyABN], s.[CompanyEnableBatchLot], s.[FreightCompanyID], s.[VendorNo], s.[VendorName], s.[SalesForceAccountSFID], s.[SaleManager], s.[ExcludeEmailInvoice], s.[CompanyCurrencyCode], s.[IsDistributionCentre], s.[PaymentTermID], s.[IncotermID], s.[MinDeliveryDays])" & vbNewLine
		End If
		If blnDelete Then
			If Not (astrPartitionFields Is Nothing) AndAlso astrPartitionFields.Length > 0 Then
				' With partitions, only target rows whose fields equal the @-parameters named
				' after those fields can be deleted; for example, field SiteID gives d.[SiteID] =
				' @SiteID. The returned command has no parameters attached, so the caller must add
				' them.
				strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
			Else
				' Without partitions, the delete branch applies to every [Company] row that no
				' #Source row matches.
				strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If
			strSql &= "    THEN DELETE" & vbNewLine
		End If
		If blnUpdate Then
			' The unqualified __MODIFIED__ column exists only in #Source, so it resolves to the
			' source row's flag. A clean matched row produces no action and no OUTPUT row.
			strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
			strSql &= "    THEN UPDATE SET d.[SuburbID] = s.[SuburbID], d.[CompanyName] = s.[CompanyName], d.[CompanyAddress] = s.[CompanyAddress], d.[StateID] = s.[StateID], d.[CompanyPricingLevel] = s.[CompanyPricingLevel], d.[CompanyInactive] = s.[CompanyInactive], d.[CompanyWebsite] = s.[CompanyWebsite], d.[CompanyTruckRunNo] = s.[CompanyTruckRunNo], d.[CompanyDeliveryPriority] = s.[CompanyDeliveryPriority], d.[CompanyTerminalNo] = s.[CompanyTerminalNo], d.[CompanyTypeID] = s.[CompanyTypeID], d.[CompanyCode] = s.[CompanyCode], d.[CompanyPostalAddress] = s.[CompanyPostalAddress], d.[CompanyStatus] = s.[CompanyStatus], d.[CompanyEditDate] = s.[CompanyEditDate], d.[CompanyRebate] = s.[CompanyRebate], d.[GroupID] = s.[GroupID], d.[CompanyCreditDays] = s.[CompanyCreditDays], d.[CompanyRequiresOrderNo] = s.[CompanyRequiresOrderNo], d.[CompanyEmailAddress] = s.[CompanyEmailAddress], d.[CompanyFax] = s.[CompanyFax], d.[CompanyTel] = s.[CompanyTel], d.[CompanyCustomText3] = s.[CompanyCustomText3], d.[CompanyCustomText2] = s.[CompanyCustomText2], d.[CompanyCustomText1] = s.[CompanyCustomText1], d.[CompanyCustomText5] = s.[CompanyCustomText5], d.[CompanyCustomText4] = s.[CompanyCustomText4], d.[CompanyStandingOrderNoDate] = s.[CompanyStandingOrderNoDate], d.[CompanyStandingOrderNo] = s.[CompanyStandingOrderNo], d.[CompanyNote] = s.[CompanyNote], d.[CompanyIsSynch] = s.[CompanyIsSynch], d.[CompanyIsEnableCarton] = s.[CompanyIsEnableCarton], d.[HQID] = s.[HQID], d.[CompanyReferenceCode] = s.[CompanyReferenceCode], d.[HooksOnLoan] = s.[HooksOnLoan], d.[CompanyDiscount] = s.[CompanyDiscount], d.[CompanyOrderNote] = s.[CompanyOrderNote], d.[CompanySalesNote] = s.[CompanySalesNote], d.[CompanyEntity] = s.[CompanyEntity], d.[CompanyPostcode] = s.[CompanyPostcode], d.[CompanyContact] = s.[CompanyContact], d.[CountryID] = s.[CountryID], d.[ExcludeExport] = s.[ExcludeExport], d.[CompanyNotifyBackOrder] = s.[CompanyNotifyBackOrder], d.[CompanyReqCtnPacking] = s.[CompanyReqCtnPacking], d.[SiteID] = s.[SiteID], d.[CompanyModified] = s.[CompanyModified], d.[CompanyEmailOnExport] = s.[CompanyEmailOnExport], d.[CompanyMargin] = s.[CompanyMargin], d.[CompanyExoAccNo] = s.[CompanyExoAccNo], d.[CompanyConsumerKey] = s.[CompanyConsumerKey], d.[CompanyConsumerSecret] = s.[CompanyConsumerSecret], d.[CompanyABN] = s.[CompanyABN], d.[CompanyEnableBatchLot] = s.[CompanyEnableBatchLot], d.[FreightCompanyID] = s.[FreightCompanyID], d.[VendorNo] = s.[VendorNo], d.[VendorName] = s.[VendorName], d.[SalesForceAccountSFID] = s.[SalesForceAccountSFID], d.[SaleManager] = s.[SaleManager], d.[ExcludeEmailInvoice] = s.[ExcludeEmailInvoice], d.[CompanyCurrencyCode] = s.[CompanyCurrencyCode], d.[IsDistributionCentre] = s.[IsDistributionCentre], d.[PaymentTermID] = s.[PaymentTermID], d.[IncotermID] = s.[IncotermID], d.[MinDeliveryDays] = s.[MinDeliveryDays]" & vbNewLine
		End If
		' For inserts and updates, INSERTED.[CompanyID] is the row's key. For deletes both it and
		' s.[__RecordIndex__] are NULL, which ProcessMerge uses to skip the write-back.
		strSql &= "OUTPUT INSERTED.[CompanyID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
		' The final SELECT returns the collected rows as the command's result set, read by
		' ProcessMerge or ProcessMergeAsync.
		strSql &= "SELECT * FROM @Output"
		Return New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	Private Shared Function CreateBulkDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
		' Deletes every [Company] row whose key appears in #Source and ignores keys that have no
		' row. The statement's affected count becomes the bulk delete's return value.
		Dim strSql As String = "DELETE d" & vbNewLine & "FROM [Company] d" & vbNewLine & "INNER JOIN [#Source] s ON (((d.[CompanyID] IS NOT NULL AND s.[CompanyID] IS NOT NULL AND d.[CompanyID] = s.[CompanyID]) OR (d.[CompanyID] IS NULL AND s.[CompanyID] IS NULL)))"
		Return New SqlClient.SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	''' <summary>
	''' Wraps a name in brackets and doubles any closing bracket inside it, so Site]ID becomes
	''' [Site]]ID]. It is used for partition fields and for the flag column name.
	''' </summary>
	Private Shared Function EscapeSqlName(strName As String) As String
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

	''' <summary>
	''' Holds one reader ordinal per column, found by name, for the Ordinals-based SmsCompany
	''' constructor; -1 marks a column that the result set does not contain.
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
		''' Reads only the reader's column names, so one instance can be built once per result set
		''' and reused for every row. The optional prefix lets the columns of a joined query be
		''' mapped when their names carry that prefix.
		''' </summary>
		Public Sub New(drReader As SqlClient.SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstNames As New List(Of String)
			For intFieldIndex As Integer = 0 To drReader.FieldCount - 1
				' Lower-casing the reader's names makes the column part of the match
				' case-insensitive. The prefix is appended as given and is not lower-cased, so it
				' must be passed in lower case to match anything.
				lstNames.Add(drReader.GetName(intFieldIndex).ToLower)
			Next
			' When two result columns share a name, IndexOf returns the first. Example: with
			' prefix "c_" and a column named C_CompanyID, the list holds c_companyid, the lookup
			' string is c_companyid, and FieldCompanyID gets that column's ordinal.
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
	''' Counts of MERGE actions returned by the bulk Save and Sync methods and their Async forms.
	''' </summary>
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			' Total is fixed here, and because the fields are writable, changing Inserted later
			' does not update it. For example, Changes(2, 3, 0) has Total 5.
			Me.Total = intInserted + intUpdated + intDeleted
			Me.Inserted = intInserted
			Me.Updated = intUpdated
			Me.Deleted = intDeleted
		End Sub

	End Structure

	''' <summary>
	''' Asynchronous count of all [Company] rows; the scalar is awaited and converted with CInt.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
		Using cmdCount As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(cmdCount))
		End Using
	End Function

	''' <summary>
	''' Asynchronous LoadAll: the same unfiltered, unsorted SELECT, with rows read by ReadAsync into
	''' a new list.
	''' </summary>
	Public Shared Async Function LoadAllAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of SmsCompany))
		Using cmdSelectRecords As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(cmdSelectRecords)
		End Using
	End Function


    ''' <summary>
    ''' Asynchronous LoadByID: the same key condition and Int parameter, and the task result is
    ''' Nothing when no row has that key.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(intCompanyID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of SmsCompany)
        Using cmdCommand As SqlCommand = CreateSelect({"[CompanyID] = @CompanyID"}, {CreateParam("@CompanyID", SqlDbType.Int, intCompanyID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(cmdCommand)
        End Using
    End Function

#Region "Save"
    ''' <summary>
    ''' Asynchronous Save with the same decision: an INSERT when new, an UPDATE when loaded and
    ''' dirty, and nothing otherwise. Flags are cleared only after the awaited command completes.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using cmdCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(cmdCommand)
                ' The scalar is the key from SELECT * FROM @Output. It is set through the
                ' property, so PropertyChanged fires before the flags change.
                CompanyID = CInt(Await cmdCommand.ExecuteScalarAsync())

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using cmdCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(cmdCommand)
                Await cmdCommand.ExecuteNonQueryAsync()

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Asynchronous bulk Save: it keeps only new or dirty records, then merges them with inserts
    ''' and updates but no deletes, and returns the action counts.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstChanges As New LinkedList(Of SmsCompany)
        For Each atRecord As SmsCompany In lstRecords
            If atRecord.m_blnIsNew OrElse atRecord.m_blnIsDirty Then lstChanges.AddLast(atRecord)
        Next atRecord

        Return Await BulkMergeAsync(lstChanges.ToArray, True, True, False, scConnection, stTransaction)
    End Function
#End Region


#Region "Sync"
    ''' <summary>
    ''' Asynchronous single delete. A record that was never saved is skipped, and the flags are not
    ''' changed afterwards.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using cmdCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(cmdCommand)
                Await cmdCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function
    ''' <summary>
    ''' Asynchronous Sync. It uploads the whole list and lets the MERGE insert, update dirty matches
    ''' and delete every [Company] row whose key is not in the list, so an empty list empties the
    ''' table.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Asynchronous key-based bulk delete; the task result is the number of rows removed.
    ''' </summary>
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of SmsCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function
#End Region


#Region "Synchronization"
    ''' <summary>
    ''' Asynchronous form of BulkMerge with the same steps: #Source is created before the Try and
    ''' dropped in the Finally, and the records' flags are cleared only when the merge completed.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(ByVal atRecords() As SmsCompany, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim chgChanges As Changes

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using cmdCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgChanges = Await ProcessMergeAsync(atRecords, cmdCommand, scConnection, stTransaction)
            End Using
        Finally
            ' The drop uses the blocking DropSourceTempTable, so this step runs synchronously on
            ' the calling thread.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        For Each atRecord As SmsCompany In atRecords
            atRecord.m_blnIsNew = False
            atRecord.m_blnIsDirty = False
        Next atRecord

        Return chgChanges
    End Function
#End Region


#Region " Bulk Update "

  ''' <summary>
  ''' Asynchronous form of BulkDelete: key-only #Source, upload, joined DELETE, and a drop in the
  ''' Finally. The records themselves are not changed.
  ''' </summary>
  Private Shared Async Function BulkDeleteAsync(atRecords() As SmsCompany, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction) 'create temp table

    Dim intReturn As Integer

    Try

      Using ttTable As DataTable = CreateBulkDeleteTable()

        For Each tRecord As SmsCompany In atRecords 'populate temp table
          Dim rwRow As DataRow = ttTable.NewRow

          tRecord.SetRowDelete(rwRow)
          ttTable.Rows.Add(rwRow)

        Next

        Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          bcCopy.DestinationTableName = "#Source"

          For Each objColumn As DataColumn In ttTable.Columns
            bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(objColumn.ColumnName, objColumn.ColumnName))
          Next

          ' This upload uses the blocking WriteToServer, whereas UploadMergeRecordsToTempAsync
          ' awaits WriteToServerAsync.
          bcCopy.WriteToServer(ttTable)

        End Using

      End Using

      Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction) 'execute command

        ' The affected row count of the joined DELETE becomes the task result once the temp table
        ' has been dropped.
        intReturn = Await scDelete.ExecuteNonQueryAsync()

      End Using

    Finally
      DropSourceTempTable(scConnection, stTransaction) 'drop temp table
    End Try

    Return intReturn

  End Function

#End Region

#Region " Bulk Merge "

  ''' <summary>
  ''' Asynchronous form of ProcessMerge: it reads the MERGE's OUTPUT rows, writes keys back by
  ''' __RecordIndex__ and counts each action.
  ''' </summary>
  Private Shared Async Function ProcessMergeAsync(atRecords() As SmsCompany, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer

    Using drResults As SqlDataReader = Await scMerge.ExecuteReaderAsync()

      Try

        While Await drResults.ReadAsync()

          ' Skips DELETE rows, whose index is NULL. Otherwise the record at that array position
          ' takes the key, which changes only for inserts.
          If Not drResults.IsDBNull(2) Then atRecords(CInt(drResults(2))).CompanyID = CInt(drResults(0))

          Select Case CStr(drResults(1)).ToLower

            Case "insert"

              intInserted += 1

            Case "update"

              intUpdated += 1

            Case "delete"

              intDeleted += 1

            ' The MERGE reports only INSERT, UPDATE or DELETE, so the commands built here never
            ' reach this branch.
            Case Else

              'Do nothing

          End Select

        End While

      Finally
        drResults.Close()
      End Try

    End Using

    Return New Changes(intInserted, intUpdated, intDeleted)

  End Function

  ''' <summary>
  ''' Asynchronous upload of the merge rows: it builds the same DataTable as
  ''' UploadMergeRecordsToTemp and awaits the bulk copy into #Source.
  ''' </summary>
  Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As SmsCompany, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Using ttTable As DataTable = CreateBulkMergeTable()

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

        ' Awaiting the copy ensures that every row, with its __RecordIndex__ assigned, is in
        ' #Source before the MERGE command is built and run.
        Await bcCopy.WriteToServerAsync(ttTable)

      End Using

    End Using

  End Function

#End Region

#Region " Bulk Temp "

  ''' <summary>
  ''' Asynchronous counterpart of CreateMergeSourceTempTable.
  ''' </summary>
  Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Dim strCreate As String

    ' The column list and types must stay identical to the blocking version's CREATE statement and
    ' to CreateBulkMergeTable's columns, because the same upload and MERGE code serves both.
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
      scCommand.CommandTimeout = SQLTIMEOUT

      Await scCommand.ExecuteNonQueryAsync()

    End Using

  End Function

  ''' <summary>
  ''' Asynchronous counterpart of CreateDeleteSourceTempTable, creating the key-only #Source.
  ''' </summary>
  Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Dim strCreate As String

    strCreate = "CREATE TABLE [#Source] (" &
                "[CompanyID] INT)"

    Using scCommand As New SqlCommand(strCreate, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT

      Await scCommand.ExecuteNonQueryAsync()

    End Using

  End Function

  ''' <summary>
  ''' Asynchronous counterpart of DropSourceTempTable, removing #Source from the session.
  ''' </summary>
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
