''' <summary>
''' Wraps a company-level HTTP service as typed calls: each public method builds a path under ApiUrl
''' and hands it to Requestors, which performs a GET, POST or DELETE and returns the deserialized
''' result. Every call except the time lookup sends ApiKey together with a temporal key. The private
''' GetTemporalKey and GetTemporalKeyAsync helpers build that key from ApiPassword. Before doing so,
''' they make sure Security holds a valid timestamp, and if it does not, they fetch the server time
''' first. The timestamp state lives in Security, not on the instance. The second half of the class
''' repeats the first half as Async functions that await the same requests.
''' </summary>
Public Class CompanyApi
    ''' <summary>
    ''' Default base address, used by the two constructors that take no URL argument; each relative
    ''' path below is passed alongside it to Requestors.
    ''' </summary>
    Private Const URL As String = "http://pod-service.example/"
    Public Property ApiUrl As String
    Public Property ApiKey As String
    Public Property ApiPassword As String

    ''' <summary>
    ''' Sets only the address, leaving ApiKey and ApiPassword unset; they can be assigned later
    ''' through the properties, because every keyed call reads them at the moment it runs.
    ''' </summary>
    Public Sub New()
        ApiUrl = URL
    End Sub
    Public Sub New(strApiUrl As String)
        ApiUrl = strApiUrl
    End Sub
    ''' <summary>
    ''' Pairs the default address with credentials, so the common case needs no URL.
    ''' </summary>
    Public Sub New(strApiKey As String, strApiPassword As String)
        ApiUrl = URL
        ApiKey = strApiKey
        ApiPassword = strApiPassword
    End Sub
    Public Sub New(strApiUrl As String, strApiKey As String, strApiPassword As String)
        ApiUrl = strApiUrl
        ApiKey = strApiKey
        ApiPassword = strApiPassword
    End Sub

    ''' <summary>
    ''' Forwards to Security, the same object that holds the timestamp the temporal key is built
    ''' from.
    ''' </summary>
    Public Sub ResyncCrypto()
        Security.ResyncCrypto()
    End Sub

    ''' <summary>
    ''' Passes Nothing for both key arguments, so this call needs no credentials and never triggers
    ''' GetTemporalKey; it reads the same server clock that the key helpers use to set the
    ''' timestamp.
    ''' </summary>
    Public Function GetTimeDate() As DateTime
        Return Requestors.ExecuteGet(Of DateTime)(ApiUrl, "API/V2/Company/timedate", Nothing, Nothing)
    End Function

    '#Region "Vehicle-related"
    Public Function GetVehicleList() As List(Of Vehicle)
        ' GetTemporalKey runs while the argument list is evaluated, before ExecuteGet starts, so
        ' an invalid timestamp costs one extra request to the time endpoint ahead of this one.
        Return Requestors.ExecuteGet(Of List(Of Vehicle))(ApiUrl, "API/V2/Company/Vehicles", ApiKey, GetTemporalKey())
    End Function
    Public Function GetVehicle(intVehicleID As Integer) As Vehicle
        ' The integer id is joined to the path with &, so an id of 42 gives
        ' "API/V2/Company/Vehicles/42"; the same pattern is used for every single-item get and
        ' delete.
        Return Requestors.ExecuteGet(Of Vehicle)(ApiUrl, "API/V2/Company/Vehicles/" & intVehicleID, ApiKey, GetTemporalKey())
    End Function
    Public Sub SaveVehicle(vVehicle As Vehicle)
        ' Posts the whole object to the collection path with no id in the URL, so only the
        ' object's own content identifies the record; the same holds for each Save method.
        Requestors.ExecutePost(ApiUrl, "API/V2/Company/Vehicles", ApiKey, GetTemporalKey(), vVehicle)
    End Sub
    Public Sub DeleteVehicle(intVehicleID As Integer)
        ' Nothing is returned, so the only way a caller can see that a delete failed is through
        ' whatever Requestors raises.
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Company/Vehicles/" & intVehicleID, ApiKey, GetTemporalKey())
    End Sub
    '#End Region
    '#Region "PaymentType-related"
    Public Function GetPaymentTypeList() As List(Of PaymentType)
        Return Requestors.ExecuteGet(Of List(Of PaymentType))(ApiUrl, "API/V2/Company/PaymentTypes", ApiKey, GetTemporalKey())
    End Function
    Public Function GetPaymentType(intPaymentTypeID As Integer) As PaymentType
        Return Requestors.ExecuteGet(Of PaymentType)(ApiUrl, "API/V2/Company/PaymentTypes/" & intPaymentTypeID, ApiKey, GetTemporalKey())
    End Function
    Public Sub SavePaymentType(ptPaymentType As PaymentType)
        Requestors.ExecutePost(ApiUrl, "API/V2/Company/PaymentTypes", ApiKey, GetTemporalKey(), ptPaymentType)
    End Sub
    Public Sub DeletePaymentType(intPaymentTypeID As Integer)
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Company/PaymentTypes/" & intPaymentTypeID, ApiKey, GetTemporalKey())
    End Sub
    '#End Region
    '#Region "Employee-related"
    Public Function GetEmployeeList() As List(Of Employee)
        Return Requestors.ExecuteGet(Of List(Of Employee))(ApiUrl, "API/V2/Company/Employees", ApiKey, GetTemporalKey())
    End Function
    Public Function GetEmployee(intEmployeeID As Integer) As Employee
        Return Requestors.ExecuteGet(Of Employee)(ApiUrl, "API/V2/Company/Employees/" & intEmployeeID, ApiKey, GetTemporalKey())
    End Function
    Public Sub SaveEmployee(eEmployee As Employee)
        Requestors.ExecutePost(ApiUrl, "API/V2/Company/Employees", ApiKey, GetTemporalKey(), eEmployee)
    End Sub
    Public Sub DeleteEmployee(intEmployeeID As Integer)
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Company/Employees/" & intEmployeeID, ApiKey, GetTemporalKey())
    End Sub
    '#End Region
    '#Region "ReturnNotesTemplate-related"
    Public Function GetReturnNotesTemplateList() As List(Of ReturnNotesTemplate)
        Return Requestors.ExecuteGet(Of List(Of ReturnNotesTemplate))(ApiUrl, "API/V2/Company/ReturnNotesTemplates", ApiKey, GetTemporalKey())
    End Function
    Public Function GetReturnNotesTemplate(intReturnNotesTemplateID As Integer) As ReturnNotesTemplate
        Return Requestors.ExecuteGet(Of ReturnNotesTemplate)(ApiUrl, "API/V2/Company/ReturnNotesTemplates/" & intReturnNotesTemplateID, ApiKey, GetTemporalKey())
    End Function
    Public Sub SaveReturnNotesTemplate(rntReturnNotesTemplate As ReturnNotesTemplate)
        Requestors.ExecutePost(ApiUrl, "API/V2/Company/ReturnNotesTemplates", ApiKey, GetTemporalKey(), rntReturnNotesTemplate)
    End Sub
    Public Sub DeleteReturnNotesTemplate(intReturnNotesTemplateID As Integer)
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Company/ReturnNotesTemplates/" & intReturnNotesTemplateID, ApiKey, GetTemporalKey())
    End Sub
    '#End Region
    '#Region "Photo-related"
    Public Function GetPhotosList() As List(Of Photo)
        ' Photos offer list, get and delete but no save method.
        Return Requestors.ExecuteGet(Of List(Of Photo))(ApiUrl, "API/V2/Company/Photos", ApiKey, GetTemporalKey())
    End Function
    Public Function GetPhoto(intPhotoID As Integer) As Photo
        Return Requestors.ExecuteGet(Of Photo)(ApiUrl, "API/V2/Company/Photos/" & intPhotoID, ApiKey, GetTemporalKey())
    End Function
    Public Sub DeletePhoto(intPhotoID As Integer)
        Requestors.ExecuteDelete(ApiUrl, "API/V2/Company/Photos/" & intPhotoID, ApiKey, GetTemporalKey())
    End Sub
    '#End Region
    '#Region "Device-related"
    Public Function GetDeviceList() As List(Of Device)
        ' Devices can only be read; neither a save nor a delete is defined for them.
        Return Requestors.ExecuteGet(Of List(Of Device))(ApiUrl, "API/V2/Company/Devices", ApiKey, GetTemporalKey())
    End Function
    Public Function GetDevice(intDeviceID As Integer) As Device
        Return Requestors.ExecuteGet(Of Device)(ApiUrl, "API/V2/Company/Devices/" & intDeviceID, ApiKey, GetTemporalKey())
    End Function
    '#End Region
    '#Region "GpsEntry-related"
    Public Function GetNewGpsEntries(intLastGpsDataID As Integer, intRecordLimit As Integer?) As List(Of GpsEntry)
        ' A missing limit leaves RecordLimit out of the request entirely instead of sending a
        ' placeholder; for example, (500, Nothing) sends only LastGpsDataID=500, while (500, 100)
        ' also adds RecordLimit=100.
        If intRecordLimit Is Nothing Then
            Return Requestors.ExecuteGet(Of List(Of GpsEntry))(ApiUrl, "API/V2/Company/GPS", ApiKey, GetTemporalKey(),
                                                               {New Requestors.Param("LastGpsDataID", intLastGpsDataID)})
        Else
            Return Requestors.ExecuteGet(Of List(Of GpsEntry))(ApiUrl, "API/V2/Company/GPS", ApiKey, GetTemporalKey(),
                                                               {New Requestors.Param("LastGpsDataID", intLastGpsDataID), New Requestors.Param("RecordLimit", intRecordLimit.Value)})
        End If
    End Function
    '#End Region

    Private Function GetTemporalKey() As String
        ' The timestamp is refreshed lazily: only when Security reports it invalid, and only on
        ' the first keyed call that notices this.
        If Not Security.TimestampValid Then
            ' The time is fetched directly through Requestors with Nothing credentials, not
            ' through a keyed method; a keyed call here would call GetTemporalKey again before the
            ' timestamp was set.
            Security.SetTimestamp(Requestors.ExecuteGet(Of DateTime)(ApiUrl, "API/V2/Company/TimeDate", Nothing, Nothing))
        End If
        ' A new key is computed for every request from ApiPassword and the current Security
        ' timestamp, so changing ApiPassword takes effect on the next call.
        Return Security.GetTemporalKey(ApiPassword)
    End Function

    ''' <summary>
    ''' The Async members mirror the synchronous ones path for path, differing only in awaiting
    ''' Requestors' Async variants and GetTemporalKeyAsync.
    ''' </summary>
    Public Async Function GetTimeDateAsync() As Task(Of DateTime)
        Return Await Requestors.ExecuteGetAsync(Of DateTime)(ApiUrl, "API/V2/Company/timedate", Nothing, Nothing)
    End Function

    '#Region "Vehicle-related"
    Public Async Function GetVehicleListAsync() As Task(Of List(Of Vehicle))
        ' The key is awaited inside the argument list, so it is fully built, including any time
        ' fetch, before the vehicle request is issued.
        Return Await Requestors.ExecuteGetAsync(Of List(Of Vehicle))(ApiUrl, "API/V2/Company/Vehicles", ApiKey,
                                                                     Await GetTemporalKeyAsync())
    End Function
    Public Async Function GetVehicleAsync(intVehicleID As Integer) As Task(Of Vehicle)
        Return Await Requestors.ExecuteGetAsync(Of Vehicle)(ApiUrl, "API/V2/Company/Vehicles/" & intVehicleID, ApiKey,
                                                            Await GetTemporalKeyAsync())
    End Function
    Public Async Function SaveVehicleAsync(vVehicle As Vehicle) As Task
        ' Awaiting the returned Task is what surfaces a failed post to the caller; an un-awaited
        ' call would leave any exception on the Task.
        Await Requestors.ExecutePostAsync(ApiUrl, "API/V2/Company/Vehicles", ApiKey, Await GetTemporalKeyAsync(), vVehicle)
    End Function
    Public Async Function DeleteVehicleAsync(intVehicleID As Integer) As Task
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Company/Vehicles/" & intVehicleID, ApiKey, Await GetTemporalKeyAsync())
    End Function
    '#End Region
    '#Region "PaymentType-related"
    Public Async Function GetPaymentTypeListAsync() As Task(Of List(Of PaymentType))
        Return Await Requestors.ExecuteGetAsync(Of List(Of PaymentType))(ApiUrl, "API/V2/Company/PaymentTypes", ApiKey,
                                                                         Await GetTemporalKeyAsync())
    End Function
    Public Async Function GetPaymentTypeAsync(intPaymentTypeID As Integer) As Task(Of PaymentType)
        Return Await Requestors.ExecuteGetAsync(Of PaymentType)(ApiUrl, "API/V2/Company/PaymentTypes/" & intPaymentTypeID,
                                                                ApiKey, Await GetTemporalKeyAsync())
    End Function
    Public Async Function SavePaymentTypeAsync(ptPaymentType As PaymentType) As Task
        ' Same collection-path post as SavePaymentType, carrying no id in the URL.
        Await Requestors.ExecutePostAsync(ApiUrl, "API/V2/Company/PaymentTypes", ApiKey, Await GetTemporalKeyAsync(),
                                          ptPaymentType)
    End Function
    Public Async Function DeletePaymentTypeAsync(intPaymentTypeID As Integer) As Task
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Company/PaymentTypes/" & intPaymentTypeID, ApiKey, Await GetTemporalKeyAsync())
    End Function
    '#End Region
    '#Region "Employee-related"
    Public Async Function GetEmployeeListAsync() As Task(Of List(Of Employee))
        Return Await Requestors.ExecuteGetAsync(Of List(Of Employee))(ApiUrl, "API/V2/Company/Employees", ApiKey, Await GetTemporalKeyAsync())
    End Function
    Public Async Function GetEmployeeAsync(intEmployeeID As Integer) As Task(Of Employee)
        Return Await Requestors.ExecuteGetAsync(Of Employee)(ApiUrl, "API/V2/Company/Employees/" & intEmployeeID, ApiKey, Await GetTemporalKeyAsync())
    End Function
    Public Async Function SaveEmployeeAsync(eEmployee As Employee) As Task
        Await Requestors.ExecutePostAsync(ApiUrl, "API/V2/Company/Employees", ApiKey, Await GetTemporalKeyAsync(), eEmployee)
    End Function
    Public Async Function DeleteEmployeeAsync(intEmployeeID As Integer) As Task
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Company/Employees/" & intEmployeeID, ApiKey, Await GetTemporalKeyAsync())
    End Function
    '#End Region
    '#Region "ReturnNotesTemplate-related"
    Public Async Function GetReturnNotesTemplateListAsync() As Task(Of List(Of ReturnNotesTemplate))
        Return Await Requestors.ExecuteGetAsync(Of List(Of ReturnNotesTemplate))(ApiUrl, "API/V2/Company/ReturnNotesTemplates", ApiKey,
                                                                                 Await GetTemporalKeyAsync())
    End Function
    Public Async Function GetReturnNotesTemplateAsync(intReturnNotesTemplateID As Integer) As Task(Of ReturnNotesTemplate)
        ' Same id-in-path scheme as the synchronous version; only the request is awaited.
        Return Await Requestors.ExecuteGetAsync(Of ReturnNotesTemplate)(ApiUrl, "API/V2/Company/ReturnNotesTemplates/" & intReturnNotesTemplateID, ApiKey,
                                                                        Await GetTemporalKeyAsync())
    End Function
    Public Async Function SaveReturnNotesTemplateAsync(rntReturnNotesTemplate As ReturnNotesTemplate) As Task
        Await Requestors.ExecutePostAsync(ApiUrl, "API/V2/Company/ReturnNotesTemplates", ApiKey, Await GetTemporalKeyAsync(),
                                          rntReturnNotesTemplate)
    End Function
    Public Async Function DeleteReturnNotesTemplateAsync(intReturnNotesTemplateID As Integer) As Task
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Company/ReturnNotesTemplates/" & intReturnNotesTemplateID, ApiKey,
                                            Await GetTemporalKeyAsync())
    End Function
    '#End Region
    '#Region "Photo-related"
    Public Async Function GetPhotosListAsync() As Task(Of List(Of Photo))
        Return Await Requestors.ExecuteGetAsync(Of List(Of Photo))(ApiUrl, "API/V2/Company/Photos", ApiKey, Await GetTemporalKeyAsync())
    End Function
    Public Async Function GetPhotoAsync(intPhotoID As Integer) As Task(Of Photo)
        Return Await Requestors.ExecuteGetAsync(Of Photo)(ApiUrl, "API/V2/Company/Photos/" & intPhotoID, ApiKey,
                                                          Await GetTemporalKeyAsync())
    End Function
    Public Async Function DeletePhotoAsync(intPhotoID As Integer) As Task
        ' Photos stay delete-only for writes in the async half as well.
        Await Requestors.ExecuteDeleteAsync(ApiUrl, "API/V2/Company/Photos/" & intPhotoID, ApiKey, Await GetTemporalKeyAsync())
    End Function
    '#End Region
    '#Region "Device-related"
    Public Async Function GetDeviceListAsync() As Task(Of List(Of Device))
        Return Await Requestors.ExecuteGetAsync(Of List(Of Device))(ApiUrl, "API/V2/Company/Devices", ApiKey, Await GetTemporalKeyAsync())
    End Function
    Public Async Function GetDeviceAsync(intDeviceID As Integer) As Task(Of Device)
        ' Devices remain read-only here too.
        Return Await Requestors.ExecuteGetAsync(Of Device)(ApiUrl, "API/V2/Company/Devices/" & intDeviceID, ApiKey, Await GetTemporalKeyAsync())
    End Function
    '#End Region
    '#Region "GpsEntry-related"
    Public Async Function GetNewGpsEntriesAsync(intLastGpsDataID As Integer, intRecordLimit As Integer?) As Task(Of List(Of GpsEntry))
        ' Same branching as GetNewGpsEntries: RecordLimit is added only when a value is supplied.
        If intRecordLimit Is Nothing Then
            Return Await Requestors.ExecuteGetAsync(Of List(Of GpsEntry))(ApiUrl, "API/V2/Company/GPS", ApiKey,
                                                                          Await GetTemporalKeyAsync(), {New Requestors.Param("LastGpsDataID", intLastGpsDataID)})
        Else
            ' The key is awaited before the parameter array is built, so with an invalid timestamp
            ' the time request completes before the GPS request begins.
            Return Await Requestors.ExecuteGetAsync(Of List(Of GpsEntry))(ApiUrl, "API/V2/Company/GPS", ApiKey,
                                                                          Await GetTemporalKeyAsync(), {New Requestors.Param("LastGpsDataID", intLastGpsDataID),
                                                                          New Requestors.Param("RecordLimit", intRecordLimit.Value)})
        End If
    End Function
    '#End Region

    Private Async Function GetTemporalKeyAsync() As Task(Of String)
        ' No lock guards this check, so concurrent calls that each find the timestamp invalid will
        ' each fetch the server time and call SetTimestamp.
        If Not Security.TimestampValid Then
            ' As in GetTemporalKey, the time is read without credentials so that building a key
            ' never depends on a key.
            Security.SetTimestamp(Await Requestors.ExecuteGetAsync(Of DateTime)(ApiUrl, "API/V2/Company/TimeDate", Nothing, Nothing))
        End If
        Return Security.GetTemporalKey(ApiPassword)
    End Function

End Class
