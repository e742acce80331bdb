' Brings a SQL Server database up to the schema this build expects, for either the Plant Control
' System or the Sales Management System database. Each public entry point opens its own
' connection, reads the version recorded in the Config table and compares it with the running
' assembly's version. Only when the stored version is lower does it apply scripts generated from
' an embedded XML schema inside one transaction, and then record the new version. That Config row
' lets an up-to-date database be left untouched on later runs.
Imports System.IO
Imports System.Reflection
Imports System.Data.SqlClient
Imports Valtatia.Logging
Imports Valtatia.DatabaseUpgrade

Public Class DatabaseUpgrade

    Public Shared Sub UpgradeDatabasePCS(ByVal strConnectionString As String, ByVal strName As String)
        Using PCSConnection As New SqlConnection(strConnectionString)
            PCSConnection.Open()

            Dim DatabaseVersion As Version = GetDatabaseVersion(PCSConnection)
            ' Versions compare component by component, and a missing component counts as lower, so
            ' a stored 1.2 is below an application version of 1.2.0.0.
            If DatabaseVersion < My.Application.Info.Version Then
                Log.LogInfo(String.Format("PCS Database for server ""{0}"" needs updating. Current version is {1}, required version is {2}", strName, DatabaseVersion.ToString, My.Application.Info.Version.ToString))
                Dim ActionsPerformed As Integer = PerformDatabaseUpgrade(PCSConnection, "PCSDatabase.xml")
                ' This runs after the commit and outside the transaction; if the write fails, the
                ' schema changes stay but the old version remains recorded, so the next call
                ' upgrades again.
                SetDatabaseVersion(PCSConnection, My.Application.Info.Version)
                Log.LogInfo(String.Format("Upgrade complete, {0} actions performed", ActionsPerformed))
            End If
            PCSConnection.Close()
        End Using
    End Sub

    Public Shared Sub UpgradeDatabaseSMS(ByVal strConnectionString As String, ByVal strName As String)
        Using SMSConnection As New SqlConnection(strConnectionString)
            SMSConnection.Open()

            Dim DatabaseVersion As Version = GetDatabaseVersion(SMSConnection)
            If DatabaseVersion < My.Application.Info.Version Then
                Log.LogInfo(String.Format("SMS Database for server ""{0}"" needs updating. Current version is {1}, required version is {2}", strName, DatabaseVersion.ToString, My.Application.Info.Version.ToString))
                Dim ActionsPerformed As Integer = PerformDatabaseUpgrade(SMSConnection, "SMSDatabase.xml")
                SetDatabaseVersion(SMSConnection, My.Application.Info.Version)
                Log.LogInfo(String.Format("Upgrade complete, {0} actions performed", ActionsPerformed))
            End If
            SMSConnection.Close()
        End Using
    End Sub


    Private Shared Function PerformDatabaseUpgrade(scConnection As SqlConnection, strXmlResourceName As String) As Integer
        Dim lstScripts As New List(Of String)
        Dim dbSchema As Database
        ' The XML must be embedded in this assembly under exactly this prefixed name, or no
        ' resource stream is found.
        Using stream As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PlantControlSystemPoDWebSync." & strXmlResourceName)
            dbSchema = Schema.LoadSchema(stream)
        End Using

        Using stTransaction As SqlTransaction = scConnection.BeginTransaction
            Try
                ' The live schema is read through the same transaction because SqlClient rejects
                ' commands on a connection with a pending local transaction unless they are
                ' enlisted in it.
                Dim ActionsList As List(Of String) = Schema.GenerateUpgradeScripts(Schema.GetDatabaseSchema(scConnection, stTransaction, dbSchema), dbSchema, lstScripts)
                For intIndex As Integer = 0 To ActionsList.Count - 1
                    Using scCommand As New SqlClient.SqlCommand(ActionsList(intIndex), scConnection, stTransaction)
                        scCommand.CommandTimeout = 300
                        scCommand.ExecuteNonQuery()
                    End Using
                Next
                stTransaction.Commit()
                Return ActionsList.Count
            Catch ex As Exception
                ' Rollback discards the statements already run, and the bare Throw passes the
                ' original exception on with its stack trace.
                stTransaction.Rollback()
                Throw
            End Try
        End Using
    End Function

    Private Shared Function GetDatabaseVersion(scConnection As SqlConnection) As Version
        ' A new Version is 0.0, so a missing row or an unparsable value ranks below any
        ' application version and forces an upgrade.
        Dim vVersion As New Version
        ' Only parse failures are swallowed; a SqlException, such as one from a missing Config
        ' table, still reaches the caller.
        Try
            Dim strSQL As String = "SELECT [fldConfigValue]" & vbNewLine & _
                                   "FROM [Config]" & vbNewLine & _
                                   "WHERE [fldConfigKey] = 'ProofOfDeliverySyncVersion'"
            Using scCommand As New SqlClient.SqlCommand(strSQL, scConnection)
                Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader
                    Try
                        If drReader.Read Then
                            vVersion = Version.Parse(CStr(drReader.Item(0)))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
            End Using
        Catch fex As FormatException
        Catch aex As ArgumentException
        Catch oex As OverflowException
        End Try
        Return vVersion
    End Function

    ''' <summary>
    ''' Upserts in two steps: an UPDATE first, then an INSERT only when no row matched.
    ''' </summary>
    Private Shared Sub SetDatabaseVersion(scConnection As SqlConnection, vVersion As Version)
        Dim strSQL As String = "UPDATE [Config]" & vbNewLine & _
                               "SET [fldConfigValue] = @Value" & vbNewLine & _
                               "WHERE [fldConfigKey] = 'ProofOfDeliverySyncVersion'"
        Dim iAffectedRows As Integer
        Using scCommand As New SqlClient.SqlCommand(strSQL, scConnection)
            scCommand.Parameters.Add("@Value", SqlDbType.NVarChar).Value = vVersion.ToString
            iAffectedRows = scCommand.ExecuteNonQuery
        End Using

        If iAffectedRows = 0 Then
            strSQL = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue])" & vbNewLine & _
                     "VALUES ('ProofOfDeliverySyncVersion', @Value)"
            Using scCommand As New SqlClient.SqlCommand(strSQL, scConnection)
                scCommand.Parameters.Add("@Value", SqlDbType.NVarChar).Value = vVersion.ToString
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

End Class
