' Reads every [Vehicle] row into a list. LoadAll builds an unfiltered SELECT through CreateSelect,
' and LoadFromCommandList runs it, making one instance per row through the reader constructor. The
' caller owns the open connection and any transaction, and the command is disposed after the read.
Option Strict On

Imports System.Data.SqlClient

''' <summary>
''' One row of [Vehicle], read only: the sync reads these rows and never writes them.
''' </summary>
Public Class SmsVehicle

    ''' <summary>
    ''' CommandTimeout is in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30

    Private m_intVehicleID As Integer
    ''' <summary>
    ''' Stays Nothing when [CarPlate] is NULL.
    ''' </summary>
    Private m_strCarPlate As String

    Public ReadOnly Property VehicleID() As Integer
        Get
            Return m_intVehicleID
        End Get
    End Property

    Public ReadOnly Property CarPlate() As String
        Get
            Return m_strCarPlate
        End Get
    End Property

    ''' <summary>
    ''' Reads by position, so it depends on CreateSelect's column order. A NULL reads as Nothing.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' Position 0 is [VehicleID], which must not be NULL, because CInt of a DBNull throws.
        m_intVehicleID = CInt(drReader.Item(0))
        If Not drReader.IsDBNull(1) Then m_strCarPlate = CStr(drReader.Item(1))
    End Sub

    Public Shared Function LoadAll(
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As List(Of SmsVehicle)

        ' With no WHERE fragments and no parameters, every row of [Vehicle] is returned, in no set
        ' order. An empty table gives an empty list, not Nothing.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of SmsVehicle)
        Dim lstRecords As New List(Of SmsVehicle)
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstRecords.Add(New SmsVehicle(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(
        ByVal astrWhere As String(),
        ByVal aspParams As SqlParameter(),
        ByVal scConnection As SqlConnection,
        ByVal stTransaction As SqlTransaction
    ) As SqlCommand

        ' Positions 0 and 1 here are the ones the constructor reads, so reordering these columns
        ' breaks it.
        Dim strSQL As String = "SELECT [VehicleID], [CarPlate]" & vbNewLine &
            "FROM [Vehicle]"
        ' Fragments are parenthesised and joined with AND; LoadAll passes Nothing, so there this
        ' branch adds nothing.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then _
            strSQL &= vbNewLine &
                      "WHERE (" & String.Join(")" & vbNewLine &
                      "AND (", astrWhere) & ")"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class
