' Each test hands the stand-ins a machine that it makes under STUB_ROOT, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds its files first and only then creates SysInfoLibrary, so the instance sees that
''' test's machine.
''' </summary>
Public Class SysInfoLibraryTests

    ''' <summary>Writes pairs of a path and its text under a new folder and points STUB_ROOT at it.</summary>
    Private Shared Function MakeRoot(ByVal ParamArray pathsAndTexts() As String) As String
        ' A random folder name gives each call an empty machine of its own, so files from an
        ' earlier test never leak into a later one.
        Dim root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(root)
        ' Arguments come in path and text pairs; an odd count makes pathsAndTexts(i + 1) throw
        ' IndexOutOfRangeException, and no arguments leave an empty folder.
        For i As Integer = 0 To pathsAndTexts.Length - 1 Step 2
            Dim file As String = Path.Combine(root, pathsAndTexts(i))
            ' Parent folders are made first, so nested paths such as proc/sys/kernel/osrelease can
            ' be written in one step.
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, pathsAndTexts(i + 1))
        Next
        Environment.SetEnvironmentVariable("STUB_ROOT", root)
        Return root
    End Function

    ''' <summary>1 GiB of memory, 128 MiB free, 256 MiB of 512 MiB swap free, 256 MiB of 1 GiB of address space used.</summary>
    Private Shared ReadOnly MemoryFiles() As String = {
        "proc/meminfo", "MemTotal:        1048576 kB" & vbLf & "MemFree:           1024 kB" & vbLf &
            "MemAvailable:     131072 kB" & vbLf & "SwapTotal:        524288 kB" & vbLf & "SwapFree:         262144 kB" & vbLf,
        "proc/self/status", "Name:   mono" & vbLf & "VmPeak:   300000 kB" & vbLf & "VmSize:   262144 kB" & vbLf,
        "proc/self/limits", "Max data size             unlimited            unlimited            bytes" & vbLf &
            "Max address space         1073741824           unlimited            bytes" & vbLf}

    <Fact>
    Public Sub PhysicalMemory()
        ' MemTotal 1048576 kB is 1 GiB; the expected 12 % matches MemAvailable's 131072 kB, one
        ' eighth of the total, not MemFree's 1024 kB.
        MakeRoot(MemoryFiles)
        Dim info As New SysInfoLibrary()
        Assert.Equal("1 GB", info.GetSysRam())
        Assert.Equal("87 %", info.MemoryLoad())
        ' 12.5 % free rounds to the even neighbour.
        Assert.Equal("12 %", info.AvailablePhysicalMem())
    End Sub

    <Fact>
    Public Sub VirtualMemory()
        ' Max address space 1073741824 bytes is 1024 MiB; VmSize 262144 kB is 256 MiB, a quarter
        ' of it, so 75 % is left (VmPeak's larger figure is not the one matched).
        MakeRoot(MemoryFiles)
        Dim info As New SysInfoLibrary()
        Assert.Equal("1024", info.TotalVirtualMem())
        Assert.Equal("75 %", info.AvailableVirtualMem())
    End Sub

    <Fact>
    Public Sub PageFileIsMemoryPlusSwap()
        MakeRoot(MemoryFiles)
        Dim info As New SysInfoLibrary()
        ' 1024 MiB of memory plus 512 MiB of swap gives 1536; 128 MiB plus 256 MiB free is 384 of
        ' 1536, which is 25 %.
        Assert.Equal("1536", info.TotalPageFile())
        Assert.Equal("25 %", info.AvailablePageFile())
    End Sub

    <Fact>
    Public Sub FiguresAbove4GBAreReadInFull()
        ' 8388608 kB is 8589934592 bytes, past UInt32's 4294967295; 2097152 kB available is a
        ' quarter of it, and VmSize is 2 GiB of an 8192 MiB address space.
        MakeRoot("proc/meminfo", "MemTotal: 8388608 kB" & vbLf & "MemAvailable: 2097152 kB" & vbLf,
                 "proc/self/status", "VmSize:  2097152 kB" & vbLf,
                 "proc/self/limits", "Max address space         8589934592           unlimited            bytes" & vbLf)
        Dim info As New SysInfoLibrary()
        Assert.Equal("8 GB", info.GetSysRam())
        Assert.Equal("75 %", info.MemoryLoad())
        Assert.Equal("25 %", info.AvailablePhysicalMem())
        Assert.Equal("8192", info.TotalVirtualMem())
        Assert.Equal("75 %", info.AvailableVirtualMem())
    End Sub

    <Fact>
    Public Sub AMachineWithNoEntriesStillStarts()
        Dim root As String = MakeRoot()
        Dim info As New SysInfoLibrary()
        Assert.Equal("", info.OsName)
        Assert.Equal(root, info.WindowsDirectory)
        Assert.Equal("", info.TotalPhysicalMemory)
        Assert.Equal("", info.GetSoundcardInfo())
        Assert.Equal("", info.GetVideoCard())
        Assert.Equal("", info.GetKeyBoard())
        Assert.Equal("0 %", info.MemoryLoad())
        ' With no total the percentage has no value to convert.
        Assert.Throws(Of OverflowException)(Function() info.AvailablePhysicalMem())
    End Sub

    ''' <summary>The test command runs Xvfb with one 1024x768 screen.</summary>
    <Fact>
    Public Sub ScreenAndMenu()
        ' The root is empty, so these figures come from the display and not from any file.
        MakeRoot()
        Dim info As New SysInfoLibrary()
        Assert.Equal(1, info.MonitorCount())
        Assert.Equal("{Width=1024, Height=768}", info.PrimaryMonitorSize())
        Assert.Equal("{X=0,Y=0,Width=1024,Height=768}", info.WorkingArea())
        Assert.NotEqual("", info.MenuFontName())
        Assert.True(info.MenuFontSize() > 0)
        Assert.True(info.MenuHeight() > 0)
    End Sub

    <Fact>
    Public Sub Mouse()
        MakeRoot()
        Dim info As New SysInfoLibrary()
        Assert.True(info.MousePresent())
        ' Only lower bounds are checked, so any button count above zero passes.
        Assert.True(info.MouseButtons() > 0)
        Assert.True(info.MouseWheelPresent())
    End Sub

    <Fact>
    Public Sub SessionAndUser()
        MakeRoot()
        Dim info As New SysInfoLibrary()
        ' Expected values are read from Environment in the same process, so the test holds on any
        ' host.
        Assert.Equal(Environment.MachineName, info.ComputerName())
        Assert.Equal(Environment.UserName, info.UserName())
        Assert.Equal(Environment.UserDomainName, info.UserDomainName())
        Assert.Equal(Environment.UserInteractive, info.UserInteractive())
        Assert.Equal("Normal", info.BootMode())
        Assert.True(info.Secure())
        Assert.True(info.isConnectedToNetwork())
        Assert.False(info.MidEastEnabled())
        Assert.False(info.PenWindows())
    End Sub

    <Fact>
    Public Sub SoundCardsAreNamedFromTheirFirstLines()
        ' Only lines matching "^\s*\d+ \[" start a card; the indented second lines begin with
        ' text, so they are skipped, and each name is what follows " - ".
        MakeRoot("proc/asound/cards",
                 " 0 [PCH            ]: HDA-Intel - HDA Intel PCH" & vbLf &
                 "                      HDA Intel PCH at 0xf7f10000 irq 32" & vbLf &
                 " 1 [Headset        ]: USB-Audio - USB Headset" & vbLf &
                 "                      Logitech USB Headset at usb-0000:00:14.0-1, full speed" & vbLf)
        ' Each name ends with vbCrLf, the last one included.
        Assert.Equal("HDA Intel PCH" & vbCrLf & "USB Headset" & vbCrLf, New SysInfoLibrary().GetSoundcardInfo())
    End Sub

    <Fact>
    Public Sub VideoCardsAreTheFramebuffersOnly()
        ' fbcon fails "^fb\d+$", and the numeric sort puts fb0 before fb1 even though fb1 is
        ' written first; ReadText drops each name's trailing line end.
        MakeRoot("sys/class/graphics/fb1/name", "simplefb" & vbLf,
                 "sys/class/graphics/fb0/name", "i915drmfb" & vbLf,
                 "sys/class/graphics/fbcon/uevent", "")
        Assert.Equal("i915drmfb" & vbCrLf & "simplefb" & vbCrLf, New SysInfoLibrary().GetVideoCard())
    End Sub

    <Fact>
    Public Sub KeyboardsAreTheDevicesWithAKbdHandler()
        ' The name from each N: line is kept until an H: line lists "kbd" among its
        ' space-separated handlers; the PS/2 Mouse block has none, so it is left out.
        MakeRoot("proc/bus/input/devices",
                 "I: Bus=0011 Vendor=0001 Product=0001 Version=ab41" & vbLf & "N: Name=""AT Translated Set 2 keyboard""" & vbLf &
                 "H: Handlers=sysrq kbd event3 leds " & vbLf & vbLf &
                 "N: Name=""PS/2 Mouse""" & vbLf & "H: Handlers=mouse0 event4 " & vbLf & vbLf &
                 "N: Name=""USB Keyboard""" & vbLf & "H: Handlers=kbd event5 " & vbLf)
        Assert.Equal("AT Translated Set 2 keyboard" & vbCrLf & "USB Keyboard" & vbCrLf, New SysInfoLibrary().GetKeyBoard())
    End Sub

    <Fact>
    Public Sub OperatingSystemIsReadInNew()
        Dim root As String = MakeRoot("etc/os-release", "NAME=""Test""" & vbLf & "PRETTY_NAME=""Test OS 1""" & vbLf,
                                      "proc/sys/kernel/osrelease", "6.1.0-test" & vbLf,
                                      "proc/sys/kernel/hostname", "testhost" & vbLf)
        Dim info As New SysInfoLibrary()
        ' STUB_ROOT is moved to an empty machine after construction, and the asserts still see the
        ' first root's values, which shows they were read in New.
        Environment.SetEnvironmentVariable("STUB_ROOT", MakeRoot())
        Assert.Equal("Test OS 1", info.OsName)
        Assert.Equal("6.1.0-test", info.OSVersion)
        Assert.Equal("testhost", info.mComputerName)
        Assert.Equal(root, info.WindowsDirectory)
    End Sub

    <Theory>
    <InlineData("x86_64", "x64-based PC")>
    <InlineData("aarch64", "ARM64-based PC")>
    <InlineData("riscv64", "riscv64")>
    Public Sub Computer(ByVal arch As String, ByVal systemType As String)
        ' x86_64 and aarch64 are renamed while any other arch passes through unchanged; MemTotal
        ' 1024 kB times 1024 gives 1048576 bytes.
        MakeRoot("sys/class/dmi/id/sys_vendor", "Acme" & vbLf, "sys/class/dmi/id/product_name", "Box 1" & vbLf,
                 "proc/sys/kernel/arch", arch & vbLf, "proc/meminfo", "MemTotal:        1024 kB" & vbLf)
        Dim info As New SysInfoLibrary()
        Assert.Equal("Acme", info.Manufacturer)
        Assert.Equal("Box 1", info.Model)
        Assert.Equal(systemType, info.SystemType)
        Assert.Equal("1048576", info.TotalPhysicalMemory)
    End Sub

    ''' <summary>
    ''' The first four values are 1.5 times 1024 to the fourth, third, second and first power;
    ''' values below 1024, negatives included, stay in bytes with at most two decimals, and NaN
    ''' gives Nothing.
    ''' </summary>
    <Theory>
    <InlineData(1649267441664.0, "1.5 TB")>
    <InlineData(1610612736.0, "1.5 GB")>
    <InlineData(1572864.0, "1.5 MB")>
    <InlineData(1536.0, "1.5 KB")>
    <InlineData(1023.456, "1023.46 bytes")>
    <InlineData(-2048.0, "-2048 bytes")>
    <InlineData(Double.NaN, Nothing)>
    Public Sub ConvertFreeBytes(ByVal value As Double, ByVal text As String)
        Assert.Equal(text, SysInfoLibrary.ConvertFreeBytes(value))
    End Sub

    <Fact>
    Public Sub ExamplePrintsEveryFigureAndEachArgument()
        ' MemoryFiles plus an os-release file lets the output be checked by value for memory and
        ' the OS name.
        MakeRoot(MemoryFiles.Concat({"etc/os-release", "PRETTY_NAME=""Test OS 1""" & vbLf}).ToArray)
        Dim output As New StringWriter()
        Dim console As TextWriter = System.Console.Out
        System.Console.SetOut(output)
        Try
            example.Program.Main({"1536", "3221225472"})
        Finally
            System.Console.SetOut(console)
        End Try
        Dim lines() As String = output.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' 37 figure lines plus one per argument gives 39, and the arguments land at indexes 37 and
        ' 38.
        Assert.Equal(39, lines.Length)
        Assert.Contains("GetSysRam: 1 GB", lines)
        Assert.Contains("OsName: Test OS 1", lines)
        Assert.Contains("MonitorCount: 1", lines)
        Assert.Equal("ConvertFreeBytes(1536): 1.5 KB", lines(37))
        ' 3221225472 is 3 times 1024 cubed, so it prints as 3 GB.
        Assert.Equal("ConvertFreeBytes(3221225472): 3 GB", lines(38))
    End Sub

End Class
