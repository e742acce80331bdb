Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Linq

''' <summary>
''' Maps rows of the DeliveryEvent table to objects that raise PropertyChanged and track whether
''' each one is new or dirty, and moves them between those objects and SQL Server. Single records
''' load through a positional SELECT, and Save picks INSERT for new records, reading the generated
''' key back, or UPDATE for dirty ones. List operations bulk-copy records into the session temp
''' table #Source, run one MERGE or DELETE against it, then read the output rows back to set keys
''' and counts. The temp table must be created, filled and dropped in that order on one connection.
''' </summary>
Public Class SmsDeliveryEvent
Implements INotifyPropertyChanged
#Region "Member Declarations"
    ''' <summary>
    ''' CommandTimeout counts seconds, so each command may run for 30 seconds before it is
    ''' cancelled.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30
    ''' <summary>
    ''' This name is used in three places: as a DataTable column, as a temp-table column, and in the
    ''' MERGE update condition. The temp-table DDL writes the name out literally, so any rename has
    ''' to be made in every one of those strings.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Raised by the property setters through RaisePropertyChanged. It is also raised when Save,
    ''' SaveAsync or the merge read-back assign a generated key that differs from the current one.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Holds 0 on a record built with the parameterless constructor until a row is read or a
    ''' generated key is written back. Such a record therefore uploads 0 as its key in the bulk
    ''' merge.
    ''' </summary>
    Private m_intDeliveryEventID As Integer
    Private m_intDeliveryID As Integer
    Private m_intOrderID As Integer
    Private m_strDeliveryAcceptPerson As String
    ''' <summary>
    ''' The setter and both reader constructors store the array reference as given. Changing its
    ''' elements afterwards goes through no setter, so the record is not marked dirty by that.
    ''' </summary>
    Private m_abytDeliveryAcceptSignature() As Byte
    Private m_strPaymentType As String
    Private m_decPaymentAmount As Decimal
    Private m_dDeliveryAcceptTimestamp As Date
    Private m_intDeliverEmployeeID As Integer
    Private m_intDeliveredCartonCount As Integer
    Private m_intDeliveredHookCount As Integer
    ''' <summary>
    ''' The six Nullable fields from here down map to columns that may hold NULL. Every writer turns
    ''' an empty value into DBNull.Value, and both reader constructors turn DBNull into an empty
    ''' Nullable.
    ''' </summary>
    Private m_intHooksUsed As Integer?
    Private m_intHooksReturned As Integer?
    Private m_decGpsLongitude As Decimal?
    Private m_decGpsLatitude As Decimal?
    Private m_intDeviceID As Integer?
    Private m_decTemperature As Decimal?

    ''' <summary>
    ''' Set to True only by the parameterless constructor. Save, SaveAsync and a completed bulk
    ''' merge set it to False. Delete and DeleteAsync skip records where it is still True.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except the one for DeliveryEventID, and cleared by Save, SaveAsync and a
    ''' completed bulk merge. SetRowMerge uploads it as the __MODIFIED__ flag, which decides whether
    ''' a matched row is rewritten.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

    ''' <summary>
    ''' The order here matches the positional reads in the SqlDataReader constructor and the column
    ''' list in CreateSelect. Keep all three in step.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields() As String = New String() _
    { _
      "[DeliveryEventID]", "[DeliveryID]", "[OrderID]", "[DeliveryAcceptPerson]", _
      "[DeliveryAcceptSignature]", "[PaymentType]", "[PaymentAmount]", _
      "[DeliveryAcceptTimestamp]", "[DeliverEmployeeID]", "[DeliveredCartonCount]", _
      "[DeliveredHookCount]", "[HooksUsed]", "[HooksReturned]", "[GpsLongitude]", _
      "[GpsLatitude]", "[DeviceID]", "[Temperature]" _
    }

