' Stand-in for the maker's logging library (Valtatia.Logging), which can't be had here: a small
' working replacement with only the members that the program calls.
Imports System.IO

Namespace Logging

    Public Enum LogLevel
        Debug
        Normal
        Warning
        [Error]
        Fatal
    End Enum

    ''' <summary>
    ''' Receives every line written to Log; each listener filters by its own level.
    ''' </summary>
    Public Interface ILogListener
        Sub WriteLine(lvlLevel As LogLevel, strLine As String)
    End Interface

    Public NotInheritable Class Log
        Private Shared ReadOnly ms_lstListeners As New List(Of ILogListener)

        Private Sub New()
        End Sub

        Public Shared Sub AddListener(llListener As ILogListener)
            SyncLock ms_lstListeners
                ms_lstListeners.Add(llListener)
            End SyncLock
        End Sub

        Public Shared Sub RemoveListener(llListener As ILogListener)
            SyncLock ms_lstListeners
                ms_lstListeners.Remove(llListener)
            End SyncLock
        End Sub

        Public Shared Sub LogDebug(strMessage As String)
            Write(LogLevel.Debug, strMessage, Nothing)
        End Sub

        Public Shared Sub LogInfo(strMessage As String)
            Write(LogLevel.Normal, strMessage, Nothing)
        End Sub

        Public Shared Sub LogWarning(strMessage As String)
            Write(LogLevel.Warning, strMessage, Nothing)
        End Sub

        Public Shared Sub LogError(strMessage As String, exError As Exception)
            Write(LogLevel.Error, strMessage, exError)
        End Sub

        Public Shared Sub LogFatal(strMessage As String, exError As Exception)
            Write(LogLevel.Fatal, strMessage, exError)
        End Sub

        Private Shared Sub Write(lvlLevel As LogLevel, strMessage As String, exError As Exception)
            Dim strLine As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} [{1}] {2}", Date.Now, lvlLevel, strMessage)
            If exError IsNot Nothing Then strLine &= Environment.NewLine & exError.ToString()
            Dim allListeners As ILogListener()
            SyncLock ms_lstListeners
                allListeners = ms_lstListeners.ToArray()
            End SyncLock
            For Each llListener In allListeners
                llListener.WriteLine(lvlLevel, strLine)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Appends lines at or above MinLogLevel to one file a day, "prefix-yyyyMMdd.log", in the folder.
    ''' </summary>
    Public Class FileLogListener
        Implements ILogListener

        Private ReadOnly m_strFolder As String
        Private ReadOnly m_strPrefix As String

        Public Property MinLogLevel As LogLevel

        Public Sub New(lvlMinLevel As LogLevel, strFolder As String, strPrefix As String)
            MinLogLevel = lvlMinLevel
            m_strFolder = strFolder
            m_strPrefix = strPrefix
        End Sub

        Public Sub WriteLine(lvlLevel As LogLevel, strLine As String) Implements ILogListener.WriteLine
            If lvlLevel < MinLogLevel Then Return
            SyncLock Me
                Directory.CreateDirectory(m_strFolder)
                File.AppendAllText(Path.Combine(m_strFolder, String.Format("{0}-{1:yyyyMMdd}.log", m_strPrefix, Date.Now)),
                                   strLine & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' A list box that shows every log line while it exists; lines from other threads are passed to
    ''' the UI thread.
    ''' </summary>
    Public Class ScreenLogListener
        Inherits ListBox
        Implements ILogListener

        Public Sub New()
            HorizontalScrollbar = True
            IntegralHeight = False
            Log.AddListener(Me)
        End Sub

        Public Sub WriteLine(lvlLevel As LogLevel, strLine As String) Implements ILogListener.WriteLine
            If IsDisposed Then Return
            If InvokeRequired Then
                BeginInvoke(New Action(Of LogLevel, String)(AddressOf WriteLine), lvlLevel, strLine)
                Return
            End If
            For Each strPart In strLine.Split({Environment.NewLine}, StringSplitOptions.None)
                Items.Add(strPart)
            Next
            TopIndex = Math.Max(0, Items.Count - 1)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            Log.RemoveListener(Me)
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
