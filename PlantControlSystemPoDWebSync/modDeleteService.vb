' Declares flag enums of access rights and P/Invoke signatures for the advapi32 service control
' manager functions. The Win32 order of use is: open the manager, open a service on it with Delete
' rights, delete it, then close both handles.
Option Strict On
Imports System.Runtime.InteropServices

Module modDeleteService

    <Flags>
    Enum ServiceManagerRights As Integer
        Connect = 1
        CreateService = 2
        EnumerateService = 4
        Lock = 8
        QueryLockStatus = 16
        ModifyBootConfig = 32
        StandardRightsRequired = 983040
        ''' <summary>
        ''' AllAccess is StandardRightsRequired plus the six lower bits: 983040 + 63 = 983103.
        ''' </summary>
        AllAccess = 983103 ' = (StandardRightsRequired | SC_MANAGER_CONNECT | SC_MANAGER_CREATE_SERVICE | SC_MANAGER_ENUMERATE_SERVICE | SC_MANAGER_LOCK | SC_MANAGER_QUERY_LOCK_STATUS | SC_MANAGER_MODIFY_BOOT_CONFIG)
    End Enum
    <Flags>
    Enum ServiceRights As Integer
        QueryConfig = 1
        ChangeConfig = 2
        QueryStatus = 4
        EnumerateDependants = 8
        Start = 16
        [Stop] = 32
        PauseContinue = 64
        Interrogate = 128
        UserDefinedControl = 256
        [Delete] = 65536
        StandardRightsRequired = 983040
        ''' <summary>
        ''' 983040 + 511 = 983551, and Delete (65536) already lies within StandardRightsRequired's
        ''' bits.
        ''' </summary>
        AllAccess = 983551 '(StandardRightsRequired Or QueryConfig Or ChangeConfig Or QueryStatus Or EnumerateDependants Or Start Or Stop Or PauseContinue Or Interrogate Or UserDefinedControl)
    End Enum

    <DllImport("advapi32.dll", EntryPoint:="OpenSCManagerA")>
    Public Function OpenSCManager(ByVal lpMachineName As String, ByVal lpDatabaseName As String, ByVal dwDesiredAccess As ServiceManagerRights) As IntPtr
    End Function
    <DllImport("advapi32.dll", EntryPoint:="OpenServiceA", CharSet:=CharSet.Ansi)>
    Public Function OpenService(ByVal hSCManager As IntPtr, ByVal lpServiceName As String, ByVal dwDesiredAccess As ServiceRights) As IntPtr
    End Function
    <DllImport("advapi32.dll", EntryPoint:="CloseServiceHandle")>
    Public Function CloseServiceHandle(ByVal hSCObject As IntPtr) As Integer ' Returns 0 on error
    End Function
    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error read the failure code after a zero return, and
    ''' only this declaration sets it.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="DeleteService", SetLastError:=True)>
    Public Function DeleteService(ByVal hService As IntPtr) As Integer ' Returns 0 on error
    End Function

End Module