#Region "Properties"
    ''' <summary>
    ''' The key is not dirty-tracked. Setting only this property leaves Save with nothing to do on a
    ''' loaded record. UPDATE uses the key in its WHERE clause, not in its SET list.
    ''' </summary>
    Public Property DeliveryEventID() As Integer
        Get
            Return m_intDeliveryEventID
        End Get
        Set(value As Integer)
            ' Object.Equals on two boxed Integers compares their values, so 5 and 5 give True.
            ' Only a real change reaches the field and the event.
            If Not Object.Equals(m_intDeliveryEventID, value) Then
                m_intDeliveryEventID = value
                RaisePropertyChanged("DeliveryEventID")
            End If
        End Set
    End Property

    Public Property DeliveryID() As Integer
        Get
            Return m_intDeliveryID
        End Get
        Set(value As Integer)
            ' Every tracked setter follows this pattern: the field, the dirty flag and the event
            ' change only when the value differs. Re-assigning a loaded value keeps an unchanged
            ' record out of Save and out of the bulk upload.
            If Not Object.Equals(m_intDeliveryID, value) Then
                m_intDeliveryID = value
                m_blnIsDirty = True
                RaisePropertyChanged("DeliveryID")
            End If
        End Set
    End Property

    Public Property OrderID() As Integer
        Get
            Return m_intOrderID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderID, value) Then
                m_intOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    Public Property DeliveryAcceptPerson() As String
        Get
            Return m_strDeliveryAcceptPerson
        End Get
        Set(value As String)
            ' Object.Equals accepts Nothing on either side. Nothing compared with Nothing is equal
            ' and raises nothing, while Nothing compared with any string counts as a change and
            ' marks the record dirty.
            If Not Object.Equals(m_strDeliveryAcceptPerson, value) Then
                m_strDeliveryAcceptPerson = value
                m_blnIsDirty = True
                RaisePropertyChanged("DeliveryAcceptPerson")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This setter has no equality check. Assigning the same array still marks the record dirty and
    ''' raises PropertyChanged.
    ''' </summary>
    Public Property DeliveryAcceptSignature() As Byte()
        Get
            Return m_abytDeliveryAcceptSignature
        End Get
        Set(value As Byte())
            m_abytDeliveryAcceptSignature = value
            m_blnIsDirty = True
            RaisePropertyChanged("DeliveryAcceptSignature")
        End Set
    End Property

    Public Property PaymentType() As String
        Get
            Return m_strPaymentType
        End Get
        Set(value As String)
            If Not Object.Equals(m_strPaymentType, value) Then
                m_strPaymentType = value
                m_blnIsDirty = True
                RaisePropertyChanged("PaymentType")
            End If
        End Set
    End Property

    Public Property PaymentAmount() As Decimal
        Get
            Return m_decPaymentAmount
        End Get
        Set(value As Decimal)
            ' Decimal equality compares numeric value, not scale. So 1.50 and 1.5 compare equal,
            ' and assigning one over the other neither marks the record dirty nor raises the
            ' event.
            If Not Object.Equals(m_decPaymentAmount, value) Then
                m_decPaymentAmount = value
                m_blnIsDirty = True
                RaisePropertyChanged("PaymentAmount")
            End If
        End Set
    End Property

    Public Property DeliveryAcceptTimestamp() As Date
        Get
            Return m_dDeliveryAcceptTimestamp
        End Get
        Set(value As Date)
            ' Date equality compares ticks only. Two values with the same ticks but a different
            ' Kind count as equal and leave the record clean.
            If Not Object.Equals(m_dDeliveryAcceptTimestamp, value) Then
                m_dDeliveryAcceptTimestamp = value
                m_blnIsDirty = True
                RaisePropertyChanged("DeliveryAcceptTimestamp")
            End If
        End Set
    End Property

    Public Property DeliverEmployeeID() As Integer
        Get
            Return m_intDeliverEmployeeID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intDeliverEmployeeID, value) Then
                m_intDeliverEmployeeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("DeliverEmployeeID")
            End If
        End Set
    End Property

    Public Property DeliveredCartonCount() As Integer
        Get
            Return m_intDeliveredCartonCount
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intDeliveredCartonCount, value) Then
                m_intDeliveredCartonCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("DeliveredCartonCount")
            End If
        End Set
    End Property

    Public Property DeliveredHookCount() As Integer
        Get
            Return m_intDeliveredHookCount
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intDeliveredHookCount, value) Then
                m_intDeliveredHookCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("DeliveredHookCount")
            End If
        End Set
    End Property

    Public Property HooksUsed() As Integer?
        Get
            Return m_intHooksUsed
        End Get
        Set(value As Integer?)
            ' A Nullable with no value boxes to Nothing. Assigning Nothing when the field is
            ' already empty raises nothing, but going from empty to 0, or from 0 to empty, is a
            ' change.
            If Not Object.Equals(m_intHooksUsed, value) Then
                m_intHooksUsed = value
                m_blnIsDirty = True
                RaisePropertyChanged("HooksUsed")
            End If
        End Set
    End Property

    Public Property HooksReturned() As Integer?
        Get
            Return m_intHooksReturned
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intHooksReturned, value) Then
                m_intHooksReturned = value
                m_blnIsDirty = True
                RaisePropertyChanged("HooksReturned")
            End If
        End Set
    End Property

    Public Property GpsLongitude() As Decimal?
        Get
            Return m_decGpsLongitude
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decGpsLongitude, value) Then
                m_decGpsLongitude = value
                m_blnIsDirty = True
                RaisePropertyChanged("GpsLongitude")
            End If
        End Set
    End Property

    Public Property GpsLatitude() As Decimal?
        Get
            Return m_decGpsLatitude
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decGpsLatitude, value) Then
                m_decGpsLatitude = value
                m_blnIsDirty = True
                RaisePropertyChanged("GpsLatitude")
            End If
        End Set
    End Property

    Public Property DeviceID() As Integer?
        Get
            Return m_intDeviceID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intDeviceID, value) Then
                m_intDeviceID = value
                m_blnIsDirty = True
                RaisePropertyChanged("DeviceID")
            End If
        End Set
    End Property

    Public Property Temperature() As Decimal?
        Get
            Return m_decTemperature
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decTemperature, value) Then
                m_decTemperature = value
                m_blnIsDirty = True
                RaisePropertyChanged("Temperature")
            End If
        End Set
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only this constructor marks a record as new. Records built from a reader start as existing
    ''' rows, so Save sends them through UPDATE.
    ''' </summary>
    Public Sub New()
        ' Every field keeps its type default: 0 for the numbers, Nothing for the strings and the
        ' signature array, an empty Nullable for the optional columns, and Date.MinValue for the
        ' timestamp. These stay until a setter changes them.
        MyBase.New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Columns are read by position and must arrive in the CreateSelect order. The first eleven
    ''' have no DBNull check, so a NULL in any of them makes the cast throw.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' CInt on a boxed value converts rather than strictly unboxing, so any numeric column type
        ' whose value fits an Integer still loads. Records built here are never marked new, and
        ' they start clean.
        m_intDeliveryEventID = CInt(drReader(0))
        m_intDeliveryID = CInt(drReader(1))
        m_intOrderID = CInt(drReader(2))
        m_strDeliveryAcceptPerson = CStr(drReader(3))
        m_abytDeliveryAcceptSignature = DirectCast(drReader(4), Byte())
        m_strPaymentType = CStr(drReader(5))
        m_decPaymentAmount = CDec(drReader(6))
        m_dDeliveryAcceptTimestamp = CDate(drReader(7))
        m_intDeliverEmployeeID = CInt(drReader(8))
        m_intDeliveredCartonCount = CInt(drReader(9))
        m_intDeliveredHookCount = CInt(drReader(10))
        ' DirectCast(Nothing, Integer?) gives both branches of If a Nullable type. Without it the
        ' result type would be Integer, and a NULL column would load as 0 instead of an empty
        ' value.
        m_intHooksUsed = If(drReader.IsDBNull(11), DirectCast(Nothing, Integer?), CInt(drReader(11)))
        m_intHooksReturned = If(drReader.IsDBNull(12), DirectCast(Nothing, Integer?), CInt(drReader(12)))
        m_decGpsLongitude = If(drReader.IsDBNull(13), DirectCast(Nothing, Decimal?), CDec(drReader(13)))
        m_decGpsLatitude = If(drReader.IsDBNull(14), DirectCast(Nothing, Decimal?), CDec(drReader(14)))
        m_intDeviceID = If(drReader.IsDBNull(15), DirectCast(Nothing, Integer?), CInt(drReader(15)))
        m_decTemperature = If(drReader.IsDBNull(16), DirectCast(Nothing, Decimal?), CDec(drReader(16)))
    End Sub

    ''' <summary>
    ''' An ordinal of -1 means the result set lacks that column. The field then keeps its default:
    ''' 0, Nothing, or a null Nullable.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        ' Unlike the positional constructor, this one reads columns in any order or under a
        ' prefix, for example from a joined query. An Ordinals object can be built once for a
        ' reader and reused for every row. Records built here start as existing and clean.
        If (oOrdinals.FieldDeliveryEventID > -1) Then
            m_intDeliveryEventID = CInt(drReader(oOrdinals.FieldDeliveryEventID))
        End If
        If (oOrdinals.FieldDeliveryID > -1) Then
            m_intDeliveryID = CInt(drReader(oOrdinals.FieldDeliveryID))
        End If
        If (oOrdinals.FieldOrderID > -1) Then
            m_intOrderID = CInt(drReader(oOrdinals.FieldOrderID))
        End If
        If (oOrdinals.FieldDeliveryAcceptPerson > -1) Then
            m_strDeliveryAcceptPerson = CStr(drReader(oOrdinals.FieldDeliveryAcceptPerson))
        End If
        ' Only the six nullable columns below test IsDBNull. A column that is present here but
        ' holds NULL still makes the cast throw.
        If (oOrdinals.FieldDeliveryAcceptSignature > -1) Then
            m_abytDeliveryAcceptSignature = DirectCast(drReader(oOrdinals.FieldDeliveryAcceptSignature), Byte())
        End If
        If (oOrdinals.FieldPaymentType > -1) Then
            m_strPaymentType = CStr(drReader(oOrdinals.FieldPaymentType))
        End If
        If (oOrdinals.FieldPaymentAmount > -1) Then
            m_decPaymentAmount = CDec(drReader(oOrdinals.FieldPaymentAmount))
        End If
        If (oOrdinals.FieldDeliveryAcceptTimestamp > -1) Then
            m_dDeliveryAcceptTimestamp = CDate(drReader(oOrdinals.FieldDeliveryAcceptTimestamp))
        End If
        If (oOrdinals.FieldDeliverEmployeeID > -1) Then
            m_intDeliverEmployeeID = CInt(drReader(oOrdinals.FieldDeliverEmployeeID))
        End If
        If (oOrdinals.FieldDeliveredCartonCount > -1) Then
            m_intDeliveredCartonCount = CInt(drReader(oOrdinals.FieldDeliveredCartonCount))
        End If
        If (oOrdinals.FieldDeliveredHookCount > -1) Then
            m_intDeliveredHookCount = CInt(drReader(oOrdinals.FieldDeliveredHookCount))
        End If
        ' A present column holding NULL and an absent column both leave an empty Nullable.
        ' Afterwards the two cases cannot be told apart.
        If (oOrdinals.FieldHooksUsed > -1) Then
            m_intHooksUsed = If(drReader.IsDBNull(oOrdinals.FieldHooksUsed), DirectCast(Nothing, Integer?), CInt(drReader(oOrdinals.FieldHooksUsed)))
        End If
        If (oOrdinals.FieldHooksReturned > -1) Then
            m_intHooksReturned = If(drReader.IsDBNull(oOrdinals.FieldHooksReturned), DirectCast(Nothing, Integer?), CInt(drReader(oOrdinals.FieldHooksReturned)))
        End If
        If (oOrdinals.FieldGpsLongitude > -1) Then
            m_decGpsLongitude = If(drReader.IsDBNull(oOrdinals.FieldGpsLongitude), DirectCast(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldGpsLongitude)))
        End If
        If (oOrdinals.FieldGpsLatitude > -1) Then
            m_decGpsLatitude = If(drReader.IsDBNull(oOrdinals.FieldGpsLatitude), DirectCast(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldGpsLatitude)))
        End If
        If (oOrdinals.FieldDeviceID > -1) Then
            m_intDeviceID = If(drReader.IsDBNull(oOrdinals.FieldDeviceID), DirectCast(Nothing, Integer?), CInt(drReader(oOrdinals.FieldDeviceID)))
        End If
        If (oOrdinals.FieldTemperature > -1) Then
            m_decTemperature = If(drReader.IsDBNull(oOrdinals.FieldTemperature), DirectCast(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldTemperature)))
        End If
    End Sub
