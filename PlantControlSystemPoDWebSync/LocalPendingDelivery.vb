' Loads pending deliveries from the SMS database, attaches item rows from the PCS database and
' fingerprints each result. Load builds the delivery query, and LoadFromSql turns each row into an
' instance through the private constructor, using one Ordinals lookup per reader.
' PopulatePendingDeliveriesItems then matches transaction rows to those instances by order ID
' through a temporary table. Only after items are attached does RecalculateHash run, so the hash
' covers them. PopulatePcsTransactionOrderIDs fills the transaction order-ID column that the item
' query joins on; rows where it is still null are not returned by that join.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports PoDClient
Imports Newtonsoft.Json

''' <summary>
''' One delivery row, keyed by order ID. Instances come only from Load, because the constructor is
''' private.
''' </summary>
Public Class LocalPendingDelivery
    
#Region "Public Properties"
    ''' <summary>
    ''' Read from the same column as PendingDelivery.PendingDeliveryID; this is the key that
    ''' transaction items are matched on.
    ''' </summary>
    Public ReadOnly Property OrderID As Integer
    
    ''' <summary>
    ''' Built in the constructor; its Items list is filled later, and its Hash is set last.
    ''' </summary>
    Public ReadOnly Property PendingDelivery As PendingDelivery
#End Region

#Region "Private Class"
    ''' <summary>
    ''' Column positions are resolved by name once per reader, so each row is read by index.
    ''' GetOrdinal throws IndexOutOfRangeException if the query lacks any of these columns.
    ''' </summary>
    Private Class Ordinals
        
        Public Sub New(drReader As SqlDataReader)
            PendingDeliveryID = drReader.GetOrdinal("PendingDeliveryID")
            VehicleID = drReader.GetOrdinal("VehicleID")
            VehicleName = drReader.GetOrdinal("VehicleName")
            OrderDate = drReader.GetOrdinal("OrderDate")
            Priority = drReader.GetOrdinal("Priority")
            CompanyName = drReader.GetOrdinal("CompanyName")
            CompanyAddress = drReader.GetOrdinal("CompanyAddress")
            SuburbName = drReader.GetOrdinal("SuburbName")
            StateName = drReader.GetOrdinal("StateName")
            Postcode = drReader.GetOrdinal("Postcode")
            Instructions = drReader.GetOrdinal("Instructions")
            OrderNumber = drReader.GetOrdinal("OrderNumber")
            InvoiceNumber = drReader.GetOrdinal("InvoiceNumber")
            HookCount = drReader.GetOrdinal("HookCount")
            CartonCount = drReader.GetOrdinal("CartonCount")
            VendorNo = drReader.GetOrdinal("VendorNo")
        End Sub

        Public ReadOnly PendingDeliveryID As Integer
        
        Public ReadOnly VehicleID As Integer
        
        Public ReadOnly VehicleName As Integer
        
        Public ReadOnly OrderDate As Integer
        
        Public ReadOnly Priority As Integer
        
        Public ReadOnly CompanyName As Integer
        
        Public ReadOnly CompanyAddress As Integer
        
        Public ReadOnly SuburbName As Integer
        
        Public ReadOnly StateName As Integer
        
        Public ReadOnly Postcode As Integer
        
        Public ReadOnly Instructions As Integer
        
        Public ReadOnly OrderNumber As Integer
        
        Public ReadOnly InvoiceNumber As Integer
        
        Public ReadOnly HookCount As Integer
        
        Public ReadOnly CartonCount As Integer
        
        Public ReadOnly VendorNo As Integer
    End Class
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Reads the reader's current row. VehicleID and VehicleName are tested for DBNull because the
    ''' query always returns NULL in one of them. Every other column is converted directly, so it
    ''' must be non-null; the query wraps most of them in ISNULL. Tray and other counts are fixed at
    ''' 0. GroupName is set only when company grouping is enabled and VendorNo is not null.
    ''' </summary>
    Private Sub New(drReader As SqlDataReader, oOrdinals As Ordinals, ssServerSettings As ServerSettings,
                    rGroupNameRegex As Regex)
        With drReader
            OrderID = CInt(.Item(oOrdinals.PendingDeliveryID))
            Me.PendingDelivery = New PendingDelivery() With {
                    .PendingDeliveryID = CInt(drReader.Item(oOrdinals.PendingDeliveryID)),
                    .VehicleID = If(drReader.IsDBNull(oOrdinals.VehicleID), CType(Nothing, Integer?), CInt(drReader.Item(oOrdinals.VehicleID))),
                    .VehicleName = If(drReader.IsDBNull(oOrdinals.VehicleName), CType(Nothing, String), drReader.Item(oOrdinals.VehicleName)),
                    .OrderDate = CDate(drReader.Item(oOrdinals.OrderDate)),
                    .Priority = CInt(drReader.Item(oOrdinals.Priority)),
                    .CompanyName = CStr(drReader.Item(oOrdinals.CompanyName)),
                    .DeliveryAddress = CompositeAddress(CStr(drReader.Item(oOrdinals.CompanyAddress)), CStr(drReader.Item(oOrdinals.SuburbName)),
                                                       CStr(drReader.Item(oOrdinals.StateName)), CStr(drReader.Item(oOrdinals.Postcode))),
                    .Instructions = CStr(drReader.Item(oOrdinals.Instructions)),
                    .OrderNumber = CStr(drReader.Item(oOrdinals.OrderNumber)),
                    .InvoiceNumber = CStr(drReader.Item(oOrdinals.InvoiceNumber)),
                    .OrderHookCount = CInt(drReader.Item(oOrdinals.HookCount)),
                    .OrderCartonCount = CInt(drReader.Item(oOrdinals.CartonCount)),
                    .OrderTrayCount = 0,
                    .OrderOtherCount = 0,
                    .SignatureRequired = ssServerSettings.PendingDeliveriesTaskSignatureRequired,
                    .GroupName = If(ssServerSettings.PendingDeliveriesEnableCompanyGrouping AndAlso Not drReader.IsDBNull(oOrdinals.VendorNo),
                                    GetGroupName(CStr(drReader.Item(oOrdinals.VendorNo)), rGroupNameRegex), Nothing)}
        End With
    End Sub

#End Region

#Region "Public Methods"
    
    ''' <summary>
    ''' The regex is compiled once and shared by every row. An empty VendorNoToGroupNameRegex leaves
    ''' it Nothing, which makes every GroupName Nothing.
    ''' </summary>
    Public Shared Function Load(ssServerSettings As ServerSettings) As List(Of LocalPendingDelivery)
        Dim rGroupNameRegex As Regex = Nothing
        If Not String.IsNullOrEmpty(ssServerSettings.VendorNoToGroupNameRegex) Then
            rGroupNameRegex = New Regex(ssServerSettings.VendorNoToGroupNameRegex, RegexOptions.Compiled)
        End If
        ' UseVehicleName decides which of the two vehicle columns carries a value; the other comes
        ' back NULL, and the constructor reads it as Nothing.
        Dim strSmsVehicleColumns As String = If(ssServerSettings.UseVehicleName, "NULL AS [VehicleID], v.[CarPlate] AS [VehicleName]",
                                                "v.[VehicleID] AS [VehicleID], NULL AS [VehicleName]")

        ' The lower bound is midnight three days before today: DATEADD(dd, DATEDIFF(dd, 0,
        ' GETDATE()), 0) truncates to midnight. Run at 14:00 on day D, it keeps deliveries from
        ' 00:00 on D-3 onward. Only active orders are kept. OrdersDelivery values, when present,
        ' override the company's name and address. The name becomes "Last, First @ Company", or
        ' "Last, First" when the company name is empty.
        Dim strSmsDeliveriesSql As String = $"SELECT dd.[OrderID] AS [PendingDeliveryID], {strSmsVehicleColumns}, d.[DeliveryDate] AS [OrderDate], ISNULL(dd.[DeliveryPriority], 0) AS [Priority],
ISNULL(CASE WHEN od.OrderDeliveryID IS NULL THEN c.CompanyName ELSE CASE WHEN LEN(od.OrderDeliveryCompanyName) > 0 THEN od.OrderDeliveryLastName + N', ' + od.OrderDeliveryFirstName + N' @ ' + od.OrderDeliveryCompanyName ELSE od.OrderDeliveryLastName + N', ' + od.OrderDeliveryFirstName END END, N'') AS [CompanyName],
ISNULL(od.[OrderDeliveryAddress1] + CHAR(13) + CHAR(10) + od.[OrderDeliveryAddress2], c.[CompanyAddress]) AS [CompanyAddress], ISNULL(od.[OrderDeliveryCity], su.[SuburbName]) AS [SuburbName],
ISNULL(od.[OrderDeliveryState], st.[StateName]) AS [StateName], ISNULL(od.[OrderDeliveryPostcode], su.[SuburbPostcode]) AS [Postcode], ISNULL(dd.[DeliveryInstructions], N'') AS [Instructions],
ISNULL(o.[OrderNo], N'') AS [OrderNumber], ISNULL(o.[OrderAccountID], N'') AS [InvoiceNumber], ISNULL(o.[OrderHookCount], 0) AS [HookCount], ISNULL(o.[OrderCartonCount], 0) AS [CartonCount], c.[VendorNo]
FROM [Delivery] d
INNER JOIN [DeliveryDetails] dd ON dd.[DeliveryID] = d.[DeliveryID]
INNER JOIN [Orders] o ON o.[OrderID] = dd.[OrderID]
INNER JOIN [Company] c ON c.[CompanyID] = o.[CompanyID]
INNER JOIN [Suburb] su ON su.[SuburbID] = c.[SuburbID]
INNER JOIN [State] st ON st.[StateID] = c.[StateID]
INNER JOIN [Vehicle] v ON v.[VehicleID] = d.[VehicleID]
LEFT JOIN [OrdersDelivery] od ON od.[OrderID] = o.[OrderID]
WHERE d.[DeliveryDate] >= DATEADD(DAY, -3, DATEADD(dd, DATEDIFF(dd, 0, GETDATE()), 0))
AND o.[OrderInactive] = 0
ORDER BY d.[DeliveryDate], d.[VehicleID], dd.[DeliveryPriority]"
        Dim lstLocalPendingDeliveries As List(Of LocalPendingDelivery)

        ' Deliveries come from the SMS database and items from the PCS database, each on its own
        ' connection.
        Using scConnection As New SqlConnection(ssServerSettings.SmsConnectionString)
            scConnection.Open()
            lstLocalPendingDeliveries = LoadFromSql(strSmsDeliveriesSql, ssServerSettings, rGroupNameRegex, scConnection, Nothing)
            scConnection.Close()
        End Using
        Using scConnection As New SqlConnection(ssServerSettings.PcsConnectionString)
            scConnection.Open()
            PopulatePendingDeliveriesItems(lstLocalPendingDeliveries, scConnection, Nothing)
            scConnection.Close()
        End Using

        ' Hashing runs after items are attached, so a change in an order's items changes its hash.
        For Each ldLocalDelivery In lstLocalPendingDeliveries
            ldLocalDelivery.RecalculateHash()
        Next
        
        Return lstLocalPendingDeliveries
    End Function

    ''' <summary>
    ''' Fills a missing transaction order ID from a note shaped like "Order No: 123 / Customer: X".
    ''' SQL positions are 1-based, so the separator is found at 14, and SUBSTRING(note, 10, 4) gives
    ''' " 123", which casts to 123. Rows without the separator are left untouched by the CHARINDEX
    ''' &gt; 0 test.
    ''' </summary>
    Public Shared Sub PopulatePcsTransactionOrderIDs(ssServerSettings As ServerSettings)
        Using scConnection As New SqlConnection(ssServerSettings.PcsConnectionString)
            scConnection.Open()
            Dim strSql As String = "UPDATE [Transaction]
SET [fldTransactionOrderID] = CAST(SUBSTRING([fldTrasnactionNote], 10, CHARINDEX(' / Customer: ', [fldTrasnactionNote], 11) - 10) AS INT)
WHERE [fldTransactionOrderID] IS NULL
AND [fldTrasnactionNote] LIKE 'Order No: %'
AND CHARINDEX(' / Customer: ', [fldTrasnactionNote], 11) > 0"
            Using scCommand As New SqlCommand(strSql, scConnection)
                scCommand.ExecuteNonQuery()
            End Using
            scConnection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The dictionary holds one instance per order ID. When two deliveries share an order, the one
    ''' later in the list replaces the earlier one, so only it receives the items.
    ''' </summary>
    Private Shared Sub PopulatePendingDeliveriesItems(lstLocalPendingDeliveries As List(Of LocalPendingDelivery),
                                                      scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim dicOrders As New Dictionary(Of Integer, LocalPendingDelivery)()
        For Each lpdDelivery In lstLocalPendingDeliveries
            dicOrders(lpdDelivery.OrderID) = lpdDelivery
        Next
        ' A # table belongs to this connection's session. That is why the bulk copy, the join and
        ' the drop must all use the same connection and transaction.
        Dim strSql As String = "CREATE TABLE #Source ([OrderID] INT NOT NULL)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.ExecuteNonQuery()
        End Using
        Try
            Using dt As New DataTable()
                dt.Columns.Add("OrderID", GetType(Integer))
                ' Each order ID once, so an order on two deliveries does not get its items twice.
                For Each intOrderID In dicOrders.Keys
                    dt.Rows.Add(intOrderID)
                Next
                ' Copies the order-ID column positionally into #Source's only column.
                Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbc.DestinationTableName = "#Source"
                    sbc.ColumnMappings.Add(0, 0)
                    sbc.WriteToServer(dt)
                End Using
            End Using
            ' Only rows with an EAN are read. Ordering by transaction ID sets the order in which
            ' items are added, and so the hashed JSON.
            strSql = "SELECT t.[fldTransactionOrderID], t.[fldExternalSerial], t.[fldProductEAN], t.[fldTransactionID], t.[fldTrasnactionNote], t.[fldTransactionCustomer]
FROM [TRANSACTION] t
INNER JOIN #Source s ON t.[fldTransactionOrderID] = s.[OrderID]
WHERE t.[fldProductEAN] IS NOT NULL
ORDER BY t.[fldTransactionID]"
            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
                ' Allows up to 300 seconds for the join on a large transaction table.
                scCommand.CommandTimeout = 300
                Using drReader As SqlDataReader = scCommand.ExecuteReader()
                    Try
                        While drReader.Read()
                            Dim piPendingItem As New PendingDeliveryItem()
                            Dim intOrderID As Integer? = If(drReader.IsDBNull(0), CType(Nothing, Integer?), CInt(drReader.Item(0)))
                            piPendingItem.FullBarcode = If(drReader.IsDBNull(1), Nothing, drReader.Item(1))
                            ' Left-pads to 12 characters, so "12345" becomes "000000012345";
                            ' longer values are kept as they are.
                            piPendingItem.ProductEAN = CStr(drReader.Item(2)).PadLeft(12, "0"c)
                            ' The serial number is the transaction ID, not the external serial.
                            piPendingItem.SerialNo = CStr(drReader.Item(3))
                            Dim strNote As String = If(drReader.IsDBNull(4), String.Empty, CStr(drReader.Item(4)))
                            Dim strCustomer As String = If(drReader.IsDBNull(5), String.Empty, CStr(drReader.Item(5)))
                            ' Rows whose note lacks the "Order No: ... / Customer: " form are
                            ' skipped entirely.
                            If strNote.StartsWith("Order No: ") AndAlso strNote.Contains(" / Customer: ") Then
                                ' A barcode is kept only if it starts with "01" and is longer than
                                ' 16 characters; a 16-character value starting with "01" is
                                ' dropped.
                                If Not piPendingItem.FullBarcode Is Nothing AndAlso
                                  (Not piPendingItem.FullBarcode.StartsWith("01") OrElse piPendingItem.FullBarcode.Length <= 16) Then
                                    piPendingItem.FullBarcode = Nothing
                                End If
                                Dim intIndexOfCustomer As Integer = strNote.IndexOf(" / Customer: ")
                                Dim intNewOrderID As Integer
                                ' String positions here are 0-based, so index 10 is the first
                                ' digit. For "Order No: 123 / Customer: X" the separator is at 13,
                                ' and Substring(10, 3) gives "123".
                                If Not intOrderID.HasValue AndAlso
                                    Integer.TryParse(strNote.Substring(10, intIndexOfCustomer - 10), intNewOrderID) Then
                                    intOrderID = intNewOrderID
                                End If
                                ' The text after the 13-character separator must equal the
                                ' transaction's customer, with both sides trimmed. The order must
                                ' also be one of the loaded deliveries.
                                If strNote.Substring(intIndexOfCustomer + 13).Trim().Equals(strCustomer.Trim()) AndAlso
                                  intOrderID.HasValue AndAlso dicOrders.ContainsKey(intOrderID.Value) Then
                                    dicOrders(intOrderID.Value).PendingDelivery.Items.Add(piPendingItem)
                                End If
                            End If
                        End While
                    Finally
                        ' The reader is closed before the DROP TABLE below runs on the same
                        ' connection.
                        drReader.Close()
                    End Try
                End Using
            End Using
        Finally
            ' Runs even on failure, so a later CREATE TABLE #Source in the same session does not
            ' fail because the table already exists.
            strSql = "DROP TABLE #Source"
            Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
                scCommand.ExecuteNonQuery()
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Ordinals is read once before the first row. An empty result gives an empty list.
    ''' </summary>
    Private Shared Function LoadFromSql(strSql As String, ssServerSettings As ServerSettings, rGroupNameRegex As Regex,
                                        scConnection As SqlConnection, stTransaction As SqlTransaction) As List(Of LocalPendingDelivery)
        Dim lstLocalPendingDeliveries As New List(Of LocalPendingDelivery)()
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            Using drReader As SqlDataReader = scCommand.ExecuteReader()
                Try
                    Dim oOrdinals = New Ordinals(drReader)
                    While drReader.Read()
                        lstLocalPendingDeliveries.Add(New LocalPendingDelivery(drReader, oOrdinals, ssServerSettings, rGroupNameRegex))
                    End While
                Finally
                    drReader.Close()
                End Try
            End Using
        End Using
        Return lstLocalPendingDeliveries
    End Function

    
    ''' <summary>
    ''' For "A", "B", "C", "D" it returns "A", a CR LF, then "B  C  D", with two spaces between the
    ''' last three parts.
    ''' </summary>
    Private Shared Function CompositeAddress(strAddress As String, strSuburb As String, strState As String, strPostcode As String) As String
        Return strAddress & vbCrLf & strSuburb & "  " & strState & "  " & strPostcode
    End Function

    ''' <summary>
    ''' Returns the first capture group. The pattern "^(\w+)-" on "ABC-01" gives "ABC". It returns
    ''' Nothing for empty input, no regex, no match, or a pattern without a group.
    ''' </summary>
    Private Shared Function GetGroupName(strInput As String, rGroupNameRegex As Regex) As String
        If String.IsNullOrEmpty(strInput) OrElse rGroupNameRegex Is Nothing Then Return Nothing
        Dim mMatch = rGroupNameRegex.Match(strInput)
        If Not mMatch.Success OrElse mMatch.Groups.Count < 2 Then Return Nothing
        Return mMatch.Groups(1).Value
    End Function

    ''' <summary>
    ''' Clears Hash on the object passed in, so the previous hash is not part of the JSON, and
    ''' leaves it Nothing; the caller must store the result. Any change to a serialized property,
    ''' items included, gives a different 16-byte MD5.
    ''' </summary>
    Public Shared Function GenerateHash(pdPendingDelivery As PendingDelivery) As Byte()
        pdPendingDelivery.Hash = Nothing
        Dim strSerialized As String = JsonConvert.SerializeObject(pdPendingDelivery)
        Using md5Hasher = MD5.Create()
            Return md5Hasher.ComputeHash(Text.Encoding.UTF8.GetBytes(strSerialized))
        End Using
    End Function

    
    ''' <summary>
    ''' Overwrites the Hash that GenerateHash clears.
    ''' </summary>
    Public Sub RecalculateHash()
        PendingDelivery.Hash = GenerateHash(PendingDelivery)
    End Sub
#End Region
End Class
