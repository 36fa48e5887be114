' Stand-in for System.Management (WMI), which Mono leaves unimplemented. Only the members that
' HelpersBrileVia calls, for the WMI classes it names. Each instance holds the properties that this
' machine tells through /proc and /sys; a property that Linux does not have is absent, and reading
' it throws, as WMI does for an unknown property.
Imports System.IO
Imports System.Linq
Imports System.Net.NetworkInformation

Namespace System.Management

    Public Class PropertyData
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Friend Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class PropertyDataCollection
        Private ReadOnly _values As Dictionary(Of String, Object)

        Friend Sub New(values As Dictionary(Of String, Object))
            _values = values
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As PropertyData
            Get
                ' An unknown name throws KeyNotFoundException here, whereas WMI throws a
                ' ManagementException with the NotFound error code.
                If Not _values.ContainsKey(propertyName) Then Throw New KeyNotFoundException("Not found: " & propertyName)
                Return New PropertyData(propertyName, _values(propertyName))
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Implements IDisposable

        Public ReadOnly Property Properties As PropertyDataCollection

        Friend Sub New(values As Dictionary(Of String, Object))
            Properties = New PropertyDataCollection(New Dictionary(Of String, Object)(values, StringComparer.OrdinalIgnoreCase))
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return Properties(propertyName).Value
            End Get
        End Property

        ''' <summary>
        ''' Dispose releases nothing here, whereas the real ManagementObject releases the WMI object
        ''' behind it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The real ManagementObjectCollection can only be enumerated and offers Count and CopyTo,
    ''' while this one is a List, so it can also be indexed and changed.
    ''' </summary>
    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementClass
        Implements IDisposable

        Private ReadOnly _className As String

        ''' <summary>
        ''' The path is kept as a bare class name, so a namespace-qualified path such as
        ''' root\cimv2:Win32_Processor, which the real class accepts, falls through to the
        ''' ArgumentException in GetInstances.
        ''' </summary>
        Public Sub New(path As String)
            _className = path
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            Dim instances As New ManagementObjectCollection()
            Dim rows As IEnumerable(Of Dictionary(Of String, Object))
            Select Case _className.ToLowerInvariant()
                Case "win32_processor" : rows = Processors()
                Case "win32_diskdrive" : rows = Disks()
                Case "win32_networkadapterconfiguration" : rows = NetworkAdapters()
                Case "win32_motherboarddevice" : rows = Motherboards()
                ' An unknown class throws ArgumentException here, whereas WMI throws a
                ' ManagementException for an invalid class and serves any class it knows, not only
                ' these four.
                Case Else : Throw New ArgumentException("Invalid class " & _className)
            End Select
            For Each row As Dictionary(Of String, Object) In rows
                instances.Add(New ManagementObject(row))
            Next
            Return instances
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Shared Function ReadText(path As String) As String
            Return If(File.Exists(path), File.ReadAllText(path).Trim(), Nothing)
        End Function

        ''' <summary>The CPUID.1 EDX feature bits, in bit order, as /proc/cpuinfo names them.</summary>
        Private Shared ReadOnly EdxFlags As String() = {"fpu", "vme", "de", "pse", "tsc", "msr", "pae", "mce", "cx8", "apic", "", "sep", "mtrr", "pge", "mca", "cmov", "pat", "pse36", "pn", "clflush", "", "dts", "acpi", "mmx", "fxsr", "sse", "sse2", "ss", "ht", "tm", "ia64", "pbe"}

        Private Shared Iterator Function Processors() As IEnumerable(Of Dictionary(Of String, Object))
            ' One block of "key : value" lines per logical processor; WMI lists one instance per socket.
            Dim blocks As New List(Of Dictionary(Of String, String))
            Dim current As Dictionary(Of String, String) = Nothing
            For Each line As String In File.ReadAllLines("/proc/cpuinfo")
                Dim colon As Integer = line.IndexOf(":"c)
                If colon < 0 Then current = Nothing : Continue For
                If current Is Nothing Then current = New Dictionary(Of String, String) : blocks.Add(current)
                current(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            Next
            Dim get1 = Function(b As Dictionary(Of String, String), key As String) If(b.ContainsKey(key), b(key), Nothing)
            Dim sockets = blocks.Where(Function(b) b.ContainsKey("processor")).GroupBy(Function(b) If(get1(b, "physical id"), "0")).ToList()
            For index As Integer = 0 To sockets.Count - 1
                Dim b As Dictionary(Of String, String) = sockets(index).First()
                Dim p As New Dictionary(Of String, Object) From {
                    {"CreationClassName", "Win32_Processor"}, {"SystemCreationClassName", "Win32_ComputerSystem"},
                    {"DeviceID", "CPU" & index}, {"SystemName", Environment.MachineName}, {"Status", "OK"},
                    {"NumberOfLogicalProcessors", CUInt(sockets(index).Count())},
                    {"AddressWidth", CUShort(IntPtr.Size * 8)}, {"DataWidth", CUShort(IntPtr.Size * 8)}}
                Dim name As String = If(get1(b, "model name"), get1(b, "Processor"))
                If name IsNot Nothing Then p("Name") = name
                If get1(b, "vendor_id") IsNot Nothing Then p("Manufacturer") = b("vendor_id")
                If get1(b, "cpu cores") IsNot Nothing Then p("NumberOfCores") = CUInt(b("cpu cores"))
                If get1(b, "cpu MHz") IsNot Nothing Then p("CurrentClockSpeed") = CUInt(Math.Round(Double.Parse(b("cpu MHz"), Globalization.CultureInfo.InvariantCulture)))
                Dim maxFreq As String = ReadText("/sys/devices/system/cpu/cpu0/cpufreq/cpuinfo_max_freq")
                ' Every socket gets cpu0's cpufreq limit (kHz divided by 1000), so MaxClockSpeed
                ' is the same for all sockets and is absent where cpufreq is not exposed.
                If maxFreq IsNot Nothing Then p("MaxClockSpeed") = CUInt(CLng(maxFreq) \ 1000)
                If get1(b, "cpu family") IsNot Nothing Then
                    ' x86: ProcessorId is CPUID.1 EDX then EAX, in hex, as Windows builds it.
                    Dim family As Integer = CInt(b("cpu family")), model As Integer = CInt(b("model")), stepping As Integer = CInt(If(get1(b, "stepping"), "0"))
                    Dim eax As Integer = stepping Or ((model And &HF) << 4) Or ((Math.Min(family, 15) And &HF) << 8) Or (((model >> 4) And &HF) << 16) Or (Math.Max(family - 15, 0) << 20)
                    Dim flags As String() = If(get1(b, "flags"), "").Split(" "c)
                    Dim edx As Long = 0
                    For bit As Integer = 0 To EdxFlags.Length - 1
                        If EdxFlags(bit) <> "" AndAlso flags.Contains(EdxFlags(bit)) Then edx = edx Or (1L << bit)
                    Next
                    p("ProcessorId") = edx.ToString("X8") & eax.ToString("X8")
                    p("Family") = CUShort(family)
                    p("Level") = CUShort(family)
                    p("Stepping") = stepping.ToString()
                    p("Architecture") = CUShort(If(IntPtr.Size = 8, 9, 0))
                ElseIf get1(b, "CPU implementer") IsNot Nothing Then
                    ' Arm: ProcessorId carries the main ID register (MIDR) built from its fields.
                    Dim midr As Long = (Convert.ToInt64(b("CPU implementer"), 16) << 24) Or (Convert.ToInt64(b("CPU variant"), 16) << 20) Or (&HFL << 16) Or (Convert.ToInt64(b("CPU part"), 16) << 4) Or CLng(b("CPU revision"))
                    p("ProcessorId") = midr.ToString("X16")
                    p("Architecture") = CUShort(12)
                End If
                Yield p
            Next
        End Function

        Private Shared Iterator Function Disks() As IEnumerable(Of Dictionary(Of String, Object))
            Dim index As UInteger = 0
            For Each dir As String In Directory.GetDirectories("/sys/block").OrderBy(Function(d) d)
                Dim name As String = Path.GetFileName(dir)
                If name.StartsWith("loop") OrElse name.StartsWith("ram") OrElse name.StartsWith("zram") OrElse Not Directory.Exists(Path.Combine(dir, "device")) Then Continue For
                Dim sectorSize As UInteger = CUInt(If(ReadText(Path.Combine(dir, "queue", "hw_sector_size")), "512"))
                ' Size is the exact device size (the sysfs count of 512-byte sectors times 512),
                ' whereas WMI's Size is derived from the reported cylinder geometry and usually
                ' comes out a little smaller.
                Dim d As New Dictionary(Of String, Object) From {
                    {"CreationClassName", "Win32_DiskDrive"}, {"SystemCreationClassName", "Win32_ComputerSystem"}, {"SystemName", Environment.MachineName},
                    {"DeviceID", "/dev/" & name}, {"Name", "/dev/" & name}, {"Index", index}, {"BytesPerSector", sectorSize},
                    {"Size", CULng(ReadText(Path.Combine(dir, "size"))) * 512UL}, {"Status", "OK"},
                    {"Partitions", CUInt(Directory.GetDirectories(dir).Count(Function(s) File.Exists(Path.Combine(s, "partition"))))},
                    {"Signature", MbrSignature("/dev/" & name)}}
                Dim model As String = ReadText(Path.Combine(dir, "device", "model"))
                d("Caption") = If(model, name)
                If model IsNot Nothing Then d("Model") = model
                Dim vendor As String = ReadText(Path.Combine(dir, "device", "vendor"))
                If vendor IsNot Nothing Then d("Manufacturer") = vendor
                Dim serial As String = If(ReadText(Path.Combine(dir, "device", "serial")), ReadText(Path.Combine(dir, "serial")))
                If serial IsNot Nothing Then d("SerialNumber") = serial
                Dim firmware As String = ReadText(Path.Combine(dir, "device", "firmware_rev"))
                If firmware IsNot Nothing Then d("FirmwareRevision") = firmware
                index += 1UI
                Yield d
            Next
        End Function

        ''' <summary>The MBR disk signature (bytes 440-443); Nothing for a GPT or unreadable disk, as WMI gives.</summary>
        Private Shared Function MbrSignature(device As String) As Object
            Try
                Dim sector(511) As Byte
                Using fs As New FileStream(device, FileMode.Open, FileAccess.Read)
                    If fs.Read(sector, 0, 512) < 512 Then Return Nothing
                End Using
                If sector(510) <> &H55 OrElse sector(511) <> &HAA OrElse sector(450) = &HEE Then Return Nothing
                Return BitConverter.ToUInt32(sector, 440)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Shared Iterator Function NetworkAdapters() As IEnumerable(Of Dictionary(Of String, Object))
            Dim index As UInteger = 0
            For Each dir As String In Directory.GetDirectories("/sys/class/net").OrderBy(Function(d) d)
                Dim name As String = Path.GetFileName(dir)
                ' IPEnabled is true for any operstate other than down, "unknown" included, whereas
                ' WMI sets it from whether TCP/IP is bound to the adapter.
                Dim n As New Dictionary(Of String, Object) From {
                    {"Description", name}, {"SettingID", name}, {"Index", index},
                    {"InterfaceIndex", CUInt(ReadText(Path.Combine(dir, "ifindex")))}, {"MTU", CUInt(ReadText(Path.Combine(dir, "mtu")))},
                    {"IPEnabled", ReadText(Path.Combine(dir, "operstate")) <> "down"}}
                Dim mac As String = ReadText(Path.Combine(dir, "address"))
                If mac IsNot Nothing AndAlso mac <> "00:00:00:00:00:00" Then n("MACAddress") = mac.ToUpperInvariant()
                Dim nic As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces().FirstOrDefault(Function(x) x.Name = name)
                If nic IsNot Nothing Then
                    Dim addresses = nic.GetIPProperties().UnicastAddresses
                    ' IPAddress lists both IPv4 and IPv6 addresses whenever .NET finds an
                    ' interface with this name, regardless of IPEnabled, whereas WMI leaves it
                    ' null for an adapter without IP enabled.
                    n("IPAddress") = addresses.Select(Function(a) a.Address.ToString()).ToArray()
                End If
                index += 1UI
                Yield n
            Next
        End Function

        Private Shared Iterator Function Motherboards() As IEnumerable(Of Dictionary(Of String, Object))
            Dim m As New Dictionary(Of String, Object) From {
                {"CreationClassName", "Win32_MotherboardDevice"}, {"SystemCreationClassName", "Win32_ComputerSystem"},
                {"SystemName", Environment.MachineName}, {"Status", "OK"}}
            Dim board As String = ReadText("/sys/class/dmi/id/board_name")
            If board IsNot Nothing Then m("Name") = board
            Dim version As String = ReadText("/sys/class/dmi/id/board_version")
            If version IsNot Nothing Then m("RevisionNumber") = version
            Yield m
        End Function
    End Class
End Namespace