#End Region

#Region "Framework"
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        ' RaiseEvent does nothing when no handler is attached, so the setters call this without
        ' checking. Handlers run synchronously on the setter's thread, before the setter returns.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' Indexes are positions in the parameter collection that CreateInsert builds. The key is
        ' left out because the table generates it, so each value sits one index lower than in
        ' SetParamsUpdate: DeliveryID is 0 here and 1 there.
        scCommand.Parameters(0).Value = m_intDeliveryID
        scCommand.Parameters(1).Value = m_intOrderID
        scCommand.Parameters(2).Value = m_strDeliveryAcceptPerson
        scCommand.Parameters(3).Value = m_abytDeliveryAcceptSignature
        scCommand.Parameters(4).Value = m_strPaymentType
        scCommand.Parameters(5).Value = m_decPaymentAmount
        scCommand.Parameters(6).Value = m_dDeliveryAcceptTimestamp
        scCommand.Parameters(7).Value = m_intDeliverEmployeeID
        scCommand.Parameters(8).Value = m_intDeliveredCartonCount
        scCommand.Parameters(9).Value = m_intDeliveredHookCount
        ' CInt unwraps the Nullable once HasValue is known to be True. DirectCast to Object gives
        ' both If branches a common type, so DBNull.Value can be the other branch.
        scCommand.Parameters(10).Value = If(m_intHooksUsed.HasValue, DirectCast(CInt(m_intHooksUsed), Object), System.DBNull.Value)
        scCommand.Parameters(11).Value = If(m_intHooksReturned.HasValue, DirectCast(CInt(m_intHooksReturned), Object), System.DBNull.Value)
        scCommand.Parameters(12).Value = If(m_decGpsLongitude.HasValue, DirectCast(CDec(m_decGpsLongitude), Object), System.DBNull.Value)
        scCommand.Parameters(13).Value = If(m_decGpsLatitude.HasValue, DirectCast(CDec(m_decGpsLatitude), Object), System.DBNull.Value)
        scCommand.Parameters(14).Value = If(m_intDeviceID.HasValue, DirectCast(CInt(m_intDeviceID), Object), System.DBNull.Value)
        scCommand.Parameters(15).Value = If(m_decTemperature.HasValue, DirectCast(CDec(m_decTemperature), Object), System.DBNull.Value)
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' Index 0 is the WHERE key. Indexes 1 to 16 follow the order of the Add calls in
        ' CreateUpdate.
        scCommand.Parameters(0).Value = m_intDeliveryEventID
        scCommand.Parameters(1).Value = m_intDeliveryID
        scCommand.Parameters(2).Value = m_intOrderID
        scCommand.Parameters(3).Value = m_strDeliveryAcceptPerson
        scCommand.Parameters(4).Value = m_abytDeliveryAcceptSignature
        scCommand.Parameters(5).Value = m_strPaymentType
        scCommand.Parameters(6).Value = m_decPaymentAmount
        scCommand.Parameters(7).Value = m_dDeliveryAcceptTimestamp
        scCommand.Parameters(8).Value = m_intDeliverEmployeeID
        scCommand.Parameters(9).Value = m_intDeliveredCartonCount
        scCommand.Parameters(10).Value = m_intDeliveredHookCount
        scCommand.Parameters(11).Value = If(m_intHooksUsed.HasValue, DirectCast(CInt(m_intHooksUsed), Object), System.DBNull.Value)
        scCommand.Parameters(12).Value = If(m_intHooksReturned.HasValue, DirectCast(CInt(m_intHooksReturned), Object), System.DBNull.Value)
        scCommand.Parameters(13).Value = If(m_decGpsLongitude.HasValue, DirectCast(CDec(m_decGpsLongitude), Object), System.DBNull.Value)
        scCommand.Parameters(14).Value = If(m_decGpsLatitude.HasValue, DirectCast(CDec(m_decGpsLatitude), Object), System.DBNull.Value)
        scCommand.Parameters(15).Value = If(m_intDeviceID.HasValue, DirectCast(CInt(m_intDeviceID), Object), System.DBNull.Value)
        scCommand.Parameters(16).Value = If(m_decTemperature.HasValue, DirectCast(CDec(m_decTemperature), Object), System.DBNull.Value)
    End Sub

    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        ' The in-memory key is the only value sent, so the DELETE removes whatever rows carry that
        ' key at the time it runs.
        scCommand.Parameters(0).Value = m_intDeliveryEventID
    End Sub

    ''' <summary>
    ''' Positions follow the column order of CreateBulkMergeTable. Column 17 is the modified flag
    ''' that the MERGE update branch tests.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        ' Index 0 carries the key that the MERGE ON clause compares. On a record that was never
        ' loaded or saved it is 0 unless the key was set by hand.
        drRow(0) = m_intDeliveryEventID
        drRow(1) = m_intDeliveryID
        drRow(2) = m_intOrderID
        drRow(3) = m_strDeliveryAcceptPerson
        drRow(4) = m_abytDeliveryAcceptSignature
        drRow(5) = m_strPaymentType
        drRow(6) = m_decPaymentAmount
        drRow(7) = m_dDeliveryAcceptTimestamp
        drRow(8) = m_intDeliverEmployeeID
        drRow(9) = m_intDeliveredCartonCount
        drRow(10) = m_intDeliveredHookCount
        ' A DataRow column of a value type rejects Nothing and requires DBNull.Value. That is why
        ' the same HasValue pattern as in the parameter setters is used here.
        drRow(11) = If(m_intHooksUsed.HasValue, DirectCast(CInt(m_intHooksUsed), Object), System.DBNull.Value)
        drRow(12) = If(m_intHooksReturned.HasValue, DirectCast(CInt(m_intHooksReturned), Object), System.DBNull.Value)
        drRow(13) = If(m_decGpsLongitude.HasValue, DirectCast(CDec(m_decGpsLongitude), Object), System.DBNull.Value)
        drRow(14) = If(m_decGpsLatitude.HasValue, DirectCast(CDec(m_decGpsLatitude), Object), System.DBNull.Value)
        drRow(15) = If(m_intDeviceID.HasValue, DirectCast(CInt(m_intDeviceID), Object), System.DBNull.Value)
        drRow(16) = If(m_decTemperature.HasValue, DirectCast(CDec(m_decTemperature), Object), System.DBNull.Value)
        ' An existing record that was loaded and never changed uploads 0 here. MERGE then matches
        ' it but leaves the row untouched.
        drRow(17) = m_blnIsDirty
    End Sub

    Protected Sub SetRowDelete(drRow As DataRow)
        ' Fills the single column of the table built by CreateBulkDeleteTable. The column name
        ' must stay DeliveryEventID so the bulk copy mapping finds #Source's column.
        drRow(0) = m_intDeliveryEventID
    End Sub

    ''' <summary>
    ''' COUNT(*) returns an INT, so the CInt is only an unboxing step.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        ' No WHERE fragments or parameters are passed, so this counts every row of DeliveryEvent.
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(LoadFromScalar(scCommand))
        End Using
    End Function

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of SmsDeliveryEvent)
        ' With no filter and no sort the server picks the row order. Each row becomes an existing,
        ' clean record through the positional constructor, and an empty table gives an empty list.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has this ID.
    ''' </summary>
    Public Shared Function LoadByID(intDeliveryEventID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As SmsDeliveryEvent
        ' The ID travels as an Int parameter, not in the SQL text. CreateSelect wraps the filter
        ' in parentheses and attaches the parameter to the command.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[DeliveryEventID] = @DeliveryEventID"}, New SqlParameter() {CreateParam("@DeliveryEventID", SqlDbType.Int, intDeliveryEventID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        ' A new record always goes through INSERT, whatever its dirty flag says. An existing
        ' record that is not dirty causes no round trip.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                ' ExecuteScalar returns the first column of the first row of SELECT * FROM
                ' @Output, which is the generated key. Setting it through the property raises
                ' PropertyChanged but leaves the record clean.
                DeliveryEventID = CInt(scCommand.ExecuteScalar())
                ' The flags change only after ExecuteScalar returns. A failed insert leaves the
                ' record new, so the next Save tries INSERT again instead of UPDATE.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                ' The affected-row count is not read. An UPDATE whose key matches no row finishes
                ' without an exception, and the flags below are still cleared.
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A record that was never saved has no row to remove, so nothing is sent. The record's own
    ''' flags stay unchanged after a delete.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                ' Because the flags stay as they were, a dirty record that was deleted this way
                ' still goes through UPDATE on a later Save, aimed at the removed key.
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Only new or dirty records are uploaded. Delete is off, so rows missing from the list
    ''' survive. An empty selection still creates and drops the temp table and returns all-zero
    ''' Changes.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of SmsDeliveryEvent), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        ' The matches are collected in list order. The array built from them fixes the order that
        ' __RecordIndex__ numbers, so keys read back land on the right objects.
        Dim ilstDirtyRecords As New LinkedList(Of SmsDeliveryEvent)

        For Each t As SmsDeliveryEvent In lstRecords
            If (t.m_blnIsNew) OrElse (t.m_blnIsDirty) Then
                ilstDirtyRecords.AddLast(t)
            End If
        Next

        Return BulkMerge(ilstDirtyRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Delete is on and no partition is given. Every row in DeliveryEvent whose key is absent from
    ''' this list is deleted, and an empty list empties the table. Unchanged records must therefore
    ''' be included as well.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of SmsDeliveryEvent), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        ' Clean records upload with a flag of 0, so they still match their target rows and keep
        ' them out of the delete branch. When the merge completes, every record in the list is
        ' marked existing and clean.
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Function Delete(lstRecords As List(Of SmsDeliveryEvent), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        ' Keys come from every record in the list, including ones never saved, and none of their
        ' flags are read or changed.
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Every step, including the temp table, runs on the given connection and transaction. #Source
    ''' is session-scoped, so the caller must not use that name on the same connection.
    ''' </summary>
    Private Shared Function BulkMerge(atRecords() As SmsDeliveryEvent, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim cResult As Changes

        ' Creation sits outside the Try. If CREATE fails there is no table, and the Finally would
        ' otherwise try to drop one.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            ' The upload must finish before the MERGE runs, because the MERGE reads #Source and
            ' its __RecordIndex__ values.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ' ProcessMerge writes generated keys onto atRecords as it reads them. If the drop
                ' in the Finally then throws, the keys are set but the flags below are not
                ' cleared.
                cResult = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Flags are cleared only when the merge completes. An exception leaves every record's
        ' state as it was, so a retry uploads the same set.
        For Each t As SmsDeliveryEvent In atRecords
            t.m_blnIsNew = False
            t.m_blnIsDirty = False
        Next

        Return cResult
    End Function

    ''' <summary>
    ''' Records are matched by key only; their new and dirty flags are ignored. The return value is
    ''' the number of rows the DELETE affected.
    ''' </summary>
    Private Shared Function BulkDelete(atRecords() As SmsDeliveryEvent, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        ' As in BulkMerge, the table is created before the Try, so the Finally drops only a table
        ' that exists.
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            ' The DataTable gets one row per record, duplicate keys included. A target row joined
            ' to two source rows is still deleted only once.
            Using dtSource As DataTable = CreateBulkDeleteTable()
                For Each t As SmsDeliveryEvent In atRecords
                    Dim drDeleteRow As DataRow = dtSource.NewRow()
                    t.SetRowDelete(drDeleteRow)
                    dtSource.Rows.Add(drDeleteRow)
                Next

                ' SqlBulkCopy enlists in the caller's transaction, so the upload rolls back
                ' together with the rest.
                Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    ' #Source resolves to the temp table created on this same connection. The bulk
                    ' copy sees it only because it runs on that connection.
                    bcCopy.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtSource.Columns
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    bcCopy.WriteToServer(dtSource)
                End Using
            End Using

            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Dim cDeleted As Integer

                ' ExecuteNonQuery returns the number of rows removed. For example, uploading 3
                ' keys of which 2 exist in the table gives 2.
                cDeleted = scDelete.ExecuteNonQuery()

                Return cDeleted
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Each output row holds the inserted key, the action name and the source record index, in that
    ''' order.
    ''' </summary>
    Private Shared Function ProcessMerge(atRecords() As SmsDeliveryEvent, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        ' ExecuteReader runs the whole batch. The MERGE has already changed the table before the
        ' first Read returns the rows of @Output.
        Using drResults As SqlDataReader = scMerge.ExecuteReader()
            Try
                Do While drResults.Read()
                    ' Deleted rows have no source row, so their record index is NULL and no array
                    ' element is written back. For updated rows the key assigned equals the
                    ' current one, so no change event fires.
                    If (Not drResults.IsDBNull(2)) Then
                        ' The index column is BIGINT, and CInt narrows it to an array position.
                        ' For example, the third uploaded row has index 2 and writes its key to
                        ' atRecords(2).
                        atRecords(CInt(drResults(2))).DeliveryEventID = CInt(drResults(0))
                    End If

                    ' MERGE reports $action in upper case. Lowering it makes the Case labels
                    ' match.
                    Select Case CStr(drResults(1)).ToLower()
                        Case "insert"
                            intInserted += 1

                        Case "update"
                            intUpdated += 1

                        Case "delete"
                            intDeleted += 1

                    End Select
                Loop
            Finally
                drResults.Close()
            End Try
        End Using

        ' Five output rows made up of two inserts and three updates give Changes(2, 3, 0), whose
        ' Total is 5.
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    Private Shared Sub UploadMergeRecordsToTemp(atRecords() As SmsDeliveryEvent, scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' SetRowMerge fills each row by position, so the column order built by
        ' CreateBulkMergeTable and the indexes in SetRowMerge must agree.
        Using dtSource As DataTable = CreateBulkMergeTable()
            For Each t As SmsDeliveryEvent In atRecords
                Dim drMergeRow As DataRow = dtSource.NewRow()
                t.SetRowMerge(drMergeRow)
                dtSource.Rows.Add(drMergeRow)
            Next

            ' Columns are mapped by name, so the order of the temp-table columns does not matter.
            ' __RecordIndex__ is absent from the DataTable, which lets the identity fill it.
            Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bcCopy.DestinationTableName = "#Source"

                For Each dcColumn As DataColumn In dtSource.Columns
                    bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                ' All rows go up in one operation. With an empty array the DataTable has no rows,
                ' and #Source stays empty for the MERGE.
                bcCopy.WriteToServer(dtSource)
            End Using
        End Using
    End Sub

    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' __RecordIndex__ counts from 0 in upload order. ProcessMerge uses it as the array index
        ' to copy generated keys back onto records. __MODIFIED__ is NOT NULL, so every uploaded
        ' row must carry the flag.
        Dim strSql As String = "CREATE TABLE [#Source] ([DeliveryEventID] INT, [DeliveryID] INT, [OrderID] INT, [DeliveryAcceptPerson] VARCHAR(MAX), [DeliveryAcceptSignature] IMAGE, [PaymentType] VARCHAR(MAX), [PaymentAmount] MONEY, [DeliveryAcceptTimestamp] DATETIME, [DeliverEmployeeID] INT, [DeliveredCartonCount] INT, [DeliveredHookCount] INT, [HooksUsed] INT, [HooksReturned] INT, [GpsLongitude] DECIMAL(29,9), [GpsLatitude] DECIMAL(29,9), [DeviceID] INT, [Temperature] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            ' A name starting with # makes a temp table visible only to this session. The same
            ' name cannot be created again while it exists, which is why every bulk call drops it
            ' afterwards.
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same #Source name as the merge table, so a bulk delete and a bulk merge cannot
    ''' overlap on one connection.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' Only the key column is needed, because CreateBulkDelete joins on the key alone.
        Dim strSql As String = "CREATE TABLE [#Source] ([DeliveryEventID] INT)"

        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' DROP fails when #Source does not exist. This is why each caller runs the create step
        ' before its Try and keeps it out of the Finally's reach.
        Dim strSql As String = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names must match the temp-table columns exactly, because the bulk copy maps by name.
    ''' The column order must match SetRowMerge.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        ' The DataTable's own name plays no part in the copy. DestinationTableName and the
        ' column-name mappings decide where the data goes.
        Dim dtTable As New DataTable("DeliveryEvent")

        With dtTable.Columns
            .Add("DeliveryEventID", GetType(Integer))
            .Add("DeliveryID", GetType(Integer))
            .Add("OrderID", GetType(Integer))
            .Add("DeliveryAcceptPerson", GetType(String))
            .Add("DeliveryAcceptSignature", GetType(Byte()))
            .Add("PaymentType", GetType(String))
            .Add("PaymentAmount", GetType(Decimal))
            .Add("DeliveryAcceptTimestamp", GetType(Date))
            .Add("DeliverEmployeeID", GetType(Integer))
            .Add("DeliveredCartonCount", GetType(Integer))
            .Add("DeliveredHookCount", GetType(Integer))
            .Add("HooksUsed", GetType(Integer))
            .Add("HooksReturned", GetType(Integer))
            .Add("GpsLongitude", GetType(Decimal))
            .Add("GpsLatitude", GetType(Decimal))
            .Add("DeviceID", GetType(Integer))
            .Add("Temperature", GetType(Decimal))
            ' Boolean maps onto the BIT column, so True arrives as 1 and meets the update branch's
            ' flag test.
            .Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        End With

        Return dtTable
    End Function

    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("DeliveryEvent")

        With dtTable.Columns
            .Add("DeliveryEventID", GetType(Integer))
        End With

        Return dtTable
    End Function

    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
        ' ExecuteScalar returns the first column of the first row, or Nothing when the command
        ' returns no rows.
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Only the first row is read. The result is Nothing when the command returns no rows.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As SmsDeliveryEvent
        Dim cSmsDeliveryEvent As SmsDeliveryEvent = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then
                    ' Uses the positional constructor, so any command passed here must return the
                    ' columns in CreateSelect order.
                    cSmsDeliveryEvent = New SmsDeliveryEvent(drReader)
                End If
            Finally
                ' The Using block disposes the reader again after this Close. Closing a data
                ' reader that is already closed is allowed.
                drReader.Close()
            End Try
        End Using

        Return cSmsDeliveryEvent
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of SmsDeliveryEvent)
        Dim lstSmsDeliveryEvent As New List(Of SmsDeliveryEvent)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                Do While drReader.Read()
                    ' Each row becomes a new, existing, clean record. An empty result gives an
                    ' empty list, never Nothing.
                    lstSmsDeliveryEvent.Add(New SmsDeliveryEvent(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstSmsDeliveryEvent
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' The value is placed on the parameter as given. The SqlDbType comes from the caller
        ' rather than being inferred from the value.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String

        ' Filters arrive as SQL fragments and are pasted into the text as given. Values go only
        ' through the parameters added below.
        strSql = "SELECT COUNT(*)" & vbNewLine & _
            "FROM [DeliveryEvent]"

        If (Not astrWhere Is Nothing) AndAlso (astrWhere.Length > 0) Then
            ' For example, the fragments {"A = @a", "B = @b"} become WHERE (A = @a) followed on
            ' the next line by AND (B = @b). Each fragment keeps its own parentheses, so an OR
            ' inside one cannot leak into the others.
            strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        CreateCount = New SqlCommand(strSql, scConnection, stTransaction)

        CreateCount.CommandTimeout = SQLTIMEOUT

        If (Not aspParams Is Nothing) AndAlso (aspParams.Length > 0) Then
            CreateCount.Parameters.AddRange(aspParams)
        End If
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Passes -1 as the limit, which takes the no-TOP path in the overload below.
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String

        ' A negative limit means no TOP clause. A limit of 0 produces TOP (0), which returns no
        ' rows.
        If intLimit < 0 Then
            strSql = "SELECT "
        Else
            ' The limit is written into the text as a number. For example, 10 gives SELECT TOP
            ' (10).
            strSql = "SELECT TOP (" & intLimit & ") "
        End If

        strSql &= "[DeliveryEventID], [DeliveryID], [OrderID], [DeliveryAcceptPerson], [DeliveryAcceptSignature], " & _
            "[PaymentType], [PaymentAmount], [DeliveryAcceptTimestamp], [DeliverEmployeeID], [DeliveredCartonCount], " & _
            "[DeliveredHookCount], [HooksUsed], [HooksReturned], [GpsLongitude], [GpsLatitude], [DeviceID], [Temperature]" & vbNewLine & _
            "FROM [DeliveryEvent]"

        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
            ' Sort fragments are joined with commas. For example, {"[OrderID]", "[DeliveryID]
            ' DESC"} gives ORDER BY [OrderID], [DeliveryID] DESC.
            strSql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        CreateSelect = New SqlCommand(strSql, scConnection, stTransaction)

        CreateSelect.CommandTimeout = SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            CreateSelect.Parameters.AddRange(aspParams)
        End If
    End Function

    Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String

        ' OUTPUT goes into a table variable rather than straight to the client. SQL Server rejects
        ' plain OUTPUT on a table with enabled triggers, but accepts OUTPUT ... INTO.
        strSql = "DECLARE @Output TABLE([DeliveryEventID] INT);" & vbNewLine & _
            "INSERT INTO [DeliveryEvent] ([DeliveryID], [OrderID], [DeliveryAcceptPerson], [DeliveryAcceptSignature], " & _
            "[PaymentType], [PaymentAmount], [DeliveryAcceptTimestamp], [DeliverEmployeeID], [DeliveredCartonCount], " & _
            "[DeliveredHookCount], [HooksUsed], [HooksReturned], [GpsLongitude], [GpsLatitude], [DeviceID], [Temperature])" & vbNewLine & _
            "OUTPUT INSERTED.[DeliveryEventID] INTO @Output" & vbNewLine & _
            "VALUES (@DeliveryID, @OrderID, @DeliveryAcceptPerson, @DeliveryAcceptSignature, @PaymentType, @PaymentAmount, @DeliveryAcceptTimestamp, @DeliverEmployeeID, @DeliveredCartonCount, @DeliveredHookCount, @HooksUsed, @HooksReturned, @GpsLongitude, @GpsLatitude, @DeviceID, @Temperature);" & vbNewLine & _
            "SELECT * FROM @Output"

        CreateInsert = New SqlCommand(strSql, scConnection, stTransaction) With
            {
                .CommandTimeout = SQLTIMEOUT
            }

        ' Parameters are added in the positional order that SetParamsInsert relies on.
        With CreateInsert.Parameters
            .Add("@DeliveryID", SqlDbType.Int)
            .Add("@OrderID", SqlDbType.Int)
            ' No size is set on the VarChar or Image parameters. SqlParameter then takes the size
            ' from each value when it is assigned.
            .Add("@DeliveryAcceptPerson", SqlDbType.VarChar)
            .Add("@DeliveryAcceptSignature", SqlDbType.Image)
            .Add("@PaymentType", SqlDbType.VarChar)
            ' Money and Decimal parameters have no precision or scale set here, so those are taken
            ' from the decimal value supplied.
            .Add("@PaymentAmount", SqlDbType.Money)
            .Add("@DeliveryAcceptTimestamp", SqlDbType.DateTime)
            .Add("@DeliverEmployeeID", SqlDbType.Int)
            .Add("@DeliveredCartonCount", SqlDbType.Int)
            .Add("@DeliveredHookCount", SqlDbType.Int)
            .Add("@HooksUsed", SqlDbType.Int)
            .Add("@HooksReturned", SqlDbType.Int)
            .Add("@GpsLongitude", SqlDbType.Decimal)
            .Add("@GpsLatitude", SqlDbType.Decimal)
            .Add("@DeviceID", SqlDbType.Int)
            .Add("@Temperature", SqlDbType.Decimal)
        End With
    End Function

    Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String

        ' Every non-key column is rewritten from the record, whether or not that column changed
        ' since it was loaded.
        strSql = "UPDATE [DeliveryEvent]" & vbNewLine & _
            "SET [DeliveryID] = @DeliveryID, [OrderID] = @OrderID, [DeliveryAcceptPerson] = @DeliveryAcceptPerson, [DeliveryAcceptSignature] = @DeliveryAcceptSignature, [PaymentType] = @PaymentType, [PaymentAmount] = @PaymentAmount, [DeliveryAcceptTimestamp] = @DeliveryAcceptTimestamp, [DeliverEmployeeID] = @DeliverEmployeeID, [DeliveredCartonCount] = @DeliveredCartonCount, [DeliveredHookCount] = @DeliveredHookCount, [HooksUsed] = @HooksUsed, [HooksReturned] = @HooksReturned, [GpsLongitude] = @GpsLongitude, [GpsLatitude] = @GpsLatitude, [DeviceID] = @DeviceID, [Temperature] = @Temperature" & vbNewLine & _
            "WHERE ([DeliveryEventID] = @DeliveryEventID)"

        CreateUpdate = New SqlCommand(strSql, scConnection, stTransaction) With
            {
                .CommandTimeout = SQLTIMEOUT
            }

        ' @DeliveryEventID comes first to match index 0 in SetParamsUpdate.
        With CreateUpdate.Parameters
            .Add("@DeliveryEventID", SqlDbType.Int)
            .Add("@DeliveryID", SqlDbType.Int)
            .Add("@OrderID", SqlDbType.Int)
            .Add("@DeliveryAcceptPerson", SqlDbType.VarChar)
            .Add("@DeliveryAcceptSignature", SqlDbType.Image)
            .Add("@PaymentType", SqlDbType.VarChar)
            .Add("@PaymentAmount", SqlDbType.Money)
            .Add("@DeliveryAcceptTimestamp", SqlDbType.DateTime)
            .Add("@DeliverEmployeeID", SqlDbType.Int)
            .Add("@DeliveredCartonCount", SqlDbType.Int)
            .Add("@DeliveredHookCount", SqlDbType.Int)
            .Add("@HooksUsed", SqlDbType.Int)
            .Add("@HooksReturned", SqlDbType.Int)
            .Add("@GpsLongitude", SqlDbType.Decimal)
            .Add("@GpsLatitude", SqlDbType.Decimal)
            .Add("@DeviceID", SqlDbType.Int)
            .Add("@Temperature", SqlDbType.Decimal)
        End With
    End Function

    Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String

        ' Deletes every row whose key equals the parameter. The command holds one parameter, which
        ' SetParamsDelete fills.
        strSql = "DELETE FROM [DeliveryEvent]" & vbNewLine & _
            "WHERE [DeliveryEventID] = @DeliveryEventID"

        CreateDelete = New SqlCommand(strSql, scConnection, stTransaction) With
            {
                .CommandTimeout = SQLTIMEOUT
            }

        With CreateDelete.Parameters
            .Add("@DeliveryEventID", SqlDbType.Int)
        End With
    End Function

    Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String

        ' With plain =, a NULL key would never match another NULL key, so the second branch pairs
        ' NULL keys explicitly. MERGE fails when two source rows match the same target row, so the
        ' list must not hold two records with the same saved key.
        strSql = "DECLARE @Output TABLE([DeliveryEventID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
            "MERGE INTO [DeliveryEvent] AS d" & vbNewLine & _
            "USING [#Source] AS s" & vbNewLine & _
            "ON (((d.[DeliveryEventID] IS NOT NULL AND s.[DeliveryEventID] IS NOT NULL AND d.[DeliveryEventID] = s.[DeliveryEventID]) OR (d.[DeliveryEventID] IS NULL AND s.[DeliveryEventID] IS NULL)))" & vbNewLine

        ' Partition fields add further equality conditions to the match. Every caller here passes
        ' Nothing, so matching is on DeliveryEventID alone.
        If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
            ' For a field named OrderID this appends AND (d.[OrderID] = s.[OrderID]) to the ON
            ' clause. Each name goes through EscapeSqlName before it is placed in the text.
            strSql &= "AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine
        End If

        ' This branch has no flag test, so a new record is inserted even when its dirty flag is
        ' False.
        If blnInsert Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            ' The key column is not in the insert list, so the table generates the key. The source
            ' row's key value, such as 0, is not written.
            strSql &= "    THEN INSERT ([DeliveryID], [OrderID], [DeliveryAcceptPerson], [DeliveryAcceptSignature], [PaymentType], [PaymentAmount], [DeliveryAcceptTimestamp], [DeliverEmployeeID], [DeliveredCartonCount], [DeliveredHookCount], [HooksUsed], [HooksReturned], [GpsLongitude], [GpsLatitude], [DeviceID], [Temperature])" & vbNewLine
            strSql &= "    VALUES (s.[DeliveryID], s.[OrderID], s.[DeliveryAcceptPerson], s.[DeliveryAcceptSignature], s.[PaymentType], s.[PaymentAmount], s.[DeliveryAcceptTimestamp], s.[DeliverEmployeeID], s.[DeliveredCartonCount], s.[DeliveredHookCount], s.[HooksUsed], s.[HooksReturned], s.[GpsLongitude], s.[GpsLatitude], s.[DeviceID], s.[Temperature])" & vbNewLine
        End If

        ' Without partition fields, this deletes every target row that has no counterpart in
        ' #Source. It covers the whole table, not just the keys that were uploaded.
        If blnDelete Then
            If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' With partition fields, only target rows whose partition columns equal an @-named
                ' value can be deleted. For example, OrderID gives d.[OrderID] = @OrderID.
                strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If

            strSql &= "    THEN DELETE" & vbNewLine
        End If

        If blnUpdate Then
            ' Matched rows are rewritten only when their uploaded flag is 1. Clean records still
            ' count as matched, which protects them from the delete branch.
            strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            ' Every non-key column is copied from the source row, so an update rewrites the whole
            ' record from the uploaded values.
            strSql &= "    THEN UPDATE SET d.[DeliveryID] = s.[DeliveryID], d.[OrderID] = s.[OrderID], d.[DeliveryAcceptPerson] = s.[DeliveryAcceptPerson], d.[DeliveryAcceptSignature] = s.[DeliveryAcceptSignature], d.[PaymentType] = s.[PaymentType], d.[PaymentAmount] = s.[PaymentAmount], d.[DeliveryAcceptTimestamp] = s.[DeliveryAcceptTimestamp], d.[DeliverEmployeeID] = s.[DeliverEmployeeID], d.[DeliveredCartonCount] = s.[DeliveredCartonCount], d.[DeliveredHookCount] = s.[DeliveredHookCount], d.[HooksUsed] = s.[HooksUsed], d.[HooksReturned] = s.[HooksReturned], d.[GpsLongitude] = s.[GpsLongitude], d.[GpsLatitude] = s.[GpsLatitude], d.[DeviceID] = s.[DeviceID], d.[Temperature] = s.[Temperature]" & vbNewLine
        End If

        ' INSERTED.[DeliveryEventID] is NULL for deletes. s.[__RecordIndex__] is NULL for deletes,
        ' because there is no source row.
        strSql &= "OUTPUT INSERTED.[DeliveryEventID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        strSql &= "SELECT * FROM @Output"

        ' The command has no parameters. All record data reaches the MERGE through #Source.
        CreateBulkMerge = New SqlCommand(strSql, scConnection, stTransaction) With
            {
                .CommandTimeout = SQLTIMEOUT
            }
    End Function

    Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String

        ' The join uses the same NULL-pairing key rule as the MERGE.
        strSql = "DELETE d" & vbNewLine & _
            "FROM [DeliveryEvent] d" & vbNewLine & _
            "INNER JOIN [#Source] s ON (((d.[DeliveryEventID] IS NOT NULL AND s.[DeliveryEventID] IS NOT NULL AND d.[DeliveryEventID] = s.[DeliveryEventID]) OR (d.[DeliveryEventID] IS NULL AND s.[DeliveryEventID] IS NULL)))"

        CreateBulkDelete = New SqlCommand(strSql, scConnection, stTransaction) With
            {
                .CommandTimeout = SQLTIMEOUT
            }
    End Function

    ''' <summary>
    ''' Closing brackets are doubled so that any name stays one identifier. For example, a]b becomes
    ''' [a]]b].
    ''' </summary>
    Private Shared Function EscapeSqlName(strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function
#End Region

#Region "Nested Classes"
    ''' <summary>
    ''' Maps each column to its position in a reader, with -1 for columns the reader lacks, for use
    ''' by the ordinal-based constructor.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldDeliveryEventID As Integer
        Public FieldDeliveryID As Integer
        Public FieldOrderID As Integer
        Public FieldDeliveryAcceptPerson As Integer
        Public FieldDeliveryAcceptSignature As Integer
        Public FieldPaymentType As Integer
        Public FieldPaymentAmount As Integer
        Public FieldDeliveryAcceptTimestamp As Integer
        Public FieldDeliverEmployeeID As Integer
        Public FieldDeliveredCartonCount As Integer
        Public FieldDeliveredHookCount As Integer
        Public FieldHooksUsed As Integer
        Public FieldHooksReturned As Integer
        Public FieldGpsLongitude As Integer
        Public FieldGpsLatitude As Integer
        Public FieldDeviceID As Integer
        Public FieldTemperature As Integer

        ''' <summary>
        ''' Reader column names are lowered before the search but the prefix is not. A prefix
        ''' containing capitals therefore finds nothing. IndexOf takes the first match, so a
        ''' duplicated name resolves to its earliest column.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFieldNames As New List(Of String)

            ' The names are collected once per call and lowered. Each of the 17 lookups below then
            ' scans this list from the start.
            For intField As Integer = 0 To drReader.FieldCount - 1
                lstFieldNames.Add(drReader.GetName(intField).ToLower())
            Next

            ' If() turns a Nothing prefix into an empty string, so the bare name is searched. With
            ' a prefix of "d_", the key is looked for under "d_deliveryeventid".
            FieldDeliveryEventID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveryeventid")
            FieldDeliveryID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveryid")
            FieldOrderID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "orderid")
            FieldDeliveryAcceptPerson = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveryacceptperson")
            FieldDeliveryAcceptSignature = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveryacceptsignature")
            FieldPaymentType = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "paymenttype")
            FieldPaymentAmount = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "paymentamount")
            FieldDeliveryAcceptTimestamp = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveryaccepttimestamp")
            FieldDeliverEmployeeID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveremployeeid")
            FieldDeliveredCartonCount = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveredcartoncount")
            FieldDeliveredHookCount = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deliveredhookcount")
            FieldHooksUsed = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "hooksused")
            FieldHooksReturned = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "hooksreturned")
            FieldGpsLongitude = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "gpslongitude")
            FieldGpsLatitude = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "gpslatitude")
            FieldDeviceID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "deviceid")
            FieldTemperature = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty)) & "temperature")
        End Sub
    End Class

    ''' <summary>
    ''' Counts of MERGE actions returned by the bulk merges. A default instance has every count at
    ''' 0. Total is set once in the constructor and does not follow later changes to the public
    ''' fields.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' Total is the sum of the three counts. For example, 3 inserts, 2 updates and 1 delete
        ''' give a Total of 6.
        ''' </summary>
        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure
