' Pushes the local employee list up to the company website. Only local employees that are active
' and have both a password hash and a salt take part. The API list and the filtered local list are
' both loaded before any change is made on the website. Changes are then applied in order: first
' the web employees missing from the filtered local list are deleted, then new and changed
' employees are uploaded. The local connection is already closed before any of these API writes
' begin.
Imports System.Data.SqlClient

Imports PoDClient

<ServiceTask("Employees")>
Public Class EmployeesTask
    Inherits TaskBase

    Public Overrides Sub InitSchedule()
        ' Same scheduling pattern as the device task, using EmployeesTaskIntervalSeconds for the
        ' repeat interval.
        SetSchedule(TimeSpan.FromSeconds(5),
            TimeSpan.FromSeconds(m_ssServerSettings.EmployeesTaskIntervalSeconds))
    End Sub

    ''' <summary>
    ''' An exception part-way through leaves any deletes or uploads already sent in place on the
    ''' website; it is logged here, and the result counts are not logged.
    ''' </summary>
    Public Overrides Sub TaskProc()
        Try
            LogDebug("Begin")

            PerformSync()

            LogDebug("Complete")
        Catch ex As Exception
            LogError("Error syncing employees", ex)
        End Try
    End Sub

    Private Sub PerformSync()
        'Upload employee list to website

        Dim caWebsite As New CompanyApi(ApiUrl, m_ssServerSettings.CompanyApiKey, m_ssServerSettings.CompanyApiPassword)

        Dim agcApiList As List(Of Employee)
        ' Keyed by EmployeeID so each local employee can find its web record in one lookup.
        Dim agcApiDictionary As New Dictionary(Of Integer, Employee)
        Dim agcApiEmployee As Employee
        Dim aseSMSEmployeeList As New List(Of SmsEmployee)
        Dim aseSMSEmployeeDictionary As New Dictionary(Of Integer, SmsEmployee)
        Dim aueUploadEmployeeList As New List(Of Employee)
        Dim adeDeleteEmployeeList As New List(Of Employee)
        Dim intEmployeeRecordsInserted As Integer
        Dim intEmployeeRecordsUpdated As Integer
        Dim intEmployeeRecordsDeleted As Integer

        LogDebug("Retrieving employee list form website")
        agcApiList = caWebsite.GetEmployeeList()
        For Each agcTemp In agcApiList
            agcApiDictionary(agcTemp.EmployeeID) = agcTemp
        Next

        LogDebug("Loading employees from local database")
        Using slcSMS As New SqlConnection(m_ssServerSettings.SmsConnectionString)
            slcSMS.Open()

            ' Inactive employees and those missing a hash or a salt are left out here, so the
            ' deletion pass below treats them as removed and deletes them from the website.
            aseSMSEmployeeList = (From aseTemp In SmsEmployee.LoadAll(slcSMS, Nothing)
                                  Where Not aseTemp.EmployeeInactive AndAlso _
                                  aseTemp.EmployeePasswordHash IsNot Nothing AndAlso _
                                  aseTemp.EmployeePasswordSalt IsNot Nothing
                                  Select aseTemp).ToList()


            For Each aseTemp As SmsEmployee In aseSMSEmployeeList
                aseSMSEmployeeDictionary(aseTemp.EmployeeID) = aseTemp
            Next

            slcSMS.Close()
        End Using


        LogDebug("Updating website employee list")
        'Check for updates
        For Each aseTemp In aseSMSEmployeeList
            ' A web record with the same EmployeeID means a possible update; otherwise the
            ' employee is new to the website.
            If agcApiDictionary.ContainsKey(aseTemp.EmployeeID) Then
                'Update
                agcApiEmployee = agcApiDictionary(aseTemp.EmployeeID)

                ' Only changed employees are queued, so unchanged records are not re-sent.
                If UpdateApiEmployee(agcApiEmployee, aseTemp) Then
                    ' UpdateApiEmployee has already written the new values into this API object,
                    ' so the queued object carries the changes.
                    aueUploadEmployeeList.Add(agcApiEmployee)
                    intEmployeeRecordsUpdated += 1
                End If
            Else
                'Insert
                agcApiEmployee = CreateApiEmployee(aseTemp)

                ' New employees are always queued and counted; there is nothing to compare
                ' against.
                aueUploadEmployeeList.Add(agcApiEmployee)
                intEmployeeRecordsInserted += 1
            End If
        Next

        'Check for removed employees
        For Each cdeTemp In agcApiList
            ' Checks against the filtered local dictionary, so a web employee whose local record
            ' was deactivated is deleted just like one removed outright.
            If Not aseSMSEmployeeDictionary.ContainsKey(cdeTemp.EmployeeID) Then
                'Delete
                adeDeleteEmployeeList.Add(cdeTemp)

                intEmployeeRecordsDeleted += 1
            End If
        Next

        LogDebug("Deleting employees from website")
        ' Deletes are sent one by one, one call per employee, before any upload; if a call throws,
        ' the remaining deletes and all uploads are skipped for this run.
        For Each aceTemp In adeDeleteEmployeeList
            LogDebug("Deleting EmployeeID {0}", aceTemp.EmployeeID)

            caWebsite.DeleteEmployee(aceTemp.EmployeeID)
        Next

        LogDebug("Uploading employees to website")
        ' SaveEmployee is used for both new and changed employees.
        For Each aceTemp In aueUploadEmployeeList
            LogDebug("Uploading EmployeeID {0}: {1}", aceTemp.EmployeeID, aceTemp.Name)
            caWebsite.SaveEmployee(aceTemp)

        Next

        LogResult(intEmployeeRecordsInserted, intEmployeeRecordsUpdated, intEmployeeRecordsDeleted)
    End Sub

    ''' <summary>
    ''' Builds the name as first and last name joined by a space and then trimmed, so "Ann" and ""
    ''' gives "Ann".
    ''' </summary>
    Private Function CreateApiEmployee(seSource As SmsEmployee) As Employee
        Dim emeNew As New Employee

        emeNew.EmployeeID = seSource.EmployeeID
        emeNew.Name = ((seSource.EmployeeFirstName & " " & seSource.EmployeeLastName).Trim)
        emeNew.PasswordHash = seSource.EmployeePasswordHash
        emeNew.PasswordSalt = seSource.EmployeePasswordSalt

        Return emeNew
    End Function

    ''' <summary>
    ''' Returns True when any of name, hash or salt differed, copying each differing value into
    ''' eTarget as it goes; the function name serves as the result variable, starting as False.
    ''' </summary>
    Private Function UpdateApiEmployee(eTarget As Employee, seSource As SmsEmployee) As Boolean
        Dim strName As String

        UpdateApiEmployee = False

        ' Uses the same name rule as CreateApiEmployee, so a record created on one run compares
        ' equal on the next and is not re-sent.
        strName = ((seSource.EmployeeFirstName & " " & seSource.EmployeeLastName).Trim)
        If Not Object.Equals(eTarget.Name, strName) Then
            eTarget.Name = strName
            UpdateApiEmployee = True
        End If

        If Not ByteArrayEquals(seSource.EmployeePasswordHash, eTarget.PasswordHash) Then
            eTarget.PasswordHash = seSource.EmployeePasswordHash
            UpdateApiEmployee = True
        End If
        If Not ByteArrayEquals(seSource.EmployeePasswordSalt, eTarget.PasswordSalt) Then
            eTarget.PasswordSalt = seSource.EmployeePasswordSalt
            UpdateApiEmployee = True
        End If
    End Function

    ''' <summary>
    ''' Compares byte by byte: Nothing equals only Nothing, so an empty array and Nothing are not
    ''' equal; otherwise both lengths and every byte must match, as in {1,2} versus {1,3}, which
    ''' fails at index 1.
    ''' </summary>
    Private Function ByteArrayEquals(abytArray1() As Byte,
                                     abytArray2() As Byte) As Boolean

        If abytArray1 Is Nothing AndAlso abytArray2 Is Nothing Then
            Return True
        ElseIf abytArray1 IsNot Nothing AndAlso abytArray2 Is Nothing Then
            Return False
        ElseIf abytArray1 Is Nothing AndAlso abytArray2 IsNot Nothing Then
            Return False
        ElseIf abytArray1.Length <> abytArray2.Length Then
            Return False
        End If

        For X As Integer = 0 To abytArray1.Length - 1
            ' The length check above ensures abytArray2 has an element at every index X reaches.
            If abytArray1(X) <> abytArray2(X) Then Return False
        Next

        Return True
    End Function

    Private Sub LogResult(intAdded As Integer, intUpdated As Integer, intDeleted As Integer)
        Dim aliLines As New List(Of String)

        ' Only non-zero counts appear in the summary; 1 added and 3 deleted gives "Employee sync
        ' result: 1 employees added, 3 employees deleted."
        If intAdded > 0 Then
            aliLines.Add(String.Format("{0} employees added", intAdded))
        End If
        If intUpdated > 0 Then
            aliLines.Add(String.Format("{0} employees updated", intUpdated))
        End If
        If intDeleted > 0 Then
            aliLines.Add(String.Format("{0} employees deleted", intDeleted))
        End If
        If aliLines.Count > 0 Then
            LogInfo("Employee sync result: " & String.Join(", ", aliLines.ToArray()) & ".")
        End If
    End Sub
End Class
