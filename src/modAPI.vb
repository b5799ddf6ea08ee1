Imports System.Runtime.InteropServices

''' <summary>
''' Which handheld this runs on. On Windows CE the answers come from coredll; elsewhere from the
''' .NET environment, the way RFIDReader.PlaySound chooses.
''' </summary>
Module modAPI
    Private Const SPI_GETOEMINFO As Integer = 258

    Private Declare Unicode Function SystemParametersInfo Lib "coredll" (ByVal uiAction As Integer, ByVal uiParam As Integer, ByVal pvParam As System.Text.StringBuilder, ByVal fWinIni As Integer) As Integer
    Private Declare Sub GetSystemInfo Lib "coredll" (ByRef lpSystemInfo As SYSTEM_INFO)

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SYSTEM_INFO
        Public wProcessorArchitecture As UShort
        Public wReserved As UShort
        Public dwPageSize As Integer
        Public lpMinimumApplicationAddress As IntPtr
        Public lpMaximumApplicationAddress As IntPtr
        Public dwActiveProcessorMask As IntPtr
        Public dwNumberOfProcessors As Integer
        Public dwProcessorType As Integer
        Public dwAllocationGranularity As Integer
        Public wProcessorLevel As UShort
        Public wProcessorRevision As UShort
    End Structure

    ''' <summary>
    ''' The OEM name of the handheld on Windows CE, the machine name elsewhere.
    ''' </summary>
    Public Function GetDeviceName() As String
        If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
            Dim sb As New System.Text.StringBuilder(128)
            SystemParametersInfo(SPI_GETOEMINFO, sb.Capacity, sb, 0)
            Return sb.ToString()
        Else
            Return System.Environment.MachineName
        End If
    End Function

    Public Function checkForWap3() As Boolean
        Return GetDeviceName().ToUpper().Contains("WAP3")
    End Function

    Public Function checkForWap4() As Boolean
        Return GetDeviceName().ToUpper().Contains("WAP4")
    End Function

    Public Function checkForWap() As Boolean
        Return checkForWap3() OrElse checkForWap4()
    End Function

    ''' <summary>
    ''' On Windows CE the processor platform (CEX86, CEMIPS, CESH3, CESH4, CEARMV4), elsewhere the
    ''' name of the operating system's platform.
    ''' </summary>
    Public Function GetPlatformType() As String
        If System.Environment.OSVersion.Platform <> PlatformID.WinCE Then
            Return System.Environment.OSVersion.Platform.ToString()
        End If
        Dim si As New SYSTEM_INFO
        GetSystemInfo(si)
        Select Case si.wProcessorArchitecture
            Case 0
                Return "CEX86"
            Case 1
                Return "CEMIPS"
            Case 4
                ' PROCESSOR_HITACHI_SH4
                If si.dwProcessorType = 10005 Then Return "CESH4"
                Return "CESH3"
            Case 5
                Return "CEARMV4"
            Case Else
                Return ""
        End Select
    End Function

End Module
