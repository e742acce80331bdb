Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml
Imports Valtatia.Logging

''' <summary>
''' The program's settings, edited in the config window's property grid. They are kept in
''' Settings.xml beside the executable; the serializer writes the private fields, as it does for
''' ServerSettings.
''' </summary>
<Serializable()> _
Public Class clsSettings
    Private Shared ReadOnly ms_strFolder As String = Path.GetDirectoryName(GetType(clsSettings).Assembly.Location)
    Private Shared ReadOnly ms_strSettingsFile As String = Path.Combine(ms_strFolder, "Settings.xml")
    Private Shared ReadOnly ms_objSaveLock As New Object

    ''' <summary>
    ''' Log files go to a folder beside the executable.
    ''' </summary>
    Public Shared ReadOnly Property LogPath As String = Path.Combine(ms_strFolder, "Logs")

    Private _LogLevel As LogLevel = LogLevel.Normal
    <System.ComponentModel.Category("General")> _
    <System.ComponentModel.Description("Lowest level of message written to the log file.")> _
    Public Property LogLevel() As LogLevel
        Get
            Return _LogLevel
        End Get
        Set(ByVal value As LogLevel)
            _LogLevel = value
        End Set
    End Property

    Private _ApiUrl As String = String.Empty
    <System.ComponentModel.Category("General")> _
    <System.ComponentModel.Description("Address of the proof of delivery web service, e.g. http://127.0.0.1:8080/.")> _
    Public Property ApiUrl() As String
        Get
            Return _ApiUrl
        End Get
        Set(ByVal value As String)
            _ApiUrl = value
        End Set
    End Property

    Private _Servers As New List(Of ServerSettings)
    <System.ComponentModel.Category("General")> _
    <System.ComponentModel.Description("The servers to keep in step with the web service, each with its own databases and tasks.")> _
    <System.ComponentModel.Editor(GetType(DescriptiveCollectionEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property Servers() As List(Of ServerSettings)
        Get
            Return _Servers
        End Get
        Set(ByVal value As List(Of ServerSettings))
            _Servers = value
        End Set
    End Property

    ''' <summary>
    ''' Throws when the file is missing or unreadable; the caller then falls back to defaults.
    ''' </summary>
    Public Shared Function LoadSettings() As clsSettings
        Using fsFile As FileStream = File.OpenRead(ms_strSettingsFile)
            Return DirectCast(New DataContractSerializer(GetType(clsSettings)).ReadObject(fsFile), clsSettings)
        End Using
    End Function

    ''' <summary>
    ''' Tasks save from their own timers, so one save runs at a time.
    ''' </summary>
    Public Sub SaveSettings()
        SyncLock ms_objSaveLock
            Using xwWriter As XmlWriter = XmlWriter.Create(ms_strSettingsFile, New XmlWriterSettings With {.Indent = True})
                Call New DataContractSerializer(GetType(clsSettings)).WriteObject(xwWriter, Me)
            End Using
        End SyncLock
    End Sub
End Class

Public Module modSettings
    Public Settings As clsSettings
End Module
