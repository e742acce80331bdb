Imports System.Data.SqlClient

Imports PoDClient

''' <summary>
''' Uploads the SMS return note templates to the website.
''' </summary>
<ServiceTask("Return Note Templates")>
Public Class ReturnNotesTemplatesTask
    Inherits TaskBase

    ''' <summary>
    ''' The second span comes from ReturnNotesTemplatesTaskIntervalSeconds in the server settings,
    ''' in seconds; the first is a fixed 5 seconds.
    ''' </summary>
    Public Overrides Sub InitSchedule()
        SetSchedule(TimeSpan.FromSeconds(5),
            TimeSpan.FromSeconds(m_ssServerSettings.ReturnNotesTemplatesTaskIntervalSeconds))
    End Sub

    ''' <summary>
    ''' Errors are caught and logged rather than rethrown, so a failed sync never leaves TaskProc,
    ''' and "Complete" appears only after a run with no exception.
    ''' </summary>
    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            PerformSync()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error syncing return note templates", ex)
        End Try
    End Sub

    Private Sub PerformSync()
        Dim caWebsite As New CompanyApi(ApiUrl, m_ssServerSettings.CompanyApiKey, m_ssServerSettings.CompanyApiPassword)
        Dim lstLocal As List(Of ReturnNotesTemplate)

        LogDebug("Retrieving return note template list from website")
        ' The web list is read first; if that call throws, no SMS connection is opened.
        Dim lstWeb As List(Of ReturnNotesTemplate) = caWebsite.GetReturnNotesTemplateList()

        LogDebug("Loading return note templates from local database")
        Using slcSMS As New SqlConnection(m_ssServerSettings.SmsConnectionString)
            slcSMS.Open()
            ' SMS return templates are mapped onto the website type, carrying the template ID and
            ' its text and nothing else.
            lstLocal = (From srtTemp In SmsReturnTemplate.LoadAll(slcSMS, Nothing)
                        Select New ReturnNotesTemplate With {.ReturnNotesTemplateID = srtTemp.ReturnTemplateID, .Text = srtTemp.ReturnTemplateText}).ToList()
            slcSMS.Close()
        End Using

        LogDebug("Updating website return note template list")
        ' Matching is by ReturnNotesTemplateID, and a pair counts as unchanged only when Text is
        ' equal under Object.Equals, which is ordinal and case-sensitive; differing whitespace or
        ' letter case is therefore a change.
        LogUploadResult("Return note template", UploadList(lstWeb, lstLocal, Function(rnt) rnt.ReturnNotesTemplateID,
                                                           Function(rntWeb, rntLocal) Object.Equals(rntWeb.Text, rntLocal.Text),
                                                           AddressOf caWebsite.SaveReturnNotesTemplate, AddressOf caWebsite.DeleteReturnNotesTemplate))
    End Sub
End Class
