' Reads Windows hardware details through WMI using System.Management. The shared List method maps
' a ManagmentClassName value to a private enum whose member names are the WMI property names to
' read. It then enumerates every instance of that WMI class and writes one "index: property:
' value" line per readable property. The nested DiskDrive, Motherboard, NetworkAdapters and
' Processors classes call List with a fixed class. Their single-value helpers return a property
' from the first instance WMI enumerates, or a fixed fallback when there are none.
Imports System.Management
Imports System.Text

Public Class HardwareInfo

    '*****************************************
    '***  get Hard Disk Serial Number      ***
    '*****************************************
    '= Computer System Hardware ClassesClass	Description
    '
    'Win32_1394ControllerDescription of a 1394 Controller (Firewire).
    'Win32_USBControllerDescription of a USB Controller.
    'Win32_DiskDriveDescription of a physical disk drive as seen by a computer running under Windows.
    'Win32_PhysicalMediaDescription of the actual Physical Media found within the system.
    'Win32_LogicalDiskDescription of the disk partition as it is identified to a Windows computer.
    'Win32_DiskPartitionDescription of the partition as it is identified to a Windows 32 operating system.
    'Win32_BaseBoardDescription of the baseboard (or motherboard) of a PC.
    'Win32_VideoControllerDescription of a controller for some type of video mode.
    'Win32_SerialPortDescription of a serial port device (as opposed to a serial port controller). 

    '- Win32_Process:	
    'http://msdn.microsoft.com/en-us/library/aa394372(VS.85).aspx

    '- Win32 Classes:
    'http://www.microsoft.com/technet/scriptcenter/guide/sas_wmi_ldzi.mspx?mfr=true

    Public Shared Function List(ByVal lineBreak As String, ByVal className As ManagmentClassName) As String

        Dim sb As New StringBuilder
        Dim enumPropType As Type = Nothing
        ' Each ManagmentClassName value is mapped here. Disk drives and physical media share
        ' Properties_DiskDrive, so names that Win32_PhysicalMedia lacks fail and are skipped by
        ' the Try below.
        Select Case className
            Case ManagmentClassName.Win32_DiskDrive, ManagmentClassName.Win32_PhysicalMedia
                enumPropType = GetType(Properties_DiskDrive)
            Case ManagmentClassName.Win32_NetworkAdapterConfiguration
                enumPropType = GetType(Properties_NetworkAdapter)
            Case ManagmentClassName.Win32_MotherboardDevice
                enumPropType = GetType(Properties_Motherboard)
            Case ManagmentClassName.Win32_Processor
                enumPropType = GetType(Properties_Processor)
        End Select

        ' The enum member's name is passed verbatim as the WMI class name.
        Dim mc As New ManagementClass(System.Enum.GetName(GetType(ManagmentClassName), className))
        ' The counter starts at -1 so the first instance is numbered 0.
        Dim i As Integer = -1
        For Each mo As ManagementObject In mc.GetInstances
            i = i + 1

            For Each e As String In System.Enum.GetNames(enumPropType)
                Try
                    ' Example line: "0: Caption: <value><lineBreak>". An unknown property name
                    ' throws, and that property is silently skipped, which lets one property list
                    ' serve both disk drives and physical media.
                    sb.AppendFormat("{0}: {1}: {2}{3}", New String() {i, mo.Properties(e).Name, mo.Properties(e).Value, lineBreak})
                Catch ex As Exception
                End Try
            Next
        Next
        mc.Dispose()

        Return sb.ToString
    End Function

