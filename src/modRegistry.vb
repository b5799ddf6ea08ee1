Imports Microsoft.Win32

''' <summary>
''' The USB driver registry of the Windows CE handheld. Windows CE loads its USB serial (CDC)
''' client driver for the reader from these entries, and lists each loaded driver under
''' HKLM\Drivers\Active.
''' </summary>
Module modRegistry
    Private Const DRIVER_NAME As String = "PRIRETRA_CDC"
    Private Const DRIVER_DLL As String = "usbser.dll"
    ' The reader's communications interface: class 2 (CDC), subclass 2 (ACM), protocol 1.
    Private Const LOAD_CLIENT_KEY As String = "Drivers\USB\LoadClients\Default\Default\2_2_1\" & DRIVER_NAME
    Private Const CLIENT_DRIVER_KEY As String = "Drivers\USB\ClientDrivers\" & DRIVER_NAME
    Private Const ACTIVE_KEY As String = "Drivers\Active"

    ''' <summary>
    ''' Each entry as key, value name and value.
    ''' </summary>
    Private Function entries(ByVal usbPID As Integer) As Object()()
        Return New Object()() { _
            New Object() {LOAD_CLIENT_KEY, "DLL", DRIVER_DLL}, _
            New Object() {CLIENT_DRIVER_KEY, "Dll", DRIVER_DLL}, _
            New Object() {CLIENT_DRIVER_KEY, "Prefix", "COM"}, _
            New Object() {CLIENT_DRIVER_KEY, "ProductID", usbPID}}
    End Function

    ''' <summary>
    ''' Writes the entries for the reader with that USB product id; True when all were written.
    ''' </summary>
    Public Function registry_createEntries(ByVal usbPID As Integer) As Boolean
        Try
            For Each e As Object() In entries(usbPID)
                Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(CStr(e(0)))
                    key.SetValue(CStr(e(1)), e(2))
                End Using
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' How many of the entries are missing or differ: 0 when all are in place.
    ''' </summary>
    Public Function check_registry_entries(ByVal usbPID As Integer) As Integer
        Dim missing As Integer = 0
        For Each e As Object() In entries(usbPID)
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(CStr(e(0)))
                If key Is Nothing OrElse Not e(2).Equals(key.GetValue(CStr(e(1)))) Then missing += 1
            End Using
        Next
        Return missing
    End Function

    ''' <summary>
    ''' Looks in HKLM\Drivers\Active, again and again until timeoutMs has passed, for the loaded
    ''' driver whose Key ends in deviceKey, and returns its Name without the colon ("COM5"); ""
    ''' when none shows up in time.
    ''' </summary>
    Public Function usbGetComPort(ByVal deviceKey As String, ByVal timeoutMs As Integer) As String
        Dim startTicks As Integer = System.Environment.TickCount
        Do
            Using active As RegistryKey = Registry.LocalMachine.OpenSubKey(ACTIVE_KEY)
                If active IsNot Nothing Then
                    For Each name As String In active.GetSubKeyNames()
                        Using entry As RegistryKey = active.OpenSubKey(name)
                            If entry IsNot Nothing AndAlso CStr(entry.GetValue("Key", "")).EndsWith(deviceKey) Then
                                Return CStr(entry.GetValue("Name", "")).TrimEnd(":"c)
                            End If
                        End Using
                    Next
                End If
            End Using
            If System.Environment.TickCount - startTicks >= timeoutMs Then Return ""
            System.Threading.Thread.Sleep(100)
        Loop
    End Function

End Module
