' Part of the SQL Server stand-in: the TDS packets, tokens and data types that the program's SqlClient
' sends and reads.
Imports System.IO
Imports System.Text

''' <summary>
''' A column's SQL Server type, as a result set or a parameter carries it.
''' </summary>
Public Class SqlType
    Public Enum Kinds
        Int
        BigInt
        SmallInt
        TinyInt
        Bit
        [Decimal]
        Money
        SmallMoney
        Float
        Real
        DateTime
        SmallDateTime
        DateTime2
        [Date]
        Guid
        [String]
        Binary
    End Enum

    Public Kind As Kinds
    Public Precision As Integer = 18
    Public Scale As Integer
    ''' <summary>
    ''' A VARCHAR, CHAR or TEXT column: its text goes out in the collation's code page (1252).
    ''' </summary>
    Public Ansi As Boolean

    Public Sub New(kndKind As Kinds, Optional intPrecision As Integer = 18, Optional intScale As Integer = 0)
        Kind = kndKind
        Precision = intPrecision
        Scale = intScale
    End Sub

    ''' <summary>
    ''' The type of a declared column, e.g. "DECIMAL(29,9)" or "VARCHAR(-1)"; Nothing when unknown.
    ''' </summary>
    Public Shared Function FromDeclared(strDeclared As String) As SqlType
        If String.IsNullOrEmpty(strDeclared) Then Return Nothing
        Dim mtType = RegularExpressions.Regex.Match(strDeclared.ToUpperInvariant(), "^\s*(\w+)\s*(?:\(\s*(-?\d+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim strName As String = mtType.Groups(1).Value
        Dim intArg1 As Integer = If(mtType.Groups(2).Success, Integer.Parse(mtType.Groups(2).Value), -1)
        Select Case strName
            Case "INT", "INTEGER" : Return New SqlType(Kinds.Int)
            Case "BIGINT" : Return New SqlType(Kinds.BigInt)
            Case "SMALLINT" : Return New SqlType(Kinds.SmallInt)
            Case "TINYINT" : Return New SqlType(Kinds.TinyInt)
            Case "BIT" : Return New SqlType(Kinds.Bit)
            Case "DECIMAL", "NUMERIC"
                Return New SqlType(Kinds.Decimal, If(intArg1 > 0, intArg1, 18), If(mtType.Groups(3).Success, Integer.Parse(mtType.Groups(3).Value), 0))
            Case "MONEY" : Return New SqlType(Kinds.Money)
            Case "SMALLMONEY" : Return New SqlType(Kinds.SmallMoney)
            Case "FLOAT" : Return New SqlType(Kinds.Float)
            Case "REAL" : Return New SqlType(Kinds.Real)
            Case "DATETIME" : Return New SqlType(Kinds.DateTime)
            Case "SMALLDATETIME" : Return New SqlType(Kinds.SmallDateTime)
            Case "DATETIME2" : Return New SqlType(Kinds.DateTime2, 0, If(intArg1 >= 0, intArg1, 7))
            Case "DATE" : Return New SqlType(Kinds.Date)
            Case "UNIQUEIDENTIFIER" : Return New SqlType(Kinds.Guid)
            ' A declared length such as VARCHAR(50) is dropped here, and the column is later sent
            ' as a MAX type whatever its length.
            Case "VARCHAR", "CHAR", "TEXT" : Return New SqlType(Kinds.String) With {.Ansi = True}
            Case "NVARCHAR", "NCHAR", "NTEXT" : Return New SqlType(Kinds.String)
            Case "VARBINARY", "BINARY", "IMAGE", "BLOB" : Return New SqlType(Kinds.Binary)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The type of an expression column, from the first value that is not NULL.
    ''' </summary>
    Public Shared Function FromValue(objValue As Object) As SqlType
        Select Case True
            Case TypeOf objValue Is Long
                Dim lngValue As Long = CLng(objValue)
                ' A SQLite integer within the 32-bit range is reported as INT and a larger one as
                ' BIGINT, so the type of one expression can change from query to query, where SQL
                ' Server fixes it by the expression.
                Return New SqlType(If(lngValue >= Integer.MinValue AndAlso lngValue <= Integer.MaxValue, Kinds.Int, Kinds.BigInt))
            Case TypeOf objValue Is Integer, TypeOf objValue Is Short, TypeOf objValue Is Byte : Return New SqlType(Kinds.Int)
            Case TypeOf objValue Is Boolean : Return New SqlType(Kinds.Bit)
            Case TypeOf objValue Is Double, TypeOf objValue Is Single : Return New SqlType(Kinds.Float)
            Case TypeOf objValue Is Decimal : Return New SqlType(Kinds.Decimal, 38, 9)
            Case TypeOf objValue Is Date : Return New SqlType(Kinds.DateTime2, 0, 7)
            Case TypeOf objValue Is Guid : Return New SqlType(Kinds.Guid)
            Case TypeOf objValue Is Byte() : Return New SqlType(Kinds.Binary)
        End Select
        Return New SqlType(Kinds.String)
    End Function
