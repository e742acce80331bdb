Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Derives time-dependent password hashes from a server clock sample; SetTimestamp must run first
''' so GetTemporalKey has a server time to offset from.
''' </summary>
Friend Class Security
    ''' <summary>
    ''' Server time as received, plus the local UTC time it arrived; together they estimate current
    ''' server time.
    ''' </summary>
    Private Shared ms_dtServerTimestamp As Date
    Private Shared ms_dtSampleTimestamp As Date
    Private Shared ms_blnTimestampValid As Boolean

    Private Shared ReadOnly ms_abytSalt() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ''' <summary>
    ''' Reports whether the clock sample is usable, expiring it on read once it is 30 minutes old.
    ''' </summary>
    Public Shared ReadOnly Property TimestampValid() As Boolean
        Get
            If (ms_blnTimestampValid) Then
                ' Abs also expires the sample if the local clock moved back more than 30 minutes.
                If Math.Abs(Date.UtcNow.Subtract(ms_dtSampleTimestamp).TotalSeconds) >= 60 * 30 Then
                    ms_blnTimestampValid = False
                End If
            End If

            Return ms_blnTimestampValid
        End Get
    End Property

    ''' <summary>
    ''' Validity returns only after a fresh SetTimestamp.
    ''' </summary>
    Public Shared Sub ResyncCrypto()
        ms_blnTimestampValid = False
    End Sub

    Public Shared Sub SetTimestamp(ByVal dtTimestamp As Date)
        ms_dtServerTimestamp = dtTimestamp
        ms_dtSampleTimestamp = Date.UtcNow
        ms_blnTimestampValid = True
    End Sub

    Public Shared Function GetTemporalKey(ByVal strPassword As String) As String
        Dim dtNow As Date
        Dim abytTemporalPart() As Byte
        Dim abytBase() As Byte
        Dim abytFinal() As Byte

        ' Projects server time forward by local time elapsed since the sample.
        dtNow = ms_dtServerTimestamp + Date.UtcNow.Subtract(ms_dtSampleTimestamp)
        ' Counts 30-second windows of 300,000,000 ticks, rounded by CLng; 90 seconds of ticks
        ' gives 3, so the key changes each window.
        abytTemporalPart = BitConverter.GetBytes(CLng(dtNow.Ticks / (TimeSpan.TicksPerMillisecond * 30000)))

        abytBase = Encoding.ASCII.GetBytes(strPassword)

        ' Buffer holds password bytes, then salt, then the 8-byte window count.
        ReDim abytFinal(abytBase.Length + ms_abytSalt.Length + abytTemporalPart.Length - 1)

        Array.Copy(abytBase, 0, abytFinal, 0, abytBase.Length)
        Array.Copy(ms_abytSalt, 0, abytFinal, abytBase.Length, ms_abytSalt.Length)
        Array.Copy(abytTemporalPart, 0, abytFinal, abytBase.Length + ms_abytSalt.Length, abytTemporalPart.Length)

        Using objHASH As New SHA1CryptoServiceProvider
            abytFinal = objHASH.ComputeHash(abytFinal)
        End Using

        ' The 20-byte SHA-1 digest becomes 40 lowercase hex characters.
        Return BitConverter.ToString(abytFinal, 0, abytFinal.Length).Replace("-", "").ToLower
    End Function
End Class