''' <summary>
''' Member names must match WMI class names exactly, because List passes them through Enum.GetName.
''' </summary>
Public Enum ManagmentClassName
    Win32_DiskDrive
    Win32_NetworkAdapterConfiguration
    Win32_MotherboardDevice
    Win32_Processor
    Win32_PhysicalMedia
End Enum

''' <summary>
''' Member names must match WMI property names exactly, and their order sets the order of the output
''' lines. This also holds for the three property enums below.
''' </summary>
Private Enum Properties_Motherboard
    Availability
    Caption
    ConfigManagerErrorCode
    ConfigManagerUserConfig
    CreationClassName
    Description
    DeviceID
    ErrorCleared
    ErrorDescription
    InstallDate
    LastErrorCode
    Name
    PNPDeviceID
    PowerManagementCapabilities
    PowerManagementSupported
    PrimaryBusType
    RevisionNumber
    SecondaryBusType
    Status
    StatusInfo
    SystemCreationClassName
    SystemName
End Enum
Private Enum Properties_Processor
    AddressWidth
    Architecture
    Availability
    Caption
    ConfigManagerErrorCode
    ConfigManagerUserConfig
    CpuStatus
    CreationClassName
    CurrentClockSpeed
    CurrentVoltage
    DataWidth
    Description
    DeviceID
    ErrorCleared
    ErrorDescription
    ExtClock
    Family
    InstallDate
    L2CacheSize
    L2CacheSpeed
    L3CacheSize
    L3CacheSpeed
    LastErrorCode
    Level
    LoadPercentage
    Manufacturer
    MaxClockSpeed
    Name
    NumberOfCores
    NumberOfLogicalProcessors
    OtherFamilyDescription
    PNPDeviceID
    PowerManagementCapabilities
    PowerManagementSupported
    ProcessorId
    ProcessorType
    Revision
    Role
    SocketDesignation
    Status
    StatusInfo
    Stepping
    SystemCreationClassName
    SystemName
    UniqueId
    UpgradeMethod
    Version
    VoltageCaps
End Enum

Private Enum Properties_NetworkAdapter
    ArpAlwaysSourceRoute
    ArpUseEtherSNAP
    Caption
    DatabasePath
    DeadGWDetectEnabled
    DefaultIPGateway
    DefaultTOS
    DefaultTTL
    Description
    DHCPEnabled
    DHCPLeaseExpires
    DHCPLeaseObtained
    DHCPServer
    DNSDomain
    DNSDomainSuffixSearchOrder
    DNSEnabledForWINSResolution
    DNSHostName
    DNSServerSearchOrder
    DomainDNSRegistrationEnabled
    ForwardBufferMemory
    FullDNSRegistrationEnabled
    GatewayCostMetric
    IGMPLevel
    Index
    InterfaceIndex
    IPAddress
    IPConnectionMetric
    IPEnabled
    IPFilterSecurityEnabled
    IPPortSecurityEnabled
    IPSecPermitIPProtocols
    IPSecPermitTCPPorts
    IPSecPermitUDPPorts
    IPSubnet
    IPUseZeroBroadcast
    IPXAddress
    IPXEnabled
    IPXFrameType
    IPXMediaType
    IPXNetworkNumber
    IPXVirtualNetNumber
    KeepAliveInterval
    KeepAliveTime
    MACAddress
    MTU
    NumForwardPackets
    PMTUBHDetectEnabled
    PMTUDiscoveryEnabled
    ServiceName
    SettingID
    TcpipNetbiosOptions
    TcpMaxConnectRetransmissions
    TcpMaxDataRetransmissions
    TcpNumConnections
    TcpUseRFC1122UrgentPointer
    TcpWindowSize
    WINSEnableLMHostsLookup
    WINSHostLookupFile
    WINSPrimaryServer
    WINSScopeID
    WINSSecondaryServer
End Enum

Private Enum Properties_DiskDrive
    Availability
    BytesPerSector
    Capabilities
    CapabilityDescriptions
    Caption
    CompressionMethod
    ConfigManagerErrorCode
    ConfigManagerUserConfig
    CreationClassName
    DefaultBlockSize
    Description
    DeviceID
    ErrorCleared
    ErrorDescription
    ErrorMethodology
    FirmwareRevision
    Index
    InstallDate
    InterfaceType
    LastErrorCode
    Manufacturer
    MaxBlockSize
    MaxMediaSize
    MediaLoaded
    MediaType
    MinBlockSize
    Model
    Name
    NeedsCleaning
    NumberOfMediaSupported
    Partitions
    PNPDeviceID
    PowerManagementCapabilities
    PowerManagementSupported
    SCSIBus
    SCSILogicalUnit
    SCSIPort
    SCSITargetId
    SectorsPerTrack
    SerialNumber
    Signature
    Size
    Status
    StatusInfo
    SystemCreationClassName
    SystemName
    TotalCylinders
    TotalHeads
    TotalSectors
    TotalTracks
    TracksPerCylinder
End Enum

    Public Class DiskDrive

        ''' <summary>
        ''' Returns the text from HardwareInfo.List as an Object, since no return type is declared.
        ''' </summary>
        Public Shared Function List(ByVal lineBreak As String)
            Return HardwareInfo.List(lineBreak, ManagmentClassName.Win32_DiskDrive)
        End Function

        ''' <summary>
        ''' The value is the Signature of the first Win32_DiskDrive instance enumerated, or 0 when
        ''' there is none.
        ''' </summary>
        Public Shared Function Get_HDD_ID(Optional ByVal volumeLetter As Char = "c"c) As UInt32
            Return HelpersBrileVia.HardwareInfo.DiskDrive.GetFirtDiskDriveSignature()
        End Function
        ''' <summary>
        ''' Scans every Win32_LogicalDisk and matches the Name, compared case-insensitively, against
        ''' the letter plus a colon, e.g. "c:". Returns 0 when no disk matches.
        ''' </summary>
        Private Shared Function GetVolumeSerialNumber(ByVal volumeLetter As Char) As UInt32

            Dim mc As New ManagementClass("Win32_LogicalDisk")

            For Each mo As ManagementObject In mc.GetInstances
                Try
                    If Convert.ToString(mo("Name")).ToLower = String.Format("{0}:", volumeLetter.ToString.ToLower) Then
                        ' VolumeSerialNumber is a hex string, so "&H" makes CUInt parse it as hex;
                        ' "1A2B3C4D" yields 439041101. Conversion errors are caught and the scan
                        ' moves on to the next disk.
                        Return CUInt("&H" & mo("VolumeSerialNumber"))
                    End If
                Catch ex As Exception
                End Try
            Next

            Return 0

        End Function

        ''' <summary>
        ''' The loop returns on the first instance, so only the first disk drive WMI enumerates is
        ''' read. 0 is returned when there are none.
        ''' </summary>
        Private Shared Function GetFirtDiskDriveSignature() As UInt32
            Dim ManagmentClassName = System.Enum.GetName(GetType(HardwareInfo.ManagmentClassName), HardwareInfo.ManagmentClassName.Win32_DiskDrive)
            Dim Prop = System.Enum.GetName(GetType(Properties_DiskDrive), Properties_DiskDrive.Signature)

            Dim mc As New ManagementClass(ManagmentClassName)
            For Each mo As ManagementObject In mc.GetInstances
                Return CUInt(mo.Properties(Prop).Value)
            Next

            Return 0
        End Function

        ''' <summary>
        ''' The property name is taken from the disk-drive enum, which yields the string
        ''' "SerialNumber", and is read from Win32_PhysicalMedia. "unknown" is returned when no
        ''' instance exists.
        ''' </summary>
        Private Shared Function GetPhysicalMediaSerialNumber() As String
            Dim ManagmentClassName = System.Enum.GetName(GetType(HardwareInfo.ManagmentClassName), HardwareInfo.ManagmentClassName.Win32_PhysicalMedia)
            Dim Prop = System.Enum.GetName(GetType(HardwareInfo.Properties_DiskDrive), HardwareInfo.Properties_DiskDrive.SerialNumber)

            Dim mc As New ManagementClass(ManagmentClassName)
            For Each mo As ManagementObject In mc.GetInstances
                Return mo.Properties(Prop).Value
            Next

            Return "unknown"
        End Function

    End Class

    Public Class Motherboard

        ''' <summary>
        ''' Lists Win32_MotherboardDevice instances using the Properties_Motherboard names.
        ''' </summary>
        Public Shared Function List(ByVal lineBreak As String)
            Return HelpersBrileVia.HardwareInfo.List(lineBreak, ManagmentClassName.Win32_MotherboardDevice)
        End Function

    End Class

    Public Class NetworkAdapters

        ''' <summary>
        ''' Lists Win32_NetworkAdapterConfiguration instances, one per adapter configuration, using
        ''' the Properties_NetworkAdapter names.
        ''' </summary>
        Public Shared Function List(ByVal lineBreak As String)
            Return HelpersBrileVia.HardwareInfo.List(lineBreak, ManagmentClassName.Win32_NetworkAdapterConfiguration)
        End Function

    End Class

    Public Class Processors

        Public Shared Function List(ByVal lineBreak As String)
            Return HardwareInfo.List(lineBreak, ManagmentClassName.Win32_Processor)
        End Function

        ''' <summary>
        ''' Reads ProcessorId from the first processor enumerated, so on multi-socket machines later
        ''' processors are ignored. The fixed string is returned when no processor instance exists.
        ''' </summary>
        Public Shared Function GetFirtCpuId() As String
            Dim ManagmentClassName = System.Enum.GetName(GetType(HardwareInfo.ManagmentClassName), HardwareInfo.ManagmentClassName.Win32_Processor)
            Dim Prop = System.Enum.GetName(GetType(Properties_Processor), Properties_Processor.ProcessorId)

            Dim mc As New ManagementClass(ManagmentClassName)
            For Each mo As ManagementObject In mc.GetInstances
                Return mo.Properties(Prop).Value
            Next

            Return "0000000000000000"
        End Function

    End Class

End Class
