''' <summary>
''' Holds an employee's name and a salted password hash. SetPassword gets a fresh random salt from
''' GenerateSalt. GeneratePasswordHash then appends that salt to the password's ASCII bytes through
''' ConcatByteArrays and hashes the result with MD5.
''' </summary>
Public Class Employee
	Public Property EmployeeID As Integer
	Public Property Name As String
	Public Property PasswordHash As Byte()
	Public Property PasswordSalt As Byte()

	Public Sub SetPassword(ByVal strPassword As String)

		Me.PasswordSalt = GenerateSalt(16)
		Me.PasswordHash = GeneratePasswordHash(strPassword, Me.PasswordSalt)

	End Sub

	Private Shared Function GenerateSalt(Optional ByVal intSize As Integer = 16) As Byte()

		' The upper bound is inclusive, so intSize - 1 gives exactly intSize bytes.
		Dim abytSalt(intSize - 1) As Byte

		Using cspRNG As New System.Security.Cryptography.RNGCryptoServiceProvider

			cspRNG.GetBytes(abytSalt)

		End Using

		Return abytSalt

	End Function

	Private Shared Function GeneratePasswordHash(ByVal strPassword As String, ByVal abytPasswordSalt As Byte()) As Byte()

		Using md5Service As New System.Security.Cryptography.MD5CryptoServiceProvider

			Dim abytPassword As Byte() = System.Text.Encoding.ASCII.GetBytes(strPassword)
			Dim abytPasswordWithSalt As Byte() = ConcatByteArrays(abytPassword, abytPasswordSalt)

			Return md5Service.ComputeHash(abytPasswordWithSalt)

		End Using

	End Function

	''' <summary>
	''' The output length is the sum of the input lengths, filled in argument order; a 5-byte
	''' password and a 16-byte salt give 21 bytes, with the salt at offset 5.
	''' </summary>
	Private Shared Function ConcatByteArrays(ByVal ParamArray abytArrays As Byte()()) As Byte()

		Dim intCount As Integer = (From abytInput In abytArrays Select abytInput.Length).Sum
		Dim abytOutput(intCount - 1) As Byte
		Dim intPosition As Integer

		For i As Integer = 0 To abytArrays.Length - 1

			Array.Copy(abytArrays(i), 0, abytOutput, intPosition, abytArrays(i).Length)
			intPosition += abytArrays(i).Length

		Next

		Return abytOutput

	End Function

End Class
