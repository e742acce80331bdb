' Reads [DeliveryDetails] rows into objects. LoadByOrderID builds a parameterised SELECT through
' CreateSelect, and LoadFromCommandList runs it and turns each row into an instance through the
' reader constructor; the first result is returned. The caller supplies the open connection and
' any transaction, and the command is disposed after the read.
Option Strict On

Imports System.Data.SqlClient

''' <summary>
''' One row of [DeliveryDetails], read only: the sync reads these rows and never writes them.
''' </summary>
Public Class SmsDeliveryDetails

    ''' <summary>
    ''' CommandTimeout is in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30

    Private m_intDeliveryID As Integer
    ''' <summary>
    ''' Stays 0 when [OrderID] is NULL, because the constructor then skips it, so a 0 here cannot be
    ''' told apart from a NULL.
    ''' </summary>
    Private m_intOrderID As Integer

    Public ReadOnly Property DeliveryID() As Integer
        Get
            Return m_intDeliveryID
        End Get
    End Property

    Public ReadOnly Property OrderID() As Integer
        Get
            Return m_intOrderID
        End Get
    End Property

    ''' <summary>
    ''' Reads by position, so it depends on CreateSelect's column order. A NULL reads as Nothing.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' CInt of a DBNull throws, so this relies on [DeliveryID] never being NULL.
        m_intDeliveryID = CInt(drReader.Item(0))
        If Not drReader.IsDBNull(1) Then m_intOrderID = CInt(drReader.Item(1))
    End Sub

    ''' <summary>
    ''' The first row whose [OrderID] matches, or Nothing when none does.
    ''' </summary>
    Public Shared Function LoadByOrderID(
        ByVal intOrderID As Integer,
        ByVal scConnection As SqlConnection,
        Optional ByVal stTransaction As SqlTransaction = Nothing
    ) As SmsDeliveryDetails

        ' The order ID travels as an Int parameter, not in the SQL text; the WHERE fragment only
        ' names @OrderID.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[OrderID] = @OrderID"}, New SqlParameter() _
        {
            New SqlParameter("@OrderID", SqlDbType.Int) With {.Value = intOrderID}
        }, scConnection, stTransaction)
            ' Every matching row is read into the list before FirstOrDefault picks one. With no
            ' ORDER BY, the server decides which row comes first, and an empty result gives
            ' Nothing.
            Return LoadFromCommandList(scCommand).FirstOrDefault()
        End Using
    End Function

    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of SmsDeliveryDetails)
        Dim lstRecords As New List(Of SmsDeliveryDetails)
        ' ExecuteReader needs scConnection to be open. When the connection has a transaction
        ' pending, SqlClient also needs that transaction on the command, which CreateSelect sets
        ' from stTransaction.
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstRecords.Add(New SmsDeliveryDetails(drReader))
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

        ' This column order fixes the positions the constructor reads: 0 is [DeliveryID] and 1 is
        ' [OrderID].
        Dim strSQL As String = "SELECT [DeliveryID], [OrderID]" & vbNewLine &
            "FROM [DeliveryDetails]"
        ' Each fragment is wrapped in parentheses and joined with AND, so {"a = 1", "b = 2 OR c =
        ' 3"} gives WHERE (a = 1) AND (b = 2 OR c = 3). Nothing or an empty array gives no WHERE
        ' at all.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then _
            strSQL &= vbNewLine &
                      "WHERE (" & String.Join(")" & vbNewLine &
                      "AND (", astrWhere) & ")"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        ' A SqlParameter can belong to only one command's collection, so the array passed in
        ' cannot be added to another command afterwards.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class
