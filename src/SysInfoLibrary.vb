' Reports hardware, OS and session details as display strings, booleans and integers. The memory
' methods each refresh one shared MEMORYSTATUS buffer through GlobalMemoryStatus before reading
' it, so every call returns fresh figures. The SystemInformation wrappers pass Windows Forms
' values straight through. The sound, video and keyboard methods run a WMI query per call and join
' the device names. The constructor queries WMI once and caches OS and computer-system values that
' the read-only properties return unchanged for the object's lifetime.
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Windows.Forms
Public Class SysInfoLibrary


#Region " Memory Functions "


    ''' <summary>
    ''' Field order and width must mirror the structure GlobalMemoryStatus fills in, because it is
    ''' passed by reference and written field by field in declaration order.
    ''' The six size fields are SIZE_T: unsigned and as wide as a pointer.
    ''' </summary>
    Private Structure MEMORYSTATUS
        Public dwLength As Integer
        ''' <summary>
        ''' Percentage from 0 to 100 as reported by Windows, shown unscaled by MemoryLoad.
        ''' </summary>
        Public dwMemoryLoad As Integer
        Public dwTotalPhys As UIntPtr
        Public dwAvailPhys As UIntPtr
        Public dwTotalPageFile As UIntPtr
        Public dwAvailPageFile As UIntPtr
        Public dwTotalVirtual As UIntPtr
        Public dwAvailVirtual As UIntPtr
    End Structure

    ''' <summary>
    ''' Single buffer reused by all memory methods; each one overwrites it before reading, so no
    ''' method depends on another having run first.
    ''' </summary>
    Private objmemInfo As MEMORYSTATUS = New MEMORYSTATUS

    Public Function GetSysRam() As String

        GlobalMemoryStatus(objmemInfo)
        ' Total physical bytes pass through ConvertFreeBytes; for example 8589934592 bytes becomes
        ' "8 GB".
        Return ConvertFreeBytes(objmemInfo.dwTotalPhys.ToUInt64)

    End Function

    Public Function MemoryLoad() As String

        GlobalMemoryStatus(objmemInfo)
        Return objmemInfo.dwMemoryLoad & " %"

    End Function

    Public Function AvailablePhysicalMem() As String

        GlobalMemoryStatus(objmemInfo)
        ' The / operator on two ULong values yields a Double, so the ratio is fractional:
        ' 2147483648 of 8589934592 gives 0.25, then 25.
        Dim temp As Decimal = ((objmemInfo.dwAvailPhys.ToUInt64 / objmemInfo.dwTotalPhys.ToUInt64) * 100)
        ' Math.Round on a Decimal rounds halves to even, so 12.5 becomes 12 and 13.5 becomes 14.
        temp = Math.Round(temp)
        Return temp & " %"

    End Function

    Public Function TotalVirtualMem() As String

        GlobalMemoryStatus(objmemInfo)
        ' Dividing by 1048576 (2^20) gives mebibytes with no unit appended; 2147352576 bytes is
        ' 2047.875 and rounds to "2048". The virtual figures describe the calling process's
        ' address space.
        Return Math.Round(objmemInfo.dwTotalVirtual.ToUInt64 / 1048576).ToString

    End Function

    Public Function AvailableVirtualMem() As String

        GlobalMemoryStatus(objmemInfo)
        ' Same percentage calculation as AvailablePhysicalMem, applied to the process's virtual
        ' address space.
        Dim temp As Decimal = ((objmemInfo.dwAvailVirtual.ToUInt64 / objmemInfo.dwTotalVirtual.ToUInt64) * 100)
        temp = Math.Round(temp)
        Return temp & " %"

    End Function

    Public Function AvailablePageFile() As String

        GlobalMemoryStatus(objmemInfo)
        ' Same percentage calculation, applied to the page-file (commit) figures.
        Dim temp As Decimal = ((objmemInfo.dwAvailPageFile.ToUInt64 / objmemInfo.dwTotalPageFile.ToUInt64) * 100)
        temp = Math.Round(temp)
        Return temp & " %"

    End Function

    Public Function TotalPageFile() As String

        GlobalMemoryStatus(objmemInfo)
        ' Whole mebibytes, as in TotalVirtualMem.
        Return Math.Round(objmemInfo.dwTotalPageFile.ToUInt64 / 1048576).ToString

    End Function