#End Region

#Region "Async"
    ''' <summary>
    ''' Same semantics as Sync: table rows whose key is not in the list are deleted, and the list's
    ''' records end up existing and clean.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of SmsDeliveryEvent), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Matches records by key only, as Delete does, and returns the number of rows removed.
    ''' </summary>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of SmsDeliveryEvent), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same steps and same ordering rules as BulkMerge. Flags are cleared only after the merge and
    ''' the drop both succeed.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(atRecords() As SmsDeliveryEvent, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim cResult As Changes

        ' Creation is awaited before the Try for the same reason as in BulkMerge: the Finally must
        ' not drop a table that was never made.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                cResult = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            ' The drop runs even when the upload or the merge throws, so the connection can create
            ' #Source again later.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        For Each t As SmsDeliveryEvent In atRecords
            t.m_blnIsNew = False
            t.m_blnIsDirty = False
        Next

        Return cResult
    End Function

    Private Shared Async Function BulkDeleteAsync(atRecords() As SmsDeliveryEvent, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        Dim cDeleted As Integer

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            ' Builds the same one-column table as BulkDelete, one row per record.
            Using dtSource As DataTable = CreateBulkDeleteTable()
                For Each t As SmsDeliveryEvent In atRecords
                    Dim drDeleteRow As DataRow = dtSource.NewRow()
                    t.SetRowDelete(drDeleteRow)
                    dtSource.Rows.Add(drDeleteRow)
                Next

                Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bcCopy.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtSource.Columns
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    bcCopy.WriteToServer(dtSource)
                End Using
            End Using

            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' The awaited count is kept in cDeleted and returned only after the Finally has
                ' dropped #Source.
                cDeleted = Await scDelete.ExecuteNonQueryAsync()
            End Using
        Finally
            ' Dropping here frees the #Source name even when the delete fails.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        Return cDeleted
    End Function

    Private Shared Async Function ProcessMergeAsync(atRecords() As SmsDeliveryEvent, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        ' Follows the same read-back as ProcessMerge: key, action and record index by position,
        ' with the reads awaited.
        Using drResults As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                Do While Await drResults.ReadAsync()
                    If (Not drResults.IsDBNull(2)) Then
                        atRecords(CInt(drResults(2))).DeliveryEventID = CInt(drResults(0))
                    End If

                    Select Case CStr(drResults(1)).ToLower()
                        Case "insert"
                            intInserted += 1

                        Case "update"
                            intUpdated += 1

                        Case "delete"
                            intDeleted += 1

                    End Select
                Loop
            Finally
                drResults.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As SmsDeliveryEvent, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Using dtSource As DataTable = CreateBulkMergeTable()
            For Each t As SmsDeliveryEvent In atRecords
                Dim drMergeRow As DataRow = dtSource.NewRow()
                t.SetRowMerge(drMergeRow)
                dtSource.Rows.Add(drMergeRow)
            Next

            Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bcCopy.DestinationTableName = "#Source"

                For Each dcColumn As DataColumn In dtSource.Columns
                    bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                ' The upload is awaited, so the MERGE in BulkMergeAsync starts only once every row
                ' is in #Source.
                Await bcCopy.WriteToServerAsync(dtSource)
            End Using
        End Using
    End Function

    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        ' Same definition as CreateMergeSourceTempTable. The two strings must be changed together,
        ' or the sync and async paths upload into different shapes.
        Dim strSql As String = "CREATE TABLE [#Source] ([DeliveryEventID] INT, [DeliveryID] INT, [OrderID] INT, [DeliveryAcceptPerson] VARCHAR(MAX), [DeliveryAcceptSignature] IMAGE, [PaymentType] VARCHAR(MAX), [PaymentAmount] MONEY, [DeliveryAcceptTimestamp] DATETIME, [DeliverEmployeeID] INT, [DeliveredCartonCount] INT, [DeliveredHookCount] INT, [HooksUsed] INT, [HooksReturned] INT, [GpsLongitude] DECIMAL(29,9), [GpsLatitude] DECIMAL(29,9), [DeviceID] INT, [Temperature] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        ' Same one-column definition as CreateDeleteSourceTempTable.
        Dim strSql As String = "CREATE TABLE [#Source] ([DeliveryEventID] INT)"

        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        ' Runs the same DROP statement as DropSourceTempTable, with the execution awaited.
        Dim strSql As String = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
        ' The awaited result is the first column of the first row, or Nothing when there are no
        ' rows.
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of SmsDeliveryEvent)
        Dim cSmsDeliveryEvent As SmsDeliveryEvent = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                ' At most one row is read. Any further rows the command returns are ignored.
                If Await drReader.ReadAsync() Then
                    cSmsDeliveryEvent = New SmsDeliveryEvent(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return cSmsDeliveryEvent
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of SmsDeliveryEvent))
        Dim lstSmsDeliveryEvent As New List(Of SmsDeliveryEvent)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                Do While Await drReader.ReadAsync()
                    ' Uses the positional constructor, so the command must return columns in
                    ' CreateSelect order.
                    lstSmsDeliveryEvent.Add(New SmsDeliveryEvent(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstSmsDeliveryEvent
    End Function

    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            ' CInt converts the boxed COUNT(*) result once the await completes.
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of SmsDeliveryEvent))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(intDeliveryEventID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of SmsDeliveryEvent)
        ' Same parameterised filter as LoadByID. The result is Nothing when no row has the ID.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[DeliveryEventID] = @DeliveryEventID"}, New SqlParameter() {CreateParam("@DeliveryEventID", SqlDbType.Int, intDeliveryEventID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        ' Chooses between INSERT and UPDATE by the same rule as Save: a new record always inserts,
        ' and a clean existing record causes no round trip.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                ' The key comes from the SELECT on @Output, as in Save. The flags are cleared only
                ' after the insert returns.
                DeliveryEventID = CInt(Await scCommand.ExecuteScalarAsync())
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                ' The flags are cleared only after the awaited UPDATE completes. A failure leaves
                ' the record dirty for a retry.
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        ' A record that was never saved sends nothing, and the flags are left as they were after
        ' the delete, as in Delete.
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same filtering as Save: only new or dirty records go up, and delete stays off.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of SmsDeliveryEvent), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' The records are collected in input order, so __RecordIndex__ positions match the array
        ' passed to BulkMergeAsync.
        Dim ilstDirtyRecords As New LinkedList(Of SmsDeliveryEvent)

        For Each t As SmsDeliveryEvent In lstRecords
            If (t.m_blnIsNew) OrElse (t.m_blnIsDirty) Then
                ilstDirtyRecords.AddLast(t)
            End If
        Next

        Return Await BulkMergeAsync(ilstDirtyRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function
#End Region
End Class
