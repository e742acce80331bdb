Imports System.Reflection
Imports System.Threading
Imports Valtatia.Logging

''' <summary>
''' Base of the service tasks. The daemon makes one instance of every class marked with
''' ServiceTaskAttribute for each server, and each instance runs TaskProc on its own timer.
''' </summary>
Public MustInherit Class TaskBase
    Implements IDisposable

    Protected m_ssServerSettings As ServerSettings
    Private m_tmrSchedule As Timer
    ''' <summary>
    ''' 1 while TaskProc runs from the timer, so a tick that comes during a long run is skipped.
    ''' </summary>
    Private m_intRunning As Integer

    Public Sub Init(ssServerSettings As ServerSettings)
        m_ssServerSettings = ssServerSettings
    End Sub

    Public MustOverride Sub InitSchedule()

    Public MustOverride Sub TaskProc()

    ''' <summary>
    ''' The ServerSettings flag that switches this task's schedule on: the class name plus
    ''' "Enabled", e.g. EmployeesTaskEnabled.
    ''' </summary>
    Protected Overridable ReadOnly Property EnabledSettingName As String
        Get
            Return Me.GetType().Name & "Enabled"
        End Get
    End Property

    ''' <summary>
    ''' Starts the timer only when the task is enabled for this server; a disabled task never runs
    ''' on its own.
    ''' </summary>
    Protected Sub SetSchedule(tsFirstRun As TimeSpan, tsInterval As TimeSpan)
        If Not CBool(GetType(ServerSettings).GetProperty(EnabledSettingName).GetValue(m_ssServerSettings)) Then
            LogDebug("Disabled, not scheduled")
            Return
        End If

        m_tmrSchedule = New Timer(AddressOf TimerTick, Nothing, tsFirstRun, tsInterval)
        LogInfo(String.Format("Scheduled every {0} seconds", tsInterval.TotalSeconds))
    End Sub

    Private Sub TimerTick(objState As Object)
        If Interlocked.Exchange(m_intRunning, 1) = 1 Then Return
        Try
            TaskProc()
        Finally
            Interlocked.Exchange(m_intRunning, 0)
        End Try
    End Sub

    Public ReadOnly Property TaskName As String
        Get
            Return Me.GetType().GetCustomAttribute(Of ServiceTaskAttribute)()?.Name
        End Get
    End Property

    Protected ReadOnly Property ApiUrl As String
        Get
            Return Settings.ApiUrl
        End Get
    End Property

    Private Function Describe(strMessage As String) As String
        Return String.Format("[{0}] [{1}] {2}", m_ssServerSettings?.Name, TaskName, strMessage)
    End Function

    Protected Sub LogDebug(strFormat As String, ParamArray aobjArgs As Object())
        Log.LogDebug(Describe(If(aobjArgs.Length > 0, String.Format(strFormat, aobjArgs), strFormat)))
    End Sub

    Protected Sub LogInfo(strMessage As String)
        Log.LogInfo(Describe(strMessage))
    End Sub

    Protected Sub LogWarning(strMessage As String)
        Log.LogWarning(Describe(strMessage))
    End Sub

    Protected Sub LogError(strMessage As String, exError As Exception)
        Log.LogError(Describe(strMessage), exError)
    End Sub

    ''' <summary>
    ''' Every non-abstract class of this program that carries ServiceTaskAttribute.
    ''' </summary>
    Public Shared Function GetServiceTasks() As List(Of Type)
        Return (From tType In GetType(TaskBase).Assembly.GetTypes()
                Where GetType(TaskBase).IsAssignableFrom(tType) AndAlso Not tType.IsAbstract AndAlso
                      tType.GetCustomAttribute(Of ServiceTaskAttribute)() IsNot Nothing
                Select tType).ToList()
    End Function

    Public Shared Function Create(tTask As Type) As TaskBase
        Return DirectCast(Activator.CreateInstance(tTask), TaskBase)
    End Function

    ''' <summary>
    ''' Splits a list into lists of at most intSize items, in order: 45 items by 20 give 20, 20, 5.
    ''' </summary>
    Protected Shared Function Chunk(Of T)(lstSource As List(Of T), intSize As Integer) As List(Of List(Of T))
        Dim lstChunks As New List(Of List(Of T))
        For intStart As Integer = 0 To lstSource.Count - 1 Step intSize
            lstChunks.Add(lstSource.GetRange(intStart, Math.Min(intSize, lstSource.Count - intStart)))
        Next
        Return lstChunks
    End Function

    ''' <summary>
    ''' Makes the web list match the local one: local records missing on the web, or differing
    ''' from it, are saved; web records missing locally are deleted. Deletes run first. Returns the
    ''' counts added, updated and deleted.
    ''' </summary>
    Protected Shared Function UploadList(Of T)(lstWeb As List(Of T), lstLocal As List(Of T), fnID As Func(Of T, Integer),
                                               fnSame As Func(Of T, T, Boolean), actSave As Action(Of T),
                                               actDelete As Action(Of Integer)) As (Added As Integer, Updated As Integer, Deleted As Integer)
        Dim dicWeb As New Dictionary(Of Integer, T)
        For Each objWeb In lstWeb
            dicWeb(fnID(objWeb)) = objWeb
        Next
        Dim hsLocalIDs As New HashSet(Of Integer)(lstLocal.Select(fnID))

        Dim lstDeletes As List(Of Integer) = dicWeb.Keys.Where(Function(intID) Not hsLocalIDs.Contains(intID)).ToList()
        For Each intID In lstDeletes
            actDelete(intID)
        Next

        Dim intAdded, intUpdated As Integer
        For Each objLocal In lstLocal
            Dim objWeb As T = Nothing
            If Not dicWeb.TryGetValue(fnID(objLocal), objWeb) Then
                actSave(objLocal)
                intAdded += 1
            ElseIf Not fnSame(objWeb, objLocal) Then
                actSave(objLocal)
                intUpdated += 1
            End If
        Next
        Return (intAdded, intUpdated, lstDeletes.Count)
    End Function

    ''' <summary>
    ''' Logs e.g. "Vehicle sync result: 2 added, 1 deleted."; nothing when all counts are zero.
    ''' </summary>
    Protected Sub LogUploadResult(strWhat As String, tplCounts As (Added As Integer, Updated As Integer, Deleted As Integer))
        Dim lstParts As New List(Of String)
        If tplCounts.Added > 0 Then lstParts.Add(tplCounts.Added & " added")
        If tplCounts.Updated > 0 Then lstParts.Add(tplCounts.Updated & " updated")
        If tplCounts.Deleted > 0 Then lstParts.Add(tplCounts.Deleted & " deleted")
        If lstParts.Count > 0 Then LogInfo(strWhat & " sync result: " & String.Join(", ", lstParts) & ".")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_tmrSchedule?.Dispose()
        m_tmrSchedule = Nothing
    End Sub
End Class
