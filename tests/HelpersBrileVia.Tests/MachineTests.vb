Imports System.Configuration.Install
Imports System.IO

Public Class MachineTests
    <Fact>
    Public Sub J58_HardwareInfo_Through_Wmi_StandIn()
        ' List writes one "index: property: value" entry per property and ends each entry with the
        ' separator it is given, so the "<br>" form can be matched with a start anchor and literal
        ' separators.
        Dim cpu As String = HardwareInfo.Processors.List("<br>")
        Assert.Matches("^0: AddressWidth: (32|64)<br>", cpu)
        Assert.Contains("0: NumberOfLogicalProcessors: ", cpu)
        Assert.Contains("0: SystemName: " & Environment.MachineName & "<br>", cpu)
        ' The CPU id is expected to be exactly 16 upper-case hex digits, with nothing before or
        ' after them.
        Assert.Matches("^[0-9A-F]{16}$", HardwareInfo.Processors.GetFirtCpuId())

        Dim disks As String = HardwareInfo.DiskDrive.List(vbLf)
        Dim netLines As String() = HardwareInfo.NetworkAdapters.List(vbLf).Split(ChrW(10))
        Assert.Contains(netLines, Function(l) l.StartsWith("0: Description: "))
        Assert.Contains(netLines, Function(l) l.Contains(": MTU: "))
        Assert.Contains("0: SystemName: " & Environment.MachineName & vbLf, HardwareInfo.Motherboard.List(vbLf))
        ' The expected disk id comes from the listing itself: the number on the first drive's
        ' Signature line, or 0 when no such line exists. Get_HDD_ID must therefore agree with List
        ' whether or not a signature is reported.
        Dim signature As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(disks, "^0: Signature: (\d+)$", Text.RegularExpressions.RegexOptions.Multiline)
        Assert.Equal(If(signature.Success, CUInt(signature.Groups(1).Value), 0UI), HardwareInfo.DiskDrive.Get_HDD_ID())

        ' Common's CPU helpers must agree with HardwareInfo: GetCPUID holds exactly one id, and
        ' GetCPUInfo carries the same id inside its bold ProcessorId entry.
        Assert.Equal(HardwareInfo.Processors.GetFirtCpuId(), Common.GetCPUID().Cast(Of String).Single())
        Dim info As ArrayList = Common.GetCPUInfo()
        Assert.Contains("ProcessorId: <b>" & HardwareInfo.Processors.GetFirtCpuId() & "</b>", info.Cast(Of String))
        Assert.Contains(info.Cast(Of String), Function(l) l.StartsWith("Name: <b>"))
        ' AddressWidth must equal the running process's pointer width in bits; for example, an
        ' 8-byte IntPtr gives 64.
        Assert.Contains("AddressWidth: <b>" & IntPtr.Size * 8 & "</b>", info.Cast(Of String))
    End Sub

    <Fact>
    Public Sub J59_Setup_Helpers()
        ' Logging is switched on and pointed at a fresh temp file before the lookup, because the
        ' message about the missing parameter is read back from that file.
        Dim log As String = Path.GetTempFileName()
        WebSetup.Init.WriteLogs = True
        WebSetup.Init.LogFilePath = log
        ' Mono's InstallContext keeps a leading "/" in the name and lowercases the argument, so the
        ' parameter comes without the slash and in lowercase.
        Dim context As New InstallContext(Nothing, {"targetvdir=shop"})
        Assert.Equal("shop", WebSetup.SetupInstaller.GetContextParamValue(context, "targetvdir"))
        Assert.Null(WebSetup.SetupInstaller.GetContextParamValue(context, "apppool"))
        ' A missing parameter returns Nothing and logs one tab-separated line: a timestamp, the
        ' method name, two empty fields, then the quoted name with "not specified".
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\tGetContextParamValue\t\t\t""apppool"" not specified", File.ReadAllText(log))
        WebSetup.Init.WriteLogs = False
        ' With WriteLogs off, WriteLine must leave the log file untouched.
        WebSetup.Log.WriteLine("ignored", "when logs are off")
        Assert.DoesNotContain("ignored", File.ReadAllText(log))

        ' A metabase path with the /LM/ prefix loses that prefix. A bare site number is used as it
        ' stands, so "2" gives a path with no W3SVC segment.
        Assert.Equal("IIS://localhost/W3SVC/1/Root/shop", WebSetup.SetupInstaller.GetMetabasePathVDir("/LM/W3SVC/1", "shop"))
        Assert.Equal("IIS://localhost/2/Root/x", WebSetup.SetupInstaller.GetMetabasePathVDir("2", "x"))

        Dim desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        ' The desktop folder may be missing on a bare test machine, so it is created before the
        ' shortcut is written there.
        Directory.CreateDirectory(desktop)
        Dim shortcut As String = Path.Combine(desktop, "hbv-test.url")
        WebSetup.SetupInstaller.CreateWebAppShortcut("hbv-test.url", "shop")
        ' The .url file must hold exactly the section header and one URL line for the vdir, joined
        ' by CRLF and with no trailing newline.
        Assert.Equal("[InternetShortcut]" & vbCrLf & "URL=http://localhost/shop/", File.ReadAllText(shortcut))
        WebSetup.SetupInstaller.RemoveWebAppShortcut("hbv-test.url")
        Assert.False(File.Exists(shortcut))
    End Sub
End Class