#End Region

#Region " System.Windows.Forms "

    Public Function BootMode() As String

        ' The enum name is returned, such as "Normal" or "FailSafe".
        Return System.Windows.Forms.SystemInformation.BootMode.ToString

    End Function

    Public Function ComputerName() As String

        Return System.Windows.Forms.SystemInformation.ComputerName

    End Function

    Public Function DBCSEnabled() As Boolean

        Return System.Windows.Forms.SystemInformation.DbcsEnabled

    End Function

    Public Function MenuFontName() As String

        Return System.Windows.Forms.SystemInformation.MenuFont.FontFamily.Name

    End Function

    Public Function MenuFontSize() As Integer

        ' CInt rounds the Single point size to the nearest integer, halves to even, so 8.25
        ' becomes 8.
        Return CInt(System.Windows.Forms.SystemInformation.MenuFont.Size)

    End Function

    Public Function MenuHeight() As Integer

        Return System.Windows.Forms.SystemInformation.MenuHeight

    End Function

    Public Function MidEastEnabled() As Boolean

        Return System.Windows.Forms.SystemInformation.MidEastEnabled

    End Function

    Public Function MonitorCount() As Integer

        Return System.Windows.Forms.SystemInformation.MonitorCount

    End Function

    Public Function MouseButtons() As Integer

        Return System.Windows.Forms.SystemInformation.MouseButtons

    End Function

    Public Function MousePresent() As Boolean

        Return System.Windows.Forms.SystemInformation.MousePresent

    End Function

    Public Function MouseWheelPresent() As Boolean

        Return System.Windows.Forms.SystemInformation.MouseWheelPresent

    End Function

    Public Function isConnectedToNetwork() As Boolean

        ' True when any network connection is present, not a check that a particular host can be
        ' reached.
        Return System.Windows.Forms.SystemInformation.Network

    End Function

    Public Function PenWindows() As Boolean

        Return System.Windows.Forms.SystemInformation.PenWindows

    End Function

    Public Function PrimaryMonitorSize() As String

        ' Size.ToString gives text like "{Width=1920, Height=1080}".
        Return System.Windows.Forms.SystemInformation.PrimaryMonitorSize.ToString

    End Function

    Public Function Secure() As Boolean

        Return System.Windows.Forms.SystemInformation.Secure

    End Function

    Public Function UserDomainName() As String

        Return System.Windows.Forms.SystemInformation.UserDomainName

    End Function

    Public Function UserInteractive() As Boolean

        Return System.Windows.Forms.SystemInformation.UserInteractive

    End Function

    Public Function UserName() As String

        Return System.Windows.Forms.SystemInformation.UserName

    End Function

    Public Function WorkingArea() As String

        ' Rectangle.ToString gives text like "{X=0,Y=0,Width=1920,Height=1040}", which excludes
        ' the taskbar area.
        Return System.Windows.Forms.SystemInformation.WorkingArea.ToString

    End Function

#End Region

#Region " Soundcard "

    Public Function GetSoundcardInfo() As String

        Dim objSoundManagement As Management.ManagementObjectSearcher
        Dim objSound As Management.ManagementObject
        Dim objSoundQuery As Management.SelectQuery
        ' A SelectQuery built from a class name alone selects every property of every instance of
        ' that class.
        objSoundQuery = New Management.SelectQuery("Win32_SoundDevice")
        objSoundManagement = New Management.ManagementObjectSearcher _
        (objSoundQuery)
        Dim temp As String = ""

        Dim objSoundCollection As Management.ManagementObjectCollection = objSoundManagement.Get
        For Each objSound In objSoundCollection
            ' Pumps the UI message queue between devices so a calling form keeps repainting; other
            ' event handlers can run during this loop.
            Application.DoEvents()
            ' Leading spaces are trimmed and CRLF is appended after every name, so the result has
            ' a trailing line break and is empty when no device is found.
            temp += objSound("name").ToString.TrimStart & ControlChars.CrLf

        Next
        ' The collection and searcher are disposed after enumeration; the query object needs no
        ' disposal.
        objSoundCollection.Dispose()
        objSoundManagement.Dispose()

        Return temp

    End Function

