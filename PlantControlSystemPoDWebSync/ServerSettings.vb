''' <summary>
''' Holds one server's configuration: database connection strings, website API credentials, and, for
''' each background sync task, an on/off flag and a polling interval in seconds. Each value is a
''' plain field behind a property with no validation, so it holds whatever is assigned. Category,
''' Description and Editor attributes drive how a PropertyGrid groups, explains and edits the
''' values, and Browsable(False) hides two counters from the grid. The Serializable mark lets
''' runtime serialization write and read the instance together with all its private fields.
''' </summary>
<Serializable()> _
Public Class ServerSettings
    ''' <summary>
    ''' Starts non-null, so reading it on a fresh instance never yields Nothing, though the setter
    ''' still accepts Nothing.
    ''' </summary>
    Private _Name As String = String.Empty
    ''' <summary>
    ''' Category text must match exactly for the grid to group properties together, so a misspelling
    ''' creates a separate group.
    ''' </summary>
    <System.ComponentModel.Category("General")> _
    <System.ComponentModel.Description("Name to display in debug screen")> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as raw text; it is only checked when something opens a SqlConnection with it.
    ''' </summary>
    Private _PcsConnectionString As String = String.Empty
    ''' <summary>
    ''' Both connection strings share the Database category, so the grid lists them together.
    ''' </summary>
    <System.ComponentModel.Category("Database")> _
    <System.ComponentModel.Description("Connection string used to connect to the Plant Control System database.")> _
    <System.ComponentModel.Editor(GetType(Valtatia.PropertyGridEditors.ConnectionStringEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property PcsConnectionString() As String
        Get
            Return _PcsConnectionString
        End Get
        Set(ByVal value As String)
            _PcsConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Same shape as PcsConnectionString but for the Sales Management System database, with the
    ''' same editor attached.
    ''' </summary>
    Private _SmsConnectionString As String = String.Empty
    <System.ComponentModel.Category("Database")> _
    <System.ComponentModel.Description("Connection string used to connect to the Sales Management System database.")> _
    <System.ComponentModel.Editor(GetType(Valtatia.PropertyGridEditors.ConnectionStringEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property SmsConnectionString() As String
        Get
            Return _SmsConnectionString
        End Get
        Set(ByVal value As String)
            _SmsConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' The company and the warehouse each have their own key and password pair, kept in separate
    ''' grid categories.
    ''' </summary>
    Private _CompanyApiKey As String = String.Empty
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("API key used by the head office to access the website.")> _
    Public Property CompanyApiKey() As String
        Get
            Return _CompanyApiKey
        End Get
        Set(ByVal value As String)
            _CompanyApiKey = value
        End Set
    End Property

    ''' <summary>
    ''' Held as a plain string and serialized with the other fields.
    ''' </summary>
    Private _CompanyApiPassword As String = String.Empty
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("API password used by the head office to access the website.")> _
    Public Property CompanyApiPassword() As String
        Get
            Return _CompanyApiPassword
        End Get
        Set(ByVal value As String)
            _CompanyApiPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Each company and warehouse task has an Enabled flag paired with an IntervalSeconds value;
    ''' this one defaults to off.
    ''' </summary>
    Private _EmployeesTaskEnabled As Boolean = False
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("Enable uploading employees (drivers) to mobile app.")> _
    Public Property EmployeesTaskEnabled() As Boolean
        Get
            Return _EmployeesTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _EmployeesTaskEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' 3600 seconds is one hour; the setter accepts any Integer, including zero or negative values,
    ''' so readers get no guaranteed range.
    ''' </summary>
    Private _EmployeesTaskIntervalSeconds As Integer = 3600
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to upload employee list changes.")> _
    Public Property EmployeesTaskIntervalSeconds() As Integer
        Get
            Return _EmployeesTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _EmployeesTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other company tasks, this one starts enabled on a new instance.
    ''' </summary>
    Private _PaymentTypesTaskEnabled As Boolean = True
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("Emable uploading payment types to mobile app.")> _
    Public Property PaymentTypesTaskEnabled() As Boolean
        Get
            Return _PaymentTypesTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _PaymentTypesTaskEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to one hour, like the other company upload intervals.
    ''' </summary>
    Private _PaymentTypesTaskIntervalSeconds As Integer = 3600
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to upload payment type changes.")> _
    Public Property PaymentTypesTaskIntervalSeconds() As Integer
        Get
            Return _PaymentTypesTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _PaymentTypesTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default; its description limits it to general photos, not those tied to deliveries or
    ''' returns.
    ''' </summary>
    Private _PhotosTaskEnabled As Boolean = False
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("Enable downloading general photos taken on the mobile app (non-delivery/non-return photos).")> _
    Public Property PhotosTaskEnabled() As Boolean
        Get
            Return _PhotosTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _PhotosTaskEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' 300 seconds is five minutes, shorter than the hourly defaults of the company upload tasks.
    ''' </summary>
    Private _PhotosTaskIntervalSeconds As Integer = 300
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to check for new photos from devices.")> _
    Public Property PhotosTaskIntervalSeconds() As Integer
        Get
            Return _PhotosTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _PhotosTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default, like every company task except payment types.
    ''' </summary>
    Private _ReturnNotesTemplatesTaskEnabled As Boolean = False
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("Enable uploading return note templates to the mobile app.")> _
    Public Property ReturnNotesTemplatesTaskEnabled() As Boolean
        Get
            Return _ReturnNotesTemplatesTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _ReturnNotesTemplatesTaskEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' One hour by default, matching the other company upload intervals.
    ''' </summary>
    Private _ReturnNotesTemplatesTaskIntervalSeconds As Integer = 3600
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to upload return note changes.")> _
    Public Property ReturnNotesTemplatesTaskIntervalSeconds() As Integer
        Get
            Return _ReturnNotesTemplatesTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _ReturnNotesTemplatesTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default, with an hourly interval.
    ''' </summary>
    Private _VehiclesTaskEnabled As Boolean = False
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("Enable uploading vehicles (runs) to the mobile app.")> _
    Public Property VehiclesTaskEnabled() As Boolean
        Get
            Return _VehiclesTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _VehiclesTaskEnabled = value
        End Set
    End Property

    Private _VehiclesTaskIntervalSeconds As Integer = 3600
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to upload vehicles to the website.")> _
    Public Property VehiclesTaskIntervalSeconds() As Integer
        Get
            Return _VehiclesTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _VehiclesTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default; together with photos, it is one of the two company tasks polled every five
    ''' minutes.
    ''' </summary>
    Private _GpsTaskEnabled As Boolean = False
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("Enable downloading GPS records from the mobile app.")> _
    Public Property GpsTaskEnabled() As Boolean
        Get
            Return _GpsTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _GpsTaskEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Five minutes by default, matching the photos check.
    ''' </summary>
    Private _GpsTaskIntervalSeconds As Integer = 300
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to check new device GPS records.")> _
    Public Property GpsTaskIntervalSeconds() As Integer
        Get
            Return _GpsTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _GpsTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default, and the only company download task on an hourly interval.
    ''' </summary>
    Private _DeviceTaskEnabled As Boolean = False
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("Enable downloading provisioned devices from the website.")> _
    Public Property DeviceTaskEnabled() As Boolean
        Get
            Return _DeviceTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _DeviceTaskEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 3600 seconds, so device list changes are checked hourly.
    ''' </summary>
    Private _DeviceTaskIntervalSeconds As Integer = 3600
    <System.ComponentModel.Category("Company Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to check for device list changes.")> _
    Public Property DeviceTaskIntervalSeconds() As Integer
        Get
            Return _DeviceTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _DeviceTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' The warehouse credentials mirror the company pair and live in the Warehouse Settings
    ''' category.
    ''' </summary>
    Private _WarehouseApiKey As String = ""
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("API key used by the warebouse to access the website.")> _
    Public Property WarehouseApiKey() As String
        Get
            Return _WarehouseApiKey
        End Get
        Set(ByVal value As String)
            _WarehouseApiKey = value
        End Set
    End Property

    ''' <summary>
    ''' Held and serialized as plain text, like CompanyApiPassword.
    ''' </summary>
    Private _WarehouseApiPassword As String = ""
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("API key used by the warebouse to access the website.")> _
    Public Property WarehouseApiPassword() As String
        Get
            Return _WarehouseApiPassword
        End Get
        Set(ByVal value As String)
            _WarehouseApiPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The warehouse download tasks (completed deliveries and returns) and the pending-delivery
    ''' upload all default to five-minute intervals.
    ''' </summary>
    Private _CompletedDeliveriesTaskEnabled As Boolean = False
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("Enable downloading completed deliveries from the mobile app.")> _
    Public Property CompletedDeliveriesTaskEnabled() As Boolean
        Get
            Return _CompletedDeliveriesTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _CompletedDeliveriesTaskEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' At 300 seconds, completed deliveries are checked every five minutes unless this is changed.
    ''' </summary>
    Private _CompletedDeliveriesTaskIntervalSeconds As Integer = 300
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to check for completed deliveries.")> _
    Public Property CompletedDeliveriesTaskIntervalSeconds() As Integer
        Get
            Return _CompletedDeliveriesTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _CompletedDeliveriesTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Several PendingDeliveries settings follow: signature requirement, interval, delete, count
    ''' update, batch size and company grouping; of the flags, only the signature requirement
    ''' defaults to True.
    ''' </summary>
    Private _PendingDeliveriesTaskEnabled As Boolean = False
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("Enable uploading pending deliveries to the mobile app.")> _
    Public Property PendingDeliveriesTaskEnabled() As Boolean
        Get
            Return _PendingDeliveriesTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _PendingDeliveriesTaskEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so a fresh instance requires a signature even while the task itself is
    ''' off.
    ''' </summary>
    Private _PendingDeliveriesTaskSignatureRequired As Boolean = True
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("When true, driver must capture a signature to complete the delivery.")> _
    Public Property PendingDeliveriesTaskSignatureRequired() As Boolean
        Get
            Return _PendingDeliveriesTaskSignatureRequired
        End Get
        Set(ByVal value As Boolean)
            _PendingDeliveriesTaskSignatureRequired = value
        End Set
    End Property

    ''' <summary>
    ''' Five minutes, the only upload interval in this class that defaults to less than one hour.
    ''' </summary>
    Private _PendingDeliveriesTaskIntervalSeconds As Integer = 300
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to upload pending deliveries.")> _
    Public Property PendingDeliveriesTaskIntervalSeconds() As Integer
        Get
            Return _PendingDeliveriesTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _PendingDeliveriesTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default; per its description, turning it on lets the service remove pending
    ''' deliveries that were deleted in SMS.
    ''' </summary>
    Private _PendingDeliveriesEnableDelete As Boolean = False
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("When true, system service will delete pending deliveries that are deleted in SMS.")> _
    Public Property PendingDeliveriesEnableDelete() As Boolean
        Get
            Return _PendingDeliveriesEnableDelete
        End Get
        Set(ByVal value As Boolean)
            _PendingDeliveriesEnableDelete = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default; per its description, it controls downloading carton counts changed on the
    ''' device.
    ''' </summary>
    Private _PendingDeliveriesEnableCountUpdate As Boolean = False
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("When true, system service will download modified carton counts from the mobile device.")> _
    Public Property PendingDeliveriesEnableCountUpdate() As Boolean
        Get
            Return _PendingDeliveriesEnableCountUpdate
        End Get
        Set(ByVal value As Boolean)
            _PendingDeliveriesEnableCountUpdate = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to a batch of 50 orders; like the intervals, the setter enforces no lower bound, so
    ''' zero or negative values are stored as given.
    ''' </summary>
    Private _PendingDeliveriesCountUpdateBatchSize As Integer = 50
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("The number of updated orders to include in an update batch.")> _
    Public Property PendingDeliveriesCountUpdateBatchSize() As Integer
        Get
            Return _PendingDeliveriesCountUpdateBatchSize
        End Get
        Set(ByVal value As Integer)
            _PendingDeliveriesCountUpdateBatchSize = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default; per the two descriptions, when it is on, group names come from the company's
    ''' VendorNo through VendorNoToGroupNameRegex.
    ''' </summary>
    Private _PendingDeliveriesEnableCompanyGrouping As Boolean = False
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("When True, orders will be grouped by day and the company's VendorNo.")> _
    Public Property PendingDeliveriesEnableCompanyGrouping() As Boolean
        Get
            Return _PendingDeliveriesEnableCompanyGrouping
        End Get
        Set(ByVal value As Boolean)
            _PendingDeliveriesEnableCompanyGrouping = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default, so vehicles are identified by ID unless this is set.
    ''' </summary>
    Private _UseVehicleName As Boolean = False
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("When True, vehicles/runs will be identified by the vehicle name instead of the ID.")> _
    Public Property UseVehicleName() As Boolean
        Get
            Return _UseVehicleName
        End Get
        Set(ByVal value As Boolean)
            _UseVehicleName = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default, with a five-minute check interval below.
    ''' </summary>
    Private _ReturnsTaskEnabled As Boolean = False
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("Enable downloading returns from the mobile app.")> _
    Public Property ReturnsTaskEnabled() As Boolean
        Get
            Return _ReturnsTaskEnabled
        End Get
        Set(ByVal value As Boolean)
            _ReturnsTaskEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Five minutes by default, the same as completed deliveries.
    ''' </summary>
    Private _ReturnsTaskIntervalSeconds As Integer = 300
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("The interval, in seconds, to check for returns.")> _
    Public Property ReturnsTaskIntervalSeconds() As Integer
        Get
            Return _ReturnsTaskIntervalSeconds
        End Get
        Set(ByVal value As Integer)
            _ReturnsTaskIntervalSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' The default pattern's single capture group spans the whole value, so a VendorNo of ABC12
    ''' yields ABC12 as the group, and an empty VendorNo does not match because .+ needs at least
    ''' one character.
    ''' </summary>
    Private _VendorNoToGroupNameRegex As String = "^(.+)$"
    <System.ComponentModel.Category("Warehouse Settings")> _
    <System.ComponentModel.Description("Regular expression used to get a delivery group name from the company's Vendor No field.")> _
    Public Property VendorNoToGroupNameRegex() As String
        Get
            Return _VendorNoToGroupNameRegex
        End Get
        Set(ByVal value As String)
            _VendorNoToGroupNameRegex = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0, so this starts at zero and is still serialized with
    ''' the other fields.
    ''' </summary>
    Private _GpsTaskLastGpsDataID As Integer = Nothing
    ''' <summary>
    ''' Browsable(False) removes the property from PropertyGrid display only; code can still read
    ''' and write it.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property GpsTaskLastGpsDataID() As Integer
        Get
            Return _GpsTaskLastGpsDataID
        End Get
        Set(value As Integer)
            _GpsTaskLastGpsDataID = value
        End Set
    End Property

    ''' <summary>
    ''' Also starts at 0, is hidden from the grid and is serialized like GpsTaskLastGpsDataID.
    ''' </summary>
    Private _PendingDeliveryLastReverseUpdateID As Integer = Nothing
    <System.ComponentModel.Browsable(False)> _
    Public Property PendingDeliveryLastReverseUpdateID() As Integer
        Get
            Return _PendingDeliveryLastReverseUpdateID
        End Get
        Set(value As Integer)
            _PendingDeliveryLastReverseUpdateID = value
        End Set
    End Property

End Class