End Class

''' <summary>
''' Builds a message of tokens.
''' </summary>
Public Class TdsWriter
    Private ReadOnly m_msBuffer As New MemoryStream
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Function ToArray() As Byte()
        Return m_msBuffer.ToArray()
    End Function

    Public Sub U8(intValue As Integer)
        m_msBuffer.WriteByte(CByte(intValue And &HFF))
    End Sub

    Public Sub U16(intValue As Integer)
        Bytes(BitConverter.GetBytes(CUShort(intValue And &HFFFF)))
    End Sub

    Public Sub I32(intValue As Integer)
        Bytes(BitConverter.GetBytes(intValue))
    End Sub

    Public Sub I64(lngValue As Long)
        Bytes(BitConverter.GetBytes(lngValue))
    End Sub

    Public Sub Bytes(abytValue As Byte())
        m_msBuffer.Write(abytValue, 0, abytValue.Length)
    End Sub

    Public Sub BVarChar(strValue As String)
        U8(strValue.Length)
        Bytes(Encoding.Unicode.GetBytes(strValue))
    End Sub

    Public Sub UsVarChar(strValue As String)
        U16(strValue.Length)
        Bytes(Encoding.Unicode.GetBytes(strValue))
    End Sub

    Public Sub EnvChange(intType As Integer, abytNew As Byte(), abytOld As Byte())
        U8(&HE3)
        U16(3 + abytNew.Length + abytOld.Length)
        U8(intType)
        U8(abytNew.Length)
        Bytes(abytNew)
        U8(abytOld.Length)
        Bytes(abytOld)
    End Sub

    Public Sub EnvChangeText(intType As Integer, strNew As String, strOld As String)
        U8(&HE3)
        U16(3 + 2 * (strNew.Length + strOld.Length))
        U8(intType)
        BVarChar(strNew)
        BVarChar(strOld)
    End Sub

    ''' <summary>
    ''' DONE (&amp;HFD), DONEPROC (&amp;HFE) or DONEINPROC (&amp;HFF). Status: 1 more, 2 error, &amp;H10 count.
    ''' </summary>
    Public Sub Done(intToken As Integer, intStatus As Integer, intCommand As Integer, lngCount As Long)
        U8(intToken)
        U16(intStatus)
        U16(intCommand)
        I64(lngCount)
    End Sub

    Public Sub [Error](strMessage As String)
        Dim strServer As String = "SqlServerStandIn"
        U8(&HAA)
        U16(4 + 1 + 1 + 2 + 2 * strMessage.Length + 1 + 2 * strServer.Length + 1 + 4)
        I32(50000)
        U8(1)
        U8(16)
        UsVarChar(strMessage)
        BVarChar(strServer)
        BVarChar("")
        I32(1)
    End Sub

    Public Sub ColMetadata(lstColumns As List(Of ResultColumn))
        U8(&H81)
        U16(lstColumns.Count)
        For Each rcColumn In lstColumns
            I32(0)
            U16(If(rcColumn.Identity, &H11, &H9))
            TypeInfo(rcColumn.Type)
            BVarChar(rcColumn.Name)
        Next
    End Sub

    Public Sub TypeInfo(stType As SqlType)
        Select Case stType.Kind
            Case SqlType.Kinds.Int : U8(&H26) : U8(4)
            Case SqlType.Kinds.BigInt : U8(&H26) : U8(8)
            Case SqlType.Kinds.SmallInt : U8(&H26) : U8(2)
            Case SqlType.Kinds.TinyInt : U8(&H26) : U8(1)
            Case SqlType.Kinds.Bit : U8(&H68) : U8(1)
            ' Decimals always announce 17 bytes, where SQL Server sizes the value by its precision
            ' (5, 9, 13 or 17 bytes).
            Case SqlType.Kinds.Decimal : U8(&H6A) : U8(17) : U8(stType.Precision) : U8(stType.Scale)
            Case SqlType.Kinds.Money : U8(&H6E) : U8(8)
            Case SqlType.Kinds.SmallMoney : U8(&H6E) : U8(4)
            Case SqlType.Kinds.Float : U8(&H6D) : U8(8)
            Case SqlType.Kinds.Real : U8(&H6D) : U8(4)
            Case SqlType.Kinds.DateTime : U8(&H6F) : U8(8)
            Case SqlType.Kinds.SmallDateTime : U8(&H6F) : U8(4)
            Case SqlType.Kinds.DateTime2 : U8(&H2A) : U8(stType.Scale)
            Case SqlType.Kinds.Date : U8(&H28)
            Case SqlType.Kinds.Guid : U8(&H24) : U8(16)
            ' Strings and binaries are always announced with length 0xFFFF, that is as
            ' VARCHAR(MAX), NVARCHAR(MAX) or VARBINARY(MAX), so their values go out as PLP chunks,
            ' unlike SQL Server, which announces the declared length.
            Case SqlType.Kinds.String : U8(If(stType.Ansi, &HA7, &HE7)) : U16(&HFFFF) : Bytes(Collation)
            Case SqlType.Kinds.Binary : U8(&HA5) : U16(&HFFFF)
        End Select
    End Sub

    ''' <summary>
    ''' One value of a ROW token, in the form its TYPE_INFO announced.
    ''' </summary>
    Public Sub Value(stType As SqlType, objValue As Object)
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then
            If stType.Kind = SqlType.Kinds.String OrElse stType.Kind = SqlType.Kinds.Binary Then I64(-1) Else U8(0)
            Return
        End If
        Select Case stType.Kind
            Case SqlType.Kinds.Int : U8(4) : I32(CInt(Convert.ToInt64(objValue)))
            Case SqlType.Kinds.BigInt : U8(8) : I64(Convert.ToInt64(objValue))
            Case SqlType.Kinds.SmallInt : U8(2) : U16(CShort(Convert.ToInt64(objValue)))
            Case SqlType.Kinds.TinyInt : U8(1) : U8(CInt(Convert.ToInt64(objValue)))
            Case SqlType.Kinds.Bit : U8(1) : U8(If(Values.ToBoolean(objValue), 1, 0))
            Case SqlType.Kinds.Decimal
                Dim decValue As Decimal = Convert.ToDecimal(objValue, Globalization.CultureInfo.InvariantCulture)
                ' Digits past the scale are cut off, where SQL Server rounds when converting to a
                ' smaller scale; for example, 1.235 at scale 2 gives 123.5, truncated to 123, and
                ' is sent as 1.23.
                Dim decScaled As Decimal = Decimal.Truncate(Math.Abs(decValue) * CDec(Math.Pow(10, stType.Scale)))
                Dim aintBits As Integer() = Decimal.GetBits(decScaled)
                U8(17) : U8(If(decValue < 0, 0, 1)) : I32(aintBits(0)) : I32(aintBits(1)) : I32(aintBits(2)) : I32(0)
            Case SqlType.Kinds.Money
                Dim lngMoney As Long = CLng(Convert.ToDecimal(objValue, Globalization.CultureInfo.InvariantCulture) * 10000D)
                U8(8) : I32(CInt(lngMoney >> 32)) : Bytes(BitConverter.GetBytes(CUInt(lngMoney And &HFFFFFFFFL)))
            Case SqlType.Kinds.SmallMoney
                U8(4) : I32(CInt(Convert.ToDecimal(objValue, Globalization.CultureInfo.InvariantCulture) * 10000D))
            Case SqlType.Kinds.Float : U8(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(objValue, Globalization.CultureInfo.InvariantCulture)))
            Case SqlType.Kinds.Real : U8(4) : Bytes(BitConverter.GetBytes(Convert.ToSingle(objValue, Globalization.CultureInfo.InvariantCulture)))
            Case SqlType.Kinds.DateTime
                Dim dtValue As Date = Values.ToDate(objValue)
                Dim intTicks As Integer = CInt(Math.Round(dtValue.TimeOfDay.TotalMilliseconds * 0.3))
                U8(8) : I32(CInt((dtValue.Date - New Date(1900, 1, 1)).TotalDays)) : I32(intTicks)
            Case SqlType.Kinds.SmallDateTime
                Dim dtValue As Date = Values.ToDate(objValue)
                U8(4) : U16(CInt((dtValue.Date - New Date(1900, 1, 1)).TotalDays)) : U16(CInt(dtValue.TimeOfDay.TotalMinutes))
            Case SqlType.Kinds.DateTime2
                Dim dtValue As Date = Values.ToDate(objValue)
                Dim intTimeLength As Integer = If(stType.Scale <= 2, 3, If(stType.Scale <= 4, 4, 5))
                Dim lngTime As Long = dtValue.TimeOfDay.Ticks \ CLng(Math.Pow(10, 7 - stType.Scale))
                U8(intTimeLength + 3)
                Bytes(BitConverter.GetBytes(lngTime).Take(intTimeLength).ToArray())
                Bytes(BitConverter.GetBytes(CInt((dtValue.Date - Date.MinValue).TotalDays)).Take(3).ToArray())
            Case SqlType.Kinds.Date
                U8(3) : Bytes(BitConverter.GetBytes(CInt((Values.ToDate(objValue).Date - Date.MinValue).TotalDays)).Take(3).ToArray())
            Case SqlType.Kinds.Guid
                U8(16) : Bytes(If(TypeOf objValue Is Guid, DirectCast(objValue, Guid), Guid.Parse(objValue.ToString())).ToByteArray())
            Case SqlType.Kinds.String
                Plp(If(stType.Ansi, Encoding.GetEncoding(1252), Encoding.Unicode).GetBytes(Values.ToText(objValue)))
            Case SqlType.Kinds.Binary
                Plp(If(TypeOf objValue Is Byte(), DirectCast(objValue, Byte()), Encoding.UTF8.GetBytes(objValue.ToString())))
        End Select
    End Sub

    Private Sub Plp(abytValue As Byte())
        I64(abytValue.Length)
        If abytValue.Length > 0 Then
            I32(abytValue.Length)
            Bytes(abytValue)
        End If
        I32(0)
    End Sub
End Class

''' <summary>
''' Reads a message that the client sent.
''' </summary>
Public Class TdsReader
    Private ReadOnly m_abytData As Byte()
    Public Position As Integer

    Public Sub New(abytData As Byte())
        m_abytData = abytData
    End Sub

    Public ReadOnly Property Remaining As Integer
        Get
            Return m_abytData.Length - Position
        End Get
    End Property

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= m_abytData.Length
        End Get
    End Property

    Public Function U8() As Integer
        Position += 1
        Return m_abytData(Position - 1)
    End Function

    Public Function U16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(m_abytData, Position - 2)
    End Function

    Public Function I32() As Integer
        Position += 4
        Return BitConverter.ToInt32(m_abytData, Position - 4)
    End Function

    Public Function I64() As Long
        Position += 8
        Return BitConverter.ToInt64(m_abytData, Position - 8)
    End Function

    Public Function Bytes(intCount As Integer) As Byte()
        Dim abytValue(intCount - 1) As Byte
        Array.Copy(m_abytData, Position, abytValue, 0, intCount)
        Position += intCount
        Return abytValue
    End Function

    Public Function Text(intChars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(2 * intChars))
    End Function

    Public Function BVarChar() As String
        Return Text(U8())
    End Function

    Public Function UsVarChar() As String
        Return Text(U16())
    End Function

    Public Sub SkipAllHeaders()
        Dim intTotalLength As Integer = I32()
        Position += intTotalLength - 4
    End Sub

    ''' <summary>
    ''' A TYPE_INFO as the client sends it for a parameter or a bulk-load column.
    ''' </summary>
    Public Function TypeInfo() As InputType
        Dim itType As New InputType With {.Token = U8()}
        Select Case itType.Token
            Case &H30, &H32 : itType.FixedLength = 1
            Case &H34 : itType.FixedLength = 2
            Case &H38, &H3B, &H3A, &H7A : itType.FixedLength = 4
            Case &H7F, &H3E, &H3D, &H3C : itType.FixedLength = 8
            Case &H1F : itType.FixedLength = 0
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F : itType.MaxLength = U8()
            Case &H6A, &H6C : itType.MaxLength = U8() : itType.Precision = U8() : itType.Scale = U8()
            Case &H28
            ' Time (0x29) and datetimeoffset (0x2B) are accepted here, but Value has no case for
            ' them and throws NotSupportedException, whereas SQL Server takes such parameters.
            Case &H29, &H2A, &H2B : itType.Scale = U8()
            Case &HA5, &HAD : itType.MaxLength = U16()
            ' The five collation bytes are skipped, so Value decodes every VARCHAR as code page
            ' 1252 whatever collation the client sent.
            Case &HA7, &HAF, &HE7, &HEF : itType.MaxLength = U16() : Bytes(5)
            Case &H22 : itType.MaxLength = I32()
            Case &H23, &H63 : itType.MaxLength = I32() : Bytes(5)
            ' Types such as XML, UDT and sql_variant throw here, though SQL Server accepts them as
            ' parameters.
            Case Else : Throw New NotSupportedException("Unsupported data type 0x" & itType.Token.ToString("X2"))
        End Select
        Return itType
    End Function

    ''' <summary>
    ''' One value in the form of its TYPE_INFO, as a .NET value (Nothing for NULL).
    ''' </summary>
    Public Function Value(itType As InputType) As Object
        Dim abytData As Byte()
        Select Case itType.Token
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                If itType.MaxLength = &HFFFF Then
                    abytData = Plp()
                Else
                    Dim intLength As Integer = U16()
                    abytData = If(intLength = &HFFFF, Nothing, Bytes(intLength))
                End If
            Case &H22, &H23, &H63
                Dim intLength As Integer = I32()
                abytData = If(intLength = -1, Nothing, Bytes(intLength))
            Case &H30, &H32, &H34, &H38, &H3B, &H3A, &H7A, &H7F, &H3E, &H3D, &H3C, &H1F
                abytData = If(itType.FixedLength = 0, Nothing, Bytes(itType.FixedLength))
            Case Else
                Dim intLength As Integer = U8()
                abytData = If(intLength = 0, Nothing, Bytes(intLength))
        End Select
        If abytData Is Nothing Then Return Nothing

        Select Case itType.Token
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case abytData.Length
                    Case 1 : Return CLng(abytData(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(abytData, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(abytData, 0))
                    Case Else : Return BitConverter.ToInt64(abytData, 0)
                End Select
            Case &H32, &H68 : Return abytData(0) <> 0
            Case &H3B, &H3E, &H6D : Return If(abytData.Length = 4, CDbl(BitConverter.ToSingle(abytData, 0)), BitConverter.ToDouble(abytData, 0))
            Case &H3C, &H7A, &H6E
                If abytData.Length = 4 Then Return BitConverter.ToInt32(abytData, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(abytData, 0)) << 32) Or BitConverter.ToUInt32(abytData, 4)) / 10000D
            Case &H6A, &H6C
                Dim abytMagnitude(15) As Byte
                Array.Copy(abytData, 1, abytMagnitude, 0, abytData.Length - 1)
                Dim decValue As New Decimal(BitConverter.ToInt32(abytMagnitude, 0), BitConverter.ToInt32(abytMagnitude, 4),
                                            BitConverter.ToInt32(abytMagnitude, 8), abytData(0) = 0, CByte(itType.Scale))
                Return decValue
            Case &H3A, &H3D, &H6F
                If abytData.Length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(abytData, 0)).AddMinutes(BitConverter.ToUInt16(abytData, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(abytData, 0)).AddMilliseconds(Math.Round(BitConverter.ToInt32(abytData, 4) / 0.3))
            Case &H28 : Return Date.MinValue.AddDays(ThreeBytes(abytData, 0))
            Case &H2A
                Dim intTimeLength As Integer = abytData.Length - 3
                Dim abytTime(7) As Byte
                Array.Copy(abytData, abytTime, intTimeLength)
                Return Date.MinValue.AddDays(ThreeBytes(abytData, intTimeLength)).AddTicks(BitConverter.ToInt64(abytTime, 0) * CLng(Math.Pow(10, 7 - itType.Scale)))
            Case &H24 : Return New Guid(abytData)
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(abytData)
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1252).GetString(abytData)
            Case &HA5, &HAD, &H22 : Return abytData
        End Select
        Throw New NotSupportedException("Unsupported data type 0x" & itType.Token.ToString("X2"))
    End Function

    Private Shared Function ThreeBytes(abytData As Byte(), intStart As Integer) As Integer
        Return abytData(intStart) Or (CInt(abytData(intStart + 1)) << 8) Or (CInt(abytData(intStart + 2)) << 16)
    End Function

    ''' <summary>
    ''' A partially length-prefixed value: total length, then chunks, then a zero chunk.
    ''' </summary>
    Private Function Plp() As Byte()
        If I64() = -1 Then Return Nothing
        Dim msValue As New MemoryStream
        Do
            Dim intChunk As Integer = I32()
            If intChunk = 0 Then Exit Do
            msValue.Write(Bytes(intChunk), 0, intChunk)
        Loop
        Return msValue.ToArray()
    End Function
End Class

Public Class InputType
    Public Token As Integer
    Public FixedLength As Integer = -1
    Public MaxLength As Integer
    Public Precision As Integer
    Public Scale As Integer
End Class

Public Class ResultColumn
    Public Name As String
    Public Type As SqlType
    Public Identity As Boolean
End Class

''' <summary>
''' Conversions between the values of SqlClient and those SQLite keeps. Dates are kept as text in one
''' format, so that comparing them as text orders them in time.
''' </summary>
Public Module Values
    Public Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss.fffffff"

    Public Function ToSqlite(objValue As Object) As Object
        Select Case True
            Case objValue Is Nothing : Return DBNull.Value
            Case TypeOf objValue Is Date : Return ToText(objValue)
            ' Decimals are kept as Double, so values beyond about 15 significant digits lose
            ' precision, unlike SQL Server's exact DECIMAL; for example, 12345678901234567.89
            ' comes back as 12345678901234568.
            Case TypeOf objValue Is Decimal : Return CDbl(DirectCast(objValue, Decimal))
            Case TypeOf objValue Is Guid : Return objValue.ToString()
            Case TypeOf objValue Is Boolean : Return If(CBool(objValue), 1L, 0L)
        End Select
        Return objValue
    End Function

    Public Function ToDate(objValue As Object) As Date
        If TypeOf objValue Is Date Then Return DirectCast(objValue, Date)
        If TypeOf objValue Is Long OrElse TypeOf objValue Is Integer OrElse TypeOf objValue Is Double Then Return New Date(1900, 1, 1).AddDays(Convert.ToDouble(objValue))
        Return Date.Parse(objValue.ToString(), Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function ToBoolean(objValue As Object) As Boolean
        If TypeOf objValue Is String Then Return CStr(objValue) <> "0" AndAlso Not CStr(objValue).Equals("false", StringComparison.OrdinalIgnoreCase)
        Return Convert.ToInt64(objValue) <> 0
    End Function

    Public Function ToText(objValue As Object) As String
        If TypeOf objValue Is Date Then Return DirectCast(objValue, Date).ToString(DATE_FORMAT, Globalization.CultureInfo.InvariantCulture)
        Return Convert.ToString(objValue, Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