#End Region

#Region " Videocard "

    Public Function GetVideoCard() As String

        Dim objVideoManagement As Management.ManagementObjectSearcher
        Dim objVideo As Management.ManagementObject
        Dim objVideoQuery As Management.SelectQuery
        ' Same query-and-join pattern as GetSoundcardInfo, for display adapters.
        objVideoQuery = New Management.SelectQuery("Win32_VideoController")
        objVideoManagement = New Management.ManagementObjectSearcher _
        (objVideoQuery)
        Dim temp As String = ""

        Dim objVideoCollection As Management.ManagementObjectCollection = objVideoManagement.Get
        For Each objVideo In objVideoCollection
            Application.DoEvents()
            temp += objVideo("name").ToString.TrimStart & ControlChars.CrLf

        Next
        objVideoCollection.Dispose()
        objVideoManagement.Dispose()

        Return temp

    End Function

#End Region

#Region " KeyBoard "

    Public Function GetKeyBoard() As String

        Dim objKeyBoardManagement As Management.ManagementObjectSearcher
        Dim objKeyBoard As Management.ManagementObject
        Dim objKeyBoardQuery As Management.SelectQuery
        ' Same pattern again, for keyboards.
        objKeyBoardQuery = New Management.SelectQuery("Win32_KeyBoard")

        objKeyBoardManagement = New Management.ManagementObjectSearcher(objKeyBoardQuery)
        Dim temp As String = ""

        Dim objKeyBoardCollection As Management.ManagementObjectCollection = objKeyBoardManagement.Get
        For Each objKeyBoard In objKeyBoardCollection
            Application.DoEvents()
            temp += objKeyBoard("name").ToString.TrimStart & ControlChars.CrLf

        Next
        objKeyBoardCollection.Dispose()
        objKeyBoardManagement.Dispose()

        Return temp

    End Function

    ''' <summary>
    ''' Field initializers run before the constructor body, so both searchers exist when New
    ''' enumerates them.
    ''' </summary>
    Private objOS As ManagementObjectSearcher = New ManagementObjectSearcher( _
                               "SELECT * FROM Win32_OperatingSystem")
    Private objCS As ManagementObjectSearcher = New ManagementObjectSearcher( _
                                "SELECT * FROM Win32_ComputerSystem")
    Private objMgmt As ManagementObject
    ''' <summary>
    ''' Filled only in New; each stays Nothing if WMI returns no instance.
    ''' </summary>
    Private m_strComputerName, m_strManufacturer, m_StrModel, _
            m_strOSName, m_strOSVersion As String, m_strSystemType As String
    Private m_strTPM, m_strWindowsDir As String

    Public ReadOnly Property mComputerName() As String
        Get
            Return m_strComputerName
        End Get
    End Property

    Public ReadOnly Property Manufacturer() As String
        Get
            Return m_strManufacturer
        End Get
    End Property

    Public ReadOnly Property Model() As String
        Get
            Return m_StrModel
        End Get
    End Property

    Public ReadOnly Property OsName() As String
        Get
            Return m_strOSName
        End Get
    End Property

    Public ReadOnly Property OSVersion() As String
        Get
            Return m_strOSVersion
        End Get
    End Property

    Public ReadOnly Property SystemType() As String
        Get
            Return m_strSystemType
        End Get
    End Property

    Public ReadOnly Property TotalPhysicalMemory() As String
        Get
            Return m_strTPM
        End Get
    End Property

    Public ReadOnly Property WindowsDirectory() As String
        Get
            Return m_strWindowsDir
        End Get
    End Property

    ''' <summary>
    ''' Runs both WMI queries while the object is being built, so construction blocks until WMI
    ''' answers; the properties return these cached values.
    ''' </summary>
    Public Sub New()

        Dim objOSCollection As ManagementObjectCollection = objOS.Get()
        ' One instance is normally returned; if several were, the last one's values would win.
        For Each objMgmt In objOSCollection
            ' The WMI Name value is stored exactly as returned, including any '|'-separated extra
            ' parts.
            m_strOSName = objMgmt("name").ToString()
            m_strOSVersion = objMgmt("version").ToString()
            m_strComputerName = objMgmt("csname").ToString()
            m_strWindowsDir = objMgmt("windowsdirectory").ToString
        Next
        objOSCollection.Dispose()
        ' The searcher is disposed here, so the OS query cannot be rerun from this instance.
        objOS.Dispose()

        Dim objCSCollection As ManagementObjectCollection = objCS.Get()
        For Each objMgmt In objCSCollection
            m_strManufacturer = objMgmt("manufacturer").ToString
            m_StrModel = objMgmt("model").ToString
            m_strSystemType = objMgmt("systemtype").ToString
            ' Raw byte count kept as a plain string, unlike GetSysRam, which formats with a unit.
            m_strTPM = objMgmt("totalphysicalmemory").ToString

        Next
        objCSCollection.Dispose()
        objCS.Dispose()

    End Sub

#End Region

#Region " Helper Functions "

    ''' <summary>
    ''' ByRef lets the API write directly into the caller's structure, which is how each memory
    ''' method receives its figures.
    ''' </summary>
    Private Declare Sub GlobalMemoryStatus Lib "kernel32" (ByRef lpBuffer As MEMORYSTATUS)
    'Retrieves information about the system's current usage of both physical and virtual memory.

    Private Declare Function waveOutGetNumDevs Lib "winmm.dll" () As Integer
    'The waveOutGetNumDevs function retrieves the number of waveform-audio output devices present in the system.
    'If no devices are present, the return value is zero.

    Public Shared Function ConvertFreeBytes(ByVal Value As Double) As String
        'Move from Tera to Giga,Mega,Kilo and Byte

        If (Value >= 1099511627776) Then
            'Convert to TERABYTES. 1TB = 1024GB
            Value = Value / 1099511627776
            ' Rounds to two decimals; Math.Round on a Double rounds halves to even.
            Value = Math.Round(Value, 2)
            ' ToString follows the current culture, so the decimal separator may be a comma.
            Return Value.ToString & " TB"

        ElseIf ((Value >= 1073741824) And (Value < 1099511627776)) Then

            ' Convert to GIGABYTES. 1GB = 1024MB
            Value = Value / 1073741824
            ' Example: 1610612736 / 1073741824 = 1.5, returned as "1.5 GB".
            Value = Math.Round(Value, 2)
            Return Value.ToString & " GB"

        ElseIf ((Value >= 1048576) And (Value < 1073741824)) Then
            'Convert to MEGABYTES. 1MB = 1024K
            Value = Value / 1048576
            ' Example: 5242880 bytes is exactly 5, returned as "5 MB".
            Value = Math.Round(Value, 2)
            Return Value.ToString & " MB"

        ElseIf ((Value >= 1024) And (Value < 1048576)) Then
            ' Example: 1536 / 1024 = 1.5, returned as "1.5 KB".
            Value = Value / 1024
            Value = Math.Round(Value, 2)
            Return Value.ToString & " KB"
        ElseIf Value < 1024 Then
            ' Values below 1024, including zero and negatives, are only rounded; 0 gives "0
            ' bytes".
            Value = Math.Round(Value, 2)
            Return Value.ToString & " bytes"
        End If

    End Function

#End Region

End Class
