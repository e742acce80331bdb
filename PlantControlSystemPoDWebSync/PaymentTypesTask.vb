Imports System.Data.SqlClient

Imports PoDClient

''' <summary>
''' Uploads the SMS payment types to the website, as EmployeesTask does employees.
''' </summary>
<ServiceTask("Payment Types")>
Public Class PaymentTypesTask
    Inherits TaskBase

    ''' <summary>
    ''' The second span is built from PaymentTypesTaskIntervalSeconds in the server settings,
    ''' counted in seconds; the first is a fixed 5 seconds.
    ''' </summary>
    Public Overrides Sub InitSchedule()
        SetSchedule(TimeSpan.FromSeconds(5),
            TimeSpan.FromSeconds(m_ssServerSettings.PaymentTypesTaskIntervalSeconds))
    End Sub

    ''' <summary>
    ''' Any exception from the sync is logged and swallowed here, so it never leaves TaskProc, and
    ''' "Complete" is logged only when PerformSync returns normally.
    ''' </summary>
    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            PerformSync()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error syncing payment types", ex)
        End Try
    End Sub

    Private Sub PerformSync()
        Dim caWebsite As New CompanyApi(ApiUrl, m_ssServerSettings.CompanyApiKey, m_ssServerSettings.CompanyApiPassword)
        Dim lstLocal As List(Of PaymentType)

        LogDebug("Retrieving payment type list from website")
        ' The website list is fetched before the SMS connection is opened, so a failed web call
        ' ends the run without touching the database.
        Dim lstWeb As List(Of PaymentType) = caWebsite.GetPaymentTypeList()

        LogDebug("Loading payment types from local database")
        Using slcSMS As New SqlConnection(m_ssServerSettings.SmsConnectionString)
            slcSMS.Open()
            ' Each local row is reduced to an ID and a name, the only two fields the upload below
            ' keys on or compares.
            lstLocal = (From sptTemp In SmsPaymentType.LoadAll(slcSMS, Nothing)
                        Select New PaymentType With {.PaymentTypeID = sptTemp.PaymentTypeID, .Name = sptTemp.PaymentName}).ToList()
            slcSMS.Close()
        End Using

        LogDebug("Updating website payment type list")
        ' Rows are paired by PaymentTypeID and judged equal on Name alone; Object.Equals is
        ' case-sensitive and treats two Nothing names as equal, so "Cash" against "cash" counts as
        ' a difference.
        LogUploadResult("Payment type", UploadList(lstWeb, lstLocal, Function(pt) pt.PaymentTypeID,
                                                   Function(ptWeb, ptLocal) Object.Equals(ptWeb.Name, ptLocal.Name),
                                                   AddressOf caWebsite.SavePaymentType, AddressOf caWebsite.DeletePaymentType))
    End Sub
End Class
