' The library's example: prints each figure of SysInfoLibrary on a line of its own, its member's
' name and its value, then ConvertFreeBytes of each number given on the command line.
Public Module Program

    ''' <summary>
    ''' Writes one "name: value" line per figure, in the fixed order below, then one line per
    ''' argument, so a run with no arguments prints exactly 37 lines.
    ''' </summary>
    Public Sub Main(ByVal args() As String)

        Dim info As New SysInfoLibrary()

        Show("GetSysRam", info.GetSysRam())
        Show("MemoryLoad", info.MemoryLoad())
        Show("AvailablePhysicalMem", info.AvailablePhysicalMem())
        Show("TotalVirtualMem", info.TotalVirtualMem())
        Show("AvailableVirtualMem", info.AvailableVirtualMem())
        Show("TotalPageFile", info.TotalPageFile())
        Show("AvailablePageFile", info.AvailablePageFile())
        Show("MonitorCount", info.MonitorCount())
        Show("PrimaryMonitorSize", info.PrimaryMonitorSize())
        Show("WorkingArea", info.WorkingArea())
        Show("MenuFontName", info.MenuFontName())
        Show("MenuFontSize", info.MenuFontSize())
        Show("MenuHeight", info.MenuHeight())
        Show("MousePresent", info.MousePresent())
        Show("MouseButtons", info.MouseButtons())
        Show("MouseWheelPresent", info.MouseWheelPresent())
        Show("ComputerName", info.ComputerName())
        Show("UserName", info.UserName())
        Show("UserDomainName", info.UserDomainName())
        Show("UserInteractive", info.UserInteractive())
        Show("BootMode", info.BootMode())
        Show("Secure", info.Secure())
        Show("isConnectedToNetwork", info.isConnectedToNetwork())
        Show("DBCSEnabled", info.DBCSEnabled())
        Show("MidEastEnabled", info.MidEastEnabled())
        Show("PenWindows", info.PenWindows())
        Show("GetSoundcardInfo", info.GetSoundcardInfo())
        Show("GetVideoCard", info.GetVideoCard())
        Show("GetKeyBoard", info.GetKeyBoard())
        Show("OsName", info.OsName)
        Show("OSVersion", info.OSVersion)
        Show("mComputerName", info.mComputerName)
        Show("WindowsDirectory", info.WindowsDirectory)
        Show("Manufacturer", info.Manufacturer)
        Show("Model", info.Model)
        Show("SystemType", info.SystemType)
        Show("TotalPhysicalMemory", info.TotalPhysicalMemory)

        ' Each argument goes through CDbl, which reads it by the current culture and throws
        ' InvalidCastException on text that is not a number, after every figure has already been
        ' printed.
        For Each arg As String In args
            Show("ConvertFreeBytes(" & arg & ")", SysInfoLibrary.ConvertFreeBytes(CDbl(arg)))
        Next

    End Sub

    ''' <summary>A device list's lines are joined by "; ", so that each figure keeps one line.</summary>
    Private Sub Show(ByVal name As String, ByVal value As Object)
        ' Device lists end in CrLf, so TrimEnd drops the last one before the rest are joined; "HDA
        ' Intel PCH" & vbCrLf & "USB Headset" & vbCrLf prints as "HDA Intel PCH; USB Headset",
        ' with no trailing separator.
        Console.WriteLine(name & ": " & CStr(value).TrimEnd().Replace(ControlChars.CrLf, "; "))
    End Sub

End Module
