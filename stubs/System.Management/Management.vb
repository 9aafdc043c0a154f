' Stand-in for WMI's System.Management, which Linux lacks: only the members SysInfoLibrary calls.
' It reads each WMI class's instances from this machine's own files under the folder named by the
' environment variable STUB_ROOT (unset: /). A missing file gives an empty string, a missing list
' no instance. Class and property names match whatever their case, as in WMI.

Public Class SelectQuery

    Friend ReadOnly ClassName As String

    Public Sub New(ByVal className As String)
        Me.ClassName = className
    End Sub

End Class

Public Class ManagementObject

    Private ReadOnly m_properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal ParamArray namesAndValues() As Object)
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            m_properties(CStr(namesAndValues(i))) = namesAndValues(i + 1)
        Next
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            Return m_properties(propertyName)
        End Get
    End Property

End Class

''' <summary>The instances that Get found. Here it holds nothing to release.</summary>
Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class ManagementObjectSearcher
    Implements IDisposable

    Private ReadOnly m_className As String

    Public Sub New(ByVal query As SelectQuery)
        m_className = query.ClassName
    End Sub

    ''' <summary>Takes a query of the form "SELECT * FROM class".</summary>
    Public Sub New(ByVal queryString As String)
        m_className = queryString.Substring(queryString.LastIndexOf(" "c) + 1)
    End Sub

    Public Function [Get]() As ManagementObjectCollection

        Dim root As String = Environment.GetEnvironmentVariable("STUB_ROOT")
        If String.IsNullOrEmpty(root) Then root = "/"
        Dim found As New ManagementObjectCollection

        Select Case m_className.ToUpperInvariant
            Case "WIN32_OPERATINGSYSTEM"
                found.Add(New ManagementObject("Name", Setting(ReadText(root, "etc/os-release"), "PRETTY_NAME=").Trim(""""c),
                    "Version", ReadText(root, "proc/sys/kernel/osrelease"),
                    "CSName", ReadText(root, "proc/sys/kernel/hostname"),
                    "WindowsDirectory", root))

            Case "WIN32_COMPUTERSYSTEM"
                Dim memTotal As String = Setting(ReadText(root, "proc/meminfo"), "MemTotal:").Replace("kB", "").Trim
                Dim systemType As String = ReadText(root, "proc/sys/kernel/arch")
                If systemType = "x86_64" Then systemType = "x64-based PC"
                If systemType = "aarch64" Then systemType = "ARM64-based PC"
                found.Add(New ManagementObject("Manufacturer", ReadText(root, "sys/class/dmi/id/sys_vendor"),
                    "Model", ReadText(root, "sys/class/dmi/id/product_name"),
                    "SystemType", systemType,
                    "TotalPhysicalMemory", If(memTotal = "", "", CStr(CULng(memTotal) * 1024UL))))

            Case "WIN32_SOUNDDEVICE"
                ' A card's first line reads " 0 [ID             ]: driver - name".
                For Each line As String In ReadText(root, "proc/asound/cards").Split(ControlChars.Lf)
                    If Regex.IsMatch(line, "^\s*\d+ \[") Then
                        found.Add(New ManagementObject("Name", line.Substring(line.IndexOf(" - ") + 3)))
                    End If
                Next

            Case "WIN32_VIDEOCONTROLLER"
                Dim graphics As String = Path.Combine(root, "sys/class/graphics")
                If Directory.Exists(graphics) Then
                    For Each device As String In Directory.GetDirectories(graphics).
                            Where(Function(d) Regex.IsMatch(Path.GetFileName(d), "^fb\d+$")).
                            OrderBy(Function(d) CInt(Path.GetFileName(d).Substring(2)))
                        found.Add(New ManagementObject("Name", ReadText(device, "name")))
                    Next
                End If

            Case "WIN32_KEYBOARD"
                ' Blocks of "X: ..." lines, one per device; N: comes before H: in each.
                Dim name As String = ""
                For Each line As String In ReadText(root, "proc/bus/input/devices").Split(ControlChars.Lf)
                    If line.StartsWith("N: Name=") Then name = line.Substring(8).Trim(""""c)
                    If line.StartsWith("H: Handlers=") AndAlso
                            line.Substring(12).Split(" "c).Contains("kbd") Then
                        found.Add(New ManagementObject("Name", name))
                    End If
                Next
        End Select

        Return found

    End Function

    ''' <summary>Here the searcher holds nothing to release.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>A file's text without its trailing line end, or an empty string where it is missing.</summary>
    Private Shared Function ReadText(ByVal root As String, ByVal relativePath As String) As String
        Dim file As String = Path.Combine(root, relativePath)
        If Not IO.File.Exists(file) Then Return ""
        Return IO.File.ReadAllText(file).TrimEnd(ControlChars.Cr, ControlChars.Lf)
    End Function

    ''' <summary>What follows key on the first line that starts with it, or an empty string.</summary>
    Private Shared Function Setting(ByVal text As String, ByVal key As String) As String
        For Each line As String In text.Split(ControlChars.Lf)
            If line.StartsWith(key) Then Return line.Substring(key.Length).Trim
        Next
        Return ""
    End Function

End Class
