Imports System.Security.Cryptography
Imports PoDClient

Public Class ClientTests

    <Fact>
    Public Sub SetPasswordHashesThePasswordWithANewSalt()
        Dim eEmployee As New Employee
        eEmployee.SetPassword("secret")
        Dim abytFirstSalt As Byte() = eEmployee.PasswordSalt

        ' SetPassword must leave a 16-byte salt and, as PasswordHash, the MD5 of the password's
        ' ASCII bytes followed by that salt.
        Assert.Equal(16, abytFirstSalt.Length)
        Using md5Hasher = MD5.Create()
            Dim abytExpected = md5Hasher.ComputeHash(Text.Encoding.ASCII.GetBytes("secret").Concat(abytFirstSalt).ToArray())
            Assert.Equal(abytExpected, eEmployee.PasswordHash)
        End Using

        ' The same password set again must draw a new salt; xUnit compares arrays by content, so a
        ' salt with equal bytes would fail.
        eEmployee.SetPassword("secret")
        Assert.NotEqual(abytFirstSalt, eEmployee.PasswordSalt)
    End Sub

End Class
