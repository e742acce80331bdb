Imports System.Data.SqlClient
Imports System.IO
Imports PlantControlSystemPoDWebSync
Imports Valtatia.Logging

''' <summary>
''' The program's database work against the SQL Server stand-in, on fresh PCS and SMS databases that
''' hold only [Config].
''' </summary>
Public Class DatabaseTests
    Implements IDisposable

    Private ReadOnly m_strFolder As String = Path.Combine(Path.GetTempPath(), "sqltest-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_siServer As StandIn
    Protected ReadOnly Server As ServerSettings

    Public Sub New()
        Directory.CreateDirectory(m_strFolder)
        Dim strScript As String = Path.Combine(m_strFolder, "config.sql")
        File.WriteAllText(strScript, "CREATE TABLE [Config] ([fldConfigKey] NVARCHAR(100) NOT NULL, [fldConfigValue] NVARCHAR(MAX) NULL)")
        m_siServer = New StandIn("SqlServer.exe", Path.Combine(m_strFolder, "data"), "PCS=" & strScript, "SMS=" & strScript)
        Server = New ServerSettings With {.Name = "Test",
            .PcsConnectionString = ConnectionString("PCS"), .SmsConnectionString = ConnectionString("SMS")}
    End Sub

    Private Function ConnectionString(strDatabase As String) As String
        Return "Data Source=127.0.0.1," & m_siServer.Port & ";Initial Catalog=" & strDatabase & ";User ID=sa;Password=x;Connect Timeout=10"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        m_siServer.Dispose()
        Directory.Delete(m_strFolder, True)
    End Sub

    Protected Function Scalar(strConnection As String, strSql As String) As Object
        Using scConnection As New SqlConnection(strConnection)
            scConnection.Open()
            Using scCommand As New SqlCommand(strSql, scConnection)
                Return scCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub UpgradeCreatesTheSchemaOnceAndRecordsTheVersion()
        Using lcLog As New LogCapture
            DatabaseUpgrade.UpgradeDatabasePCS(Server.PcsConnectionString, "Test")
            DatabaseUpgrade.UpgradeDatabaseSMS(Server.SmsConnectionString, "Test")
            DatabaseUpgrade.UpgradeDatabasePCS(Server.PcsConnectionString, "Test")
            DatabaseUpgrade.UpgradeDatabaseSMS(Server.SmsConnectionString, "Test")

            Assert.Equal(2, lcLog.Lines.Where(Function(l) l.Contains("needs updating")).Count())
            Assert.Contains(lcLog.Lines, Function(l) l.Contains("Upgrade complete, 1 actions performed"))
            Assert.Contains(lcLog.Lines, Function(l) l.Contains("Upgrade complete, 18 actions performed"))
        End Using
        Dim strVersion As String = GetType(DatabaseUpgrade).Assembly.GetName().Version.ToString()
        Assert.Equal(strVersion, Scalar(Server.SmsConnectionString, "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'ProofOfDeliverySyncVersion'"))
        Assert.Equal(0, Scalar(Server.PcsConnectionString, "SELECT COUNT(*) FROM [Transaction]"))
        Assert.Equal(0, Scalar(Server.SmsConnectionString, "SELECT COUNT(*) FROM [Orders]"))
    End Sub

End Class
