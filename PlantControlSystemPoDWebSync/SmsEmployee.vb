Option Strict On

Imports System.Data.SqlClient

''' <summary>
''' One row of [Employee], read only: the sync reads these rows and never writes them.
''' </summary>
Public Class SmsEmployee

    ''' <summary>
    ''' CommandTimeout is in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30

    ''' <summary>
    ''' Each field keeps its type default until the reader constructor assigns it, so a NULL column
    ''' leaves 0, Nothing or False here.
    ''' </summary>
    Private m_intEmployeeID As Integer
    Private m_strEmployeeFirstName As String
    Private m_strEmployeeLastName As String
    Private m_blnEmployeeInactive As Boolean
    Private m_abytEmployeePasswordHash As Byte()
    Private m_abytEmployeePasswordSalt As Byte()

    Public ReadOnly Property EmployeeID() As Integer
        Get
            Return m_intEmployeeID
        End Get
    End Property

    Public ReadOnly Property EmployeeFirstName() As String
        Get
            Return m_strEmployeeFirstName
        End Get
    End Property

    Public ReadOnly Property EmployeeLastName() As String
        Get
            Return m_strEmployeeLastName
        End Get
    End Property

    Public ReadOnly Property EmployeeInactive() As Boolean
        Get
            Return m_blnEmployeeInactive
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the stored array itself, not a copy, so changing its bytes also changes
    ''' what this object holds.
    ''' </summary>
    Public ReadOnly Property EmployeePasswordHash() As Byte()
        Get
            Return m_abytEmployeePasswordHash
        End Get
    End Property

    Public ReadOnly Property EmployeePasswordSalt() As Byte()
        Get
            Return m_abytEmployeePasswordSalt
        End Get
    End Property

    ''' <summary>
    ''' Reads by position, so it depends on CreateSelect's column order. A NULL reads as Nothing.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' Column 0 has no DBNull check, unlike the others, so a NULL ID makes CInt throw
        ' InvalidCastException and no object is built.
        m_intEmployeeID = CInt(drReader.Item(0))
        If Not drReader.IsDBNull(1) Then m_strEmployeeFirstName = CStr(drReader.Item(1))
        If Not drReader.IsDBNull(2) Then m_strEmployeeLastName = CStr(drReader.Item(2))
        ' A NULL flag is skipped and stays False, so NULL and False look the same to callers.
        If Not drReader.IsDBNull(3) Then m_blnEmployeeInactive = CBool(drReader.Item(3))
        ' DirectCast only succeeds when the column comes back as a byte array, such as a binary or
        ' varbinary column; any other type throws InvalidCastException.
        If Not drReader.IsDBNull(4) Then m_abytEmployeePasswordHash = DirectCast(drReader.Item(4), Byte())
        If Not drReader.IsDBNull(5) Then m_abytEmployeePasswordSalt = DirectCast(drReader.Item(5), Byte())
    End Sub

    Public Shared Function LoadAll(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As List(Of SmsEmployee)

        ' Passing Nothing for both arrays gives a query with no WHERE clause and no parameters, so
        ' every row of the table is returned.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of SmsEmployee)
        Dim lstRecords As New List(Of SmsEmployee)
        ' Rows become objects in the order the reader returns them, and no query here has an ORDER
        ' BY, so that order is not fixed.
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstRecords.Add(New SmsEmployee(drReader))
                End While
            Finally
                ' Runs even if a constructor call throws partway, so the reader is closed before
                ' the command's owner disposes it.
                drReader.Close()
            End Try
        End Using
        ' With no rows this is an empty list, never Nothing.
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(
        ByVal astrWhere As String(),
        ByVal aspParams As SqlParameter(),
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        ' The reader constructor reads these columns by position, so this order must stay.
        Dim strSQL As String = "SELECT [EmployeeID], [EmployeeFirstName], [EmployeeLastName], [EmployeeInactive], [EmployeePasswordHash], [EmployeePasswordSalt]" & vbNewLine &
            "FROM [Employee]"
        ' Each clause gets its own parentheses before the AND join, so {"A = 1 OR B = 2", "C = 3"}
        ' gives WHERE (A = 1 OR B = 2) AND (C = 3).
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then _
            strSQL &= vbNewLine &
                      "WHERE (" & String.Join(")" & vbNewLine &
                      "AND (", astrWhere) & ")"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        ' Parameter names must match the names used in the WHERE clauses, since SqlClient binds
        ' them by name.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class
