Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Sends the web service's requests: the URL is ApiUrl, the route and the Params as a query string;
''' ApiKey and ApiTemporalKey go as headers when given; bodies and answers are JSON.
''' </summary>
Friend Class Requestors
    ''' <summary>
    ''' One client is shared by every call and thread. Keys travel as headers on each request
    ''' message rather than on the client, so concurrent calls with different keys don't interfere.
    ''' </summary>
    Private Shared ReadOnly ms_hcClient As New HttpClient()

    ''' <summary>
    ''' A query-string pair. SendAsync escapes both parts and formats Value with the invariant
    ''' culture, so 1.5 is sent as "1.5" on any locale.
    ''' </summary>
    Public Class Param
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Public Sub New(strName As String, objValue As Object)
            Name = strName
            Value = objValue
        End Sub
    End Class

    ''' <summary>
    ''' These blocking wrappers wait on the async versions. GetAwaiter().GetResult() rethrows the
    ''' ApiException itself rather than an AggregateException.
    ''' </summary>
    Public Shared Function ExecuteGet(Of T)(strApiUrl As String, strRoute As String, strApiKey As String, strTemporalKey As String, ParamArray apParams As Param()) As T
        Return ExecuteGetAsync(Of T)(strApiUrl, strRoute, strApiKey, strTemporalKey, apParams).GetAwaiter().GetResult()
    End Function

    Public Shared Sub ExecutePost(strApiUrl As String, strRoute As String, strApiKey As String, strTemporalKey As String, objBody As Object)
        ExecutePostAsync(strApiUrl, strRoute, strApiKey, strTemporalKey, objBody).GetAwaiter().GetResult()
    End Sub

    Public Shared Sub ExecutePut(strApiUrl As String, strRoute As String, strApiKey As String, strTemporalKey As String, objBody As Object)
        ExecutePutAsync(strApiUrl, strRoute, strApiKey, strTemporalKey, objBody).GetAwaiter().GetResult()
    End Sub

    Public Shared Sub ExecuteDelete(strApiUrl As String, strRoute As String, strApiKey As String, strTemporalKey As String)
        ExecuteDeleteAsync(strApiUrl, strRoute, strApiKey, strTemporalKey).GetAwaiter().GetResult()
    End Sub

    Public Shared Async Function ExecuteGetAsync(Of T)(strApiUrl As String, strRoute As String, strApiKey As String, strTemporalKey As String, ParamArray apParams As Param()) As Task(Of T)
        ' ConfigureAwait(False) lets the continuation run off the caller's context, so the
        ' blocking wrappers above do not deadlock on a UI or single-threaded context.
        Dim strAnswer As String = Await SendAsync(HttpMethod.Get, strApiUrl, strRoute, strApiKey, strTemporalKey, apParams, Nothing).ConfigureAwait(False)
        Return JsonConvert.DeserializeObject(Of T)(strAnswer)
    End Function

    Public Shared Async Function ExecutePostAsync(strApiUrl As String, strRoute As String, strApiKey As String, strTemporalKey As String, objBody As Object) As Task
        Await SendAsync(HttpMethod.Post, strApiUrl, strRoute, strApiKey, strTemporalKey, Nothing, objBody).ConfigureAwait(False)
    End Function

    Public Shared Async Function ExecutePutAsync(strApiUrl As String, strRoute As String, strApiKey As String, strTemporalKey As String, objBody As Object) As Task
        Await SendAsync(HttpMethod.Put, strApiUrl, strRoute, strApiKey, strTemporalKey, Nothing, objBody).ConfigureAwait(False)
    End Function

    Public Shared Async Function ExecuteDeleteAsync(strApiUrl As String, strRoute As String, strApiKey As String, strTemporalKey As String) As Task
        Await SendAsync(HttpMethod.Delete, strApiUrl, strRoute, strApiKey, strTemporalKey, Nothing, Nothing).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Returns the answer's body; an answer of 400, 401, 404 or 500 raises its ApiException, and
    ''' any other failure ApiExceptionOther.
    ''' </summary>
    Private Shared Async Function SendAsync(hmMethod As HttpMethod, strApiUrl As String, strRoute As String, strApiKey As String,
                                            strTemporalKey As String, apParams As Param(), objBody As Object) As Task(Of String)
        Dim strUrl As String = strApiUrl.TrimEnd("/"c) & "/" & strRoute
        If apParams IsNot Nothing AndAlso apParams.Length > 0 Then
            ' For example, LastID=5 and Limit=100 give "?LastID=5&Limit=100", in the order the
            ' Params were given.
            strUrl &= "?" & String.Join("&", apParams.Select(Function(p) Uri.EscapeDataString(p.Name) & "=" &
                                                                         Uri.EscapeDataString(Convert.ToString(p.Value, Globalization.CultureInfo.InvariantCulture))))
        End If

        Dim strAnswer As String
        Dim hscStatus As HttpStatusCode
        Try
            Using hrmRequest As New HttpRequestMessage(hmMethod, strUrl)
                If strApiKey IsNot Nothing Then hrmRequest.Headers.Add("ApiKey", strApiKey)
                If strTemporalKey IsNot Nothing Then hrmRequest.Headers.Add("ApiTemporalKey", strTemporalKey)
                ' Only POST and PUT pass a body; GET and DELETE send none.
                If objBody IsNot Nothing Then
                    hrmRequest.Content = New StringContent(JsonConvert.SerializeObject(objBody), Encoding.UTF8, "application/json")
                End If
                Using hrmAnswer As HttpResponseMessage = Await ms_hcClient.SendAsync(hrmRequest).ConfigureAwait(False)
                    hscStatus = hrmAnswer.StatusCode
                    ' The body is read even for an error status, because the error object in it is
                    ' parsed below.
                    strAnswer = Await hrmAnswer.Content.ReadAsStringAsync().ConfigureAwait(False)
                End Using
            End Using
        Catch ex As Exception
            ' Any failure before an answer arrives becomes ApiExceptionOther carrying only the
            ' message. This covers a bad URL, a header rejected by Headers.Add, a refused
            ' connection or a timeout.
            Throw New ApiExceptionOther(ex.Message)
        End Try

        ' Any 2xx counts as success, including an answer with an empty body.
        If CInt(hscStatus) >= 200 AndAlso CInt(hscStatus) < 300 Then Return strAnswer

        Dim strType As String = Nothing
        Dim strMessage As String = hscStatus.ToString()
        Try
            ' A 404 with {"Type":"NotFound","Message":"No record"} gives the message "No record".
            ' A 404 whose body is an HTML page fails to parse and keeps "NotFound", the status
            ' enum's name.
            Dim joError As JObject = JObject.Parse(strAnswer)
            strType = CStr(joError("Type"))
            ' A missing or null Message keeps the status text.
            strMessage = If(CStr(joError("Message")), strMessage)
        Catch ex As JsonException
            ' A body that is not the JSON error object leaves the status text as the message.
        End Try

        ' Only the 500 exception receives strType; the other types carry the message alone.
        Select Case hscStatus
            Case HttpStatusCode.BadRequest : Throw New ApiExceptionBadRequest(strMessage)
            Case HttpStatusCode.Unauthorized : Throw New ApiExceptionUnauthorized(strMessage)
            Case HttpStatusCode.NotFound : Throw New ApiExceptionNotFound(strMessage)
            Case HttpStatusCode.InternalServerError : Throw New ApiExceptionInternalServerError(strType, strMessage)
            Case Else : Throw New ApiExceptionOther(strMessage)
        End Select
    End Function
End Class
