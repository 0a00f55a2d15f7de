' Holds program-wide state and helpers used by the rest of the code. This includes discovery and
' device-list globals, message text, model and id tables, and a fixed catalog of
' signal-conditioning modules. GetDeviceIDList and SaveDeviceIDList read and write a
' comma-separated device list whose first line is a revision. The catch blocks of most helpers
' report through SaveToLogFile, which appends only while createLogFileFlag is set and switches
' itself off past a size limit. The SendCommandEcho overloads send an ASCII command and poll until
' its echo and enough reply characters arrive or the timeout passes. SameSubnet, both GetSubnet
' overloads and GetBroadcastIP do dotted-quad mask arithmetic, and GetSubnet calls SameSubnet to
' pick the local address that shares a network with the target.
Imports WindowsApplication1.Pribero
Imports System.Threading
Imports LibUsbDotNet.LibUsb
Imports System.Runtime.InteropServices
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Devices
Imports System.Management
Imports System.Text
Imports Microsoft.Win32.SafeHandles
Imports System.ServiceProcess
Imports System.IO
Imports System.Net

Module Module1
    Public Const HM_VERSION = "1.32.30"
    ''' <summary>
    ''' These values match the Win32 WM_DEVICECHANGE message and its arrival and removal-complete
    ''' event codes, so they must stay equal to the platform's numbers.
    ''' </summary>
    Public Const WM_DEVICECHANGE As Integer = &H219        ' device change event  
    Public Const DBT_DEVICEARRIVAL As Integer = &H8000     ' system detected a new device        
    Public Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004

#Region "Discovery Constants"
    ' Item indices 
    Public Const UDP_REPLY_IP As Integer = 0
    ''' <summary>
    ''' The reply indices run from 0 to 14 without gaps, so changing one shifts which reply field a
    ''' lookup by that constant reads.
    ''' </summary>
    Public Const UDP_REPLY_MAC As Integer = 1
    Public Const UDP_REPLY_REV As Integer = 2
    Public Const UDP_REPLY_MODEL As Integer = 3
    Public Const UDP_REPLY_STATUS As Integer = 4
    Public Const UDP_REPLY_CONFIG As Integer = 5
    Public Const UDP_REPLY_DESCRIPTION_LENGTH As Integer = 6
    Public Const UDP_REPLY_DESCRIPTION As Integer = 7
    Public Const UDP_REPLY_SERIAL_NUMBER As Integer = 8
    Public Const UDP_REPLY_KEY As Integer = 9
    Public Const UDP_REPLY_GROUP_INDEX As Integer = 10
    Public Const UDP_REPLY_MASTER_FLAG As Integer = 11
    Public Const UDP_REPLY_THUMB_RECORDING As Integer = 12
    Public Const UDP_REPLY_TRIGGER_COUNT As Integer = 13
    Public Const UDP_REPLY_SPACE_REMAINING As Integer = 14
#End Region

    Public Const DEBUG_SHOW_DISCOVERY As Integer = 0
    Public Const MAX_ASCII_SAMPLE_RATE = 1000
    ' Stuff from WinUser.h (Vista SDK)
    Public Const DEVICE_NOTIFY_WINDOW_HANDLE As Integer = 0
    ''' <summary>
    ''' DEVICE_NOTIFY_* and DBT_DEVTYP_DEVICEINTERFACE carry the Win32 values used when registering
    ''' for device notifications. DBT_DEVTYP_DEVICEINTERFACE marks a record laid out like
    ''' DEV_BROADCAST_DEVICEINTERFACE at the end of the module.
    ''' </summary>
    Public Const DEVICE_NOTIFY_SERVICE_HANDLE As Integer = 1
    Public Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5

    ''' <summary>
    ''' Asks for notifications from every interface class rather than only the one named by
    ''' dbcc_classguid; Win32 lets it be combined with the handle-type flags above.
    ''' </summary>
    Public Const DEVICE_NOTIFY_ALL_INTERFACE_CLASSES As Integer = 4

    ''' <summary>
    ''' Quick start filename appends the current _appPath to this.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const QUICK_START_FILENAME As String = "Multimedia Fast Start Guide to WelroVan Software.pdf"
    Public Const SESSION_XML_VERSION = "1.00"

    Public Const HELP_FILENAME As String = "https://help.vendor.example/helpfiles/WelrovanDashboard.html"


    ''' <summary>
    ''' myDevice and myTrigger hold the current device and trigger for the rest of the program;
    ''' neither is assigned anywhere in this module.
    ''' </summary>
    Public myDevice As IDevice
    Public myTrigger As Trigger.ITrigger
    ''' <summary>
    ''' SaveToLogFile does not use this writer, because it opens its own writer on every call, and
    ''' inside that function its string parameter named logFile hides this field.
    ''' </summary>
    Public logFile As System.IO.StreamWriter
    ''' <summary>
    ''' A size in bytes, compared with FileInfo.Length after each write in SaveToLogFile. The write
    ''' that first goes past it still lands, and only after that is logging stopped.
    ''' </summary>
    Const MAX_LOGFILE_LENGTH As Integer = 100000
    ''' <summary>
    ''' Keyed by DeviceID, which is the form GetDeviceIDList returns and SaveDeviceIDList takes.
    ''' </summary>
    Public myDeviceIDList As Dictionary(Of String, DeviceIDListItem)

    ''' <summary>
    ''' Contains information on incoming header info from the dashboard.
    ''' </summary>
    ''' <remarks></remarks>
    Public myHeader As New WHCHeader

    Private descriptionLength As Integer = 0
    Private descriptionOffset As Integer = 0

    Public myScanCount As Int64 = 0

    ''' <summary>
    ''' Holds any 8b modules attached to this device in simulation mode.
    ''' </summary>
    ''' <remarks></remarks>
    Public my8BModuleList As New List(Of Channels.IChannel)
    ''' <summary>
    ''' GetModuleList fills this with the Number of each catalog entry in catalog order, and nothing
    ''' in this module ever clears it.
    ''' </summary>
    Public my8BModuleIndexList As New List(Of Integer)
    ''' <summary>
    ''' 0 = OFF, 1=Rules Debug, 2=Discovery Debug 3=More...
    ''' </summary>
    ''' <remarks></remarks>
    Public debugLevel As Integer = 0
    ''' <summary>
    ''' Off by default, so SaveToLogFile writes nothing until some code sets it. SaveToLogFile
    ''' clears it again after an error or when the file grows past MAX_LOGFILE_LENGTH.
    ''' </summary>
    Public createLogFileFlag As Boolean = False
    ''' <summary>
    ''' Both GetSubnet overloads write their address and mask line only when this is 0, so the
    ''' default of 1 keeps those lines out of the log.
    ''' </summary>
    Public logFileDiscoverCount As Integer = 1
    ''' <summary>
    ''' A relative name, so the log file is created in the process's current directory.
    ''' </summary>
    Public logFileName As String = "Dashboard.log"
    ''' <summary>
    ''' Shared scratch text: helpers fill it just before calling SaveToLogFile. Any other write to
    ''' it between those two steps changes what gets logged.
    ''' </summary>
    Public logText As String = ""
    Public bSkipCDCDetect As Boolean = False
    Public bUtcFlag As Boolean = False
    Public bShowUTC As Boolean = False
    Public localTimeOffset As Integer = 0
    Public tzOffset As Integer = 0
    Public sendCommandEnabled As Boolean = False

#Region "TemperatureRanges"


    ''' <summary>
    ''' Eight low and high pairs in a fixed order, and the fifth and sixth pairs are identical. List
    ''' position is the only key, so inserting or reordering entries changes which bounds each
    ''' position yields.
    ''' </summary>
    Public THERMOCOUPLE_RANGES As New List(Of Range(Of Double))({New Range(Of Double)(250, 1820), New Range(Of Double)(-200, 1000),
                                                                  New Range(Of Double)(-210, 1200), New Range(Of Double)(-200, 1372),
                                                                  New Range(Of Double)(-50, 1768), New Range(Of Double)(-50, 1768),
                                                                  New Range(Of Double)(-200, 400), New Range(Of Double)(-200, 1300)})

#End Region

    Public ftdiDevices As New List(Of FTDIDevice)



    Public WelrovanProcesses As New Dictionary(Of String, Integer)


    Public ComportList As New Dictionary(Of String, String)

    ''' <summary>
    ''' Contains a list of all USB->Ethernet adapter-based devices.
    ''' </summary>
    ''' <remarks></remarks>
    Public xportList As New List(Of IDevice)

    ''' <summary>
    ''' A relative path read by GetDeviceIDList and recreated by SaveDeviceIDList, so both resolve
    ''' it against the current directory.
    ''' </summary>
    Public DeviceIDListFilename As String = "SerialNumberList.txt"
    ''' <summary>
    ''' Replaced by the first line of the file when GetDeviceIDList reads a non-empty one.
    ''' SaveDeviceIDList always writes "1" as that line rather than this field.
    ''' </summary>
    Public DeviceIDListRevision As String = "1"
    Public bDiscoverDevicesButton As Boolean = False

#Region "Language Constants"
    ''' <summary>
    ''' Chr(&amp;H99) here and Chr(153) two lines down are the same code, 153. Chr maps it through
    ''' the current ANSI code page, so the character shown depends on that page.
    ''' </summary>
    Friend CHK_ENABLE_CHANNELSTRETCH_TEXT As String = "Enable ChannelStretch" & Chr(&H99)
    Friend CHANNELSTRETCH_LIST_GROUP_HEADER As String = "ChannelStretch" & Chr(&H99) & " Group"
    Friend NON_CHANNELSTRETCH_LIST_GROUP_HEADER As String = "Non-ChannelStretch" & Chr(153) & " Devices"
    Friend MESSAGE_DEVICE_STANDALONE_NOT_SUPPORTED As String = "This device does not support stand-alone operation"
    Friend MESSAGE_DEVICE_STANDALONE_KEY_INVALID As String = "Stand-alone operation using multiple channels has not been enabled on this device. Please purchase and apply an unlock code to fully enable this feature. You can record a single channel without the unlock code. Would you like to enter the code now?"
    Friend MESSAGE_DEVICE_STANDALONE_KEY_SUCCESS As String = "Unlock code entered successfully."
    Friend STAND_ALONE_KEY_LEVEL As String = "1"
    Friend STAND_ALONE_KEY As String = "1"
    Friend MESSAGE_CONFIRM_DELETE_FILE As String = "Are you sure you want to delete this file?"

    Friend MESSAGE_COMMPORT_OUT_OF_RANGE As String = "Commport out of range.  Please change the commport of your device to an unused port between COM1 and COM32."

    ''' <summary>
    ''' The placeholder [use sample interval] appears twice, so a substitution has to replace every
    ''' occurrence, not only the first.
    ''' </summary>
    Friend MISMATCH_SAMPLE_RATE As String = "The sample interval specified is not possible. WelroVan dashboard has set your sample interval to [use sample interval]. Click the Cancel button to go back and change your sample interval or click OK to keep the interval at [use sample interval]."
#End Region

    ''' <summary>
    ''' Parsed when the module is first initialized, so the text must stay a valid GUID or the
    ''' module's type initializer fails on first use.
    ''' </summary>
    Public GUID_CDC_ARRIVAL As New Guid("4d36e978-e325-11ce-bfc1-08002be10318")

    ''' <summary>
    ''' There are 21 model names here and 16 numbers in SUPPORTED_PIDS, so position n in one list
    ''' says nothing about position n in the other.
    ''' </summary>
    Public SUPPORTED_DEVICES As New List(Of String)({"DI-2008", "DI-2009", "DI-2104", "DI-2108", "DI-2108P", "DI-4008", "DI-4108", "DI-4208", "DI-4718", "DI-4730", "DI-5108",
                                           "DI-1100", "DI-1110", "DI-1120", "DI-245", "DI-710", "DI-4785", "DI-4718BX", "DI-188", "DI-2160", "DI-1210"})

    Public SUPPORTED_PIDS As New List(Of Integer)({8200, 8452, 8456, 8457, 16392, 16648, 16904, 18200, 18224, 20744, 4352, 4368, 4384, 581, 392, 4624})
    Public EVENT_CHANNEL_MODES As New List(Of String)({"0", "1", "2", "3", "STATE", "EVENT", "COUNT", "AC CNT"})


#Region "Zip file contents definitions"
    ''' <summary>
    ''' Eight folder names. The two executable names below are single strings, and modelFolders
    ''' starts empty.
    ''' </summary>
    Public SUPPORTED_DEVICES_FOLDERS As New List(Of String)({"2008", "4x08", "2108", "1100", "2108p", "1110", "1120", "newsk710"})
    Public BEGINNER_MODE_EXECUTABLE As String = "LITE316ANT.EXE"
    Public EXPERT_MODE_EXECUTABLE As String = "DI316ANT.EXE"
    Public modelFolders As New List(Of String)

#End Region

    ''' <summary>
    ''' Managed shape of the native GetAttachCount export: no arguments and a 32-bit integer result.
    ''' Without an UnmanagedFunctionPointer attribute, GetDelegateForFunctionPointer assumes the
    ''' platform default calling convention, so the export must use that convention.
    ''' </summary>
    Private Delegate Function myGetAttachCount() As Integer

#Region "Discovery Variables"
    Public bExpertMode As Boolean = False
    Public myDiscovery As New Connections.Discovery
    Public myDevices As New Dictionary(Of String, IDevice)
    ''' <summary>
    ''' Transport switches: bDiscoverFTDI, bDiscoverLibUSB and bDiscoverTivaEthernet start on, and
    ''' bDiscoverCDC, bDiscoverArduino, bDiscoverRabbit and bDiscoverXPort start off.
    ''' </summary>
    Friend bDiscoverFTDI As Boolean = True
    Friend bDiscoverCDC As Boolean = False
    Friend bDiscoverArduino As Boolean = False
    Friend bDiscoverLibUSB As Boolean = True
    Friend bDiscoverRabbit As Boolean = False
    Friend bDiscoverTivaEthernet As Boolean = True
    Friend bDiscoverXPort As Boolean = False
    Public inTimer As Integer = 0
    Public bStartRecordEnabled As Boolean = False
    Public bLiveViewerEnabled As Boolean = False

    ''' <summary>
    ''' Builds a fresh catalog of 117 module objects, one per part number, each taking the next
    ''' channel index from 0, so an entry's channel equals its list position. Module numbers follow
    ''' a visible pattern of a group in the hundreds plus the dash suffix. For example, DI-8B31-12
    ''' is 112 and DI-8B43-15 is 1115, with the 8B30 group at 1 to 6 and the custom entry at 2000.
    ''' </summary>
    Public Function GetModuleList() As List(Of Channels.IChannel)
        Dim listA As New List(Of Channels.IChannel)

        ' Incremented after every construction, so the first module gets 0 and the custom entry,
        ' added last as the 117th, gets 116.
        Dim channel As Int32 = 0

        ' Amplifiers List Table
        ' Description Low Range High Range Display Units Low Channel Limit High Channel Limit
        Dim module8B30A As New Amplifiers.Module8B(1, "DI-8B30-01", -10, 10, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B30A)

        Dim module8B30B As New Amplifiers.Module8B(2, "DI-8B30-02", -50, 50, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B30B)

        Dim module8B30C As New Amplifiers.Module8B(3, "DI-8B30-03", -100, 100, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B30C)

        Dim module8B30D As New Amplifiers.Module8B(4, "DI-8B30-04", -10, 10, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B30D)

        Dim module8B30E As New Amplifiers.Module8B(5, "DI-8B30-05", -50, 50, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B30E)

        Dim module8B30F As New Amplifiers.Module8B(6, "DI-8B30-06", -100, 100, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B30F)


        Dim module8B31A As New Amplifiers.Module8B(101, "DI-8B31-01", -1, 1, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B31A)
        Dim module8B31B As New Amplifiers.Module8B(102, "DI-8B31-02", -5, 5, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B31B)

        Dim module8B31C As New Amplifiers.Module8B(103, "DI-8B31-03", -10, 10, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B31C)

        Dim module8B31D As New Amplifiers.Module8B(104, "DI-8B31-04", -1, 1, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B31D)

        Dim module8B31E As New Amplifiers.Module8B(105, "DI-8B31-05", -5, 5, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B31E)

        Dim module8B31F As New Amplifiers.Module8B(106, "DI-8B31-06", -10, 10, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B31F)

        Dim module8B31G As New Amplifiers.Module8B(107, "DI-8B31-07", -20, 20, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B31G)

        Dim module8B31H As New Amplifiers.Module8B(108, "DI-8B31-08", -20, 20, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B31H)

        Dim module8B31I As New Amplifiers.Module8B(109, "DI-8B31-09", -40, 40, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B31I)

        Dim module8B31J As New Amplifiers.Module8B(110, "DI-8B31-10", -40, 40, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B31J)


        Dim module8B31L As New Amplifiers.Module8B(112, "DI-8B31-12", -60, 60, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B31L)

        Dim module8B31M As New Amplifiers.Module8B(113, "DI-8B31-13", -60, 60, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B31M)

        Dim module8B32A As New Amplifiers.Module8B(201, "DI-8B32-01", 4, 20, "mA", 0, 5, channel)
        channel += 1
        listA.Add(module8B32A)

        Dim module8B32B As New Amplifiers.Module8B(202, "DI-8B32-02", 0, 20, "mA", 0, 5, channel)
        channel += 1
        listA.Add(module8B32B)

        Dim module8B33A As New Amplifiers.Module8B(301, "DI-8B33-01", 0, 100, "mVrms", 0, 5, channel)
        channel += 1
        listA.Add(module8B33A)

        Dim module8B33B As New Amplifiers.Module8B(302, "DI-8B33-02", 0, 1, "Vrms", 0, 5, channel)
        channel += 1
        listA.Add(module8B33B)

        Dim module8B33C As New Amplifiers.Module8B(303, "DI-8B33-03", 0, 10, "Vrms", 0, 5, channel)
        channel += 1
        listA.Add(module8B33C)

        Dim module8B33D As New Amplifiers.Module8B(304, "DI-8B33-04", 0, 150, "Vrms", 0, 5, channel)
        channel += 1
        listA.Add(module8B33D)

        Dim module8B33E As New Amplifiers.Module8B(305, "DI-8B33-05", 0, 300, "Vrms", 0, 5, channel)
        channel += 1
        listA.Add(module8B33E)

        Dim module8B33F As New Amplifiers.Module8B(306, "DI-8B33-06", 0, 1, "A", 0, 5, channel)
        channel += 1
        listA.Add(module8B33F)

        Dim module8B34A As New Amplifiers.Module8B(401, "DI-8B34-01", -100, 100, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B34A)

        Dim module8B34B As New Amplifiers.Module8B(402, "DI-8B34-02", 0, 100, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B34B)

        Dim module8B34C As New Amplifiers.Module8B(403, "DI-8B34-03", 0, 200, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B34C)

        Dim module8B34D As New Amplifiers.Module8B(404, "DI-8B34-04", 0, 600, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B34D)

        Dim module8B35A As New Amplifiers.Module8B(501, "DI-8B35-01", -100, 100, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B35A)

        Dim module8B35B As New Amplifiers.Module8B(502, "DI-8B35-02", 0, 100, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B35B)

        Dim module8B35C As New Amplifiers.Module8B(503, "DI-8B35-03", 0, 200, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B35C)

        Dim module8B35D As New Amplifiers.Module8B(504, "DI-8B35-04", 0, 600, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B35D)

        Dim module8B36A As New Amplifiers.Module8B(601, "DI-8B36-01", 0, 100, "ohm", 0, 5, channel)
        channel += 1
        listA.Add(module8B36A)

        Dim module8B36B As New Amplifiers.Module8B(602, "DI-8B36-02", 0, 500, "ohm", 0, 5, channel)
        channel += 1
        listA.Add(module8B36B)

        Dim module8B36C As New Amplifiers.Module8B(603, "DI-8B36-03", 0, 1000, "ohm", 0, 5, channel)
        channel += 1
        listA.Add(module8B36C)

        Dim module8B36D As New Amplifiers.Module8B(604, "DI-8B36-04", 0, 10000, "ohm", 0, 5, channel)
        channel += 1
        listA.Add(module8B36D)

        ' The strain entries are typed as Channels.IStrain and built from Amplifiers.StrainModule.
        ' They still go into the same list and draw from the same channel counter as the Module8B
        ' entries.
        Dim module8B38A As Channels.IStrain = New Amplifiers.StrainModule(701, "DI-8B38-01", -10, 10, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B38A)

        Dim module8B38B As Channels.IStrain = New Amplifiers.StrainModule(702, "DI-8B38-02", -30, 30, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B38B)

        Dim module8B38E As Channels.IStrain = New Amplifiers.StrainModule(705, "DI-8B38-05", -20, 20, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B38E)

        Dim module8B38F As Channels.IStrain = New Amplifiers.StrainModule(706, "DI-8B38-06", -10, 10, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B38F)

        Dim module8B38G As Channels.IStrain = New Amplifiers.StrainModule(707, "DI-8B38-07", -30, 30, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B38G)

        Dim module8B38H As Channels.IStrain = New Amplifiers.StrainModule(708, "DI-8B38-08", -20, 20, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B38H)

        Dim module8B38AA As Channels.IStrain = New Amplifiers.StrainModule(731, "DI-8B38-31", -10, 10, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B38AA)

        Dim module8B38BA As Channels.IStrain = New Amplifiers.StrainModule(732, "DI-8B38-32", -30, 30, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B38BA)

        Dim module8B38EA As Channels.IStrain = New Amplifiers.StrainModule(735, "DI-8B38-35", -20, 20, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B38EA)

        Dim module8B38FA As Channels.IStrain = New Amplifiers.StrainModule(736, "DI-8B38-36", -10, 10, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B38FA)

        Dim module8B38GA As Channels.IStrain = New Amplifiers.StrainModule(737, "DI-8B38-37", -30, 30, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B38GA)

        Dim module8B38HA As Channels.IStrain = New Amplifiers.StrainModule(738, "DI-8B38-38", -20, 20, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B38HA)

        Dim module8B40A As New Amplifiers.Module8B(801, "DI-8B40-01", -10, 10, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B40A)

        Dim module8B40B As New Amplifiers.Module8B(802, "DI-8B40-02", -50, 50, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B40B)

        Dim module8B40C As New Amplifiers.Module8B(803, "DI-8B40-03", -100, 100, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B40C)

        Dim module8B40D As New Amplifiers.Module8B(804, "DI-8B40-04", -10, 10, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B40D)

        Dim module8B40E As New Amplifiers.Module8B(805, "DI-8B40-05", -50, 50, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B40E)

        Dim module8B40F As New Amplifiers.Module8B(806, "DI-8B40-06", -100, 100, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B40F)


        Dim module8B41AB As New Amplifiers.Module8B(901, "DI-8B41-01", -1, 1, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B41AB)

        Dim module8B41BB As New Amplifiers.Module8B(902, "DI-8B41-02", -5, 5, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B41BB)

        Dim module8B41CB As New Amplifiers.Module8B(903, "DI-8B41-03", -10, 10, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B41CB)

        Dim module8B41DB As New Amplifiers.Module8B(904, "DI-8B41-04", -1, 1, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B41DB)

        Dim module8B41EB As New Amplifiers.Module8B(905, "DI-8B41-05", -5, 5, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B41EB)

        Dim module8B41FB As New Amplifiers.Module8B(906, "DI-8B41-06", -10, 10, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B41FB)

        Dim module8B41GB As New Amplifiers.Module8B(907, "DI-8B41-07", -20, 20, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B41GB)

        Dim module8B41HB As New Amplifiers.Module8B(908, "DI-8B41-08", -20, 20, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B41HB)

        Dim module8B41IB As New Amplifiers.Module8B(909, "DI-8B41-09", -40, 40, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B41IB)

        Dim module8B41JB As New Amplifiers.Module8B(910, "DI-8B41-10", -40, 40, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B41JB)

        Dim module8B41LB As New Amplifiers.Module8B(912, "DI-8B41-12", -60, 60, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B41LB)

        Dim module8B41MB As New Amplifiers.Module8B(913, "DI-8B41-13", -60, 60, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B41MB)

        Dim module8B42AB As New Amplifiers.Module8B(1001, "DI-8B42-01", 4, 20, "mA", 0, 5, channel)
        channel += 1
        listA.Add(module8B42AB)

        ' Unlike DI-8B42-01, this entry sets the low channel limit to 1, so the same 4 to 20 mA
        ' range is paired with limits 1 and 5.
        Dim module8B42BB As New Amplifiers.Module8B(1002, "DI-8B42-02", 4, 20, "mA", 1, 5, channel)
        channel += 1
        listA.Add(module8B42BB)

        Dim module8B43AB As New Amplifiers.Module8B(1101, "DI-8B43-01", -1, 1, "V", -5, 5, channel)
        channel += 1
        listA.Add(module8B43AB)

        Dim module8B43BB As New Amplifiers.Module8B(1102, "DI-8B43-02", -2, 2, "V", -5, 5, channel)
        channel += 1
        listA.Add(module8B43BB)

        Dim module8B43CB As New Amplifiers.Module8B(1103, "DI-8B43-03", -3, 3, "V", -5, 5, channel)
        channel += 1
        listA.Add(module8B43CB)

        Dim module8B43DB As New Amplifiers.Module8B(1104, "DI-8B43-04", -4, 4, "V", -5, 5, channel)
        channel += 1
        listA.Add(module8B43DB)

        Dim module8B43EB As New Amplifiers.Module8B(1105, "DI-8B43-05", -5, 5, "V", -5, 5, channel)
        channel += 1
        listA.Add(module8B43EB)

        Dim module8B43FB As New Amplifiers.Module8B(1111, "DI-8B43-11", -1, 1, "V", 0, 5, channel)
        channel += 1
        listA.Add(module8B43FB)

        Dim module8B43HB As New Amplifiers.Module8B(1112, "DI-8B43-12", -2, 2, "V", 0, 5, channel)
        channel += 1
        listA.Add(module8B43HB)

        Dim module8B43JB As New Amplifiers.Module8B(1113, "DI-8B43-13", -3, 3, "V", 0, 5, channel)
        channel += 1
        listA.Add(module8B43JB)

        Dim module8B43LB As New Amplifiers.Module8B(1114, "DI-8B43-14", -4, 4, "V", 0, 5, channel)
        channel += 1
        listA.Add(module8B43LB)

        Dim module8B43NB As New Amplifiers.Module8B(1115, "DI-8B43-15", -5, 5, "V", 0, 5, channel)
        channel += 1
        listA.Add(module8B43NB)

        Dim module8B45AB As New Amplifiers.Module8B(1201, "DI-8B45-01", 0, 500, "Hz", 0, 5, channel)
        channel += 1
        listA.Add(module8B45AB)

        Dim module8B45BB As New Amplifiers.Module8B(1202, "DI-8B45-02", 0, 1000, "Hz", 0, 5, channel)
        channel += 1
        listA.Add(module8B45BB)

        Dim module8B45CB As New Amplifiers.Module8B(1203, "DI-8B45-03", 0, 2500, "Hz", 0, 5, channel)
        channel += 1
        listA.Add(module8B45CB)

        Dim module8B45DB As New Amplifiers.Module8B(1204, "DI-8B45-04", 0, 5000, "Hz", 0, 5, channel)
        channel += 1
        listA.Add(module8B45DB)

        Dim module8B45EB As New Amplifiers.Module8B(1205, "DI-8B45-05", 0, 10000, "Hz", 0, 5, channel)
        channel += 1
        listA.Add(module8B45EB)

        Dim module8B45FB As New Amplifiers.Module8B(1206, "DI-8B45-06", 0, 25000, "Hz", 0, 5, channel)
        channel += 1
        listA.Add(module8B45FB)

        Dim module8B45GB As New Amplifiers.Module8B(1207, "DI-8B45-07", 0, 50000, "Hz", 0, 5, channel)
        channel += 1
        listA.Add(module8B45GB)

        Dim module8B45HB As New Amplifiers.Module8B(1208, "DI-8B45-08", 0, 100000, "Hz", 0, 5, channel)
        channel += 1
        listA.Add(module8B45HB)

        ' These names carry a letter after 47 (J, K or T). Number and name still follow the
        ' group-plus-suffix pattern, for example DI-8B47K-13 is 1313.
        Dim module8B47AB As New Amplifiers.Module8B(1301, "DI-8B47J-01", 0, 760, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47AB)

        Dim module8B47BB As New Amplifiers.Module8B(1302, "DI-8B47J-02", -100, 300, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47BB)

        Dim module8B47CB As New Amplifiers.Module8B(1303, "DI-8B47J-03", 0, 500, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47CB)


        Dim module8B47DB As New Amplifiers.Module8B(1304, "DI-8B47K-04", 0, 1000, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47DB)

        Dim module8B47EB As New Amplifiers.Module8B(1305, "DI-8B47K-05", 0, 500, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47EB)



        Dim module8B47FB As New Amplifiers.Module8B(1306, "DI-8B47T-06", -100, 400, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47FB)

        Dim module8B47GB As New Amplifiers.Module8B(1307, "DI-8B47T-07", 0, 200, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47GB)

        Dim module8B47LB As New Amplifiers.Module8B(1312, "DI-8B47J-12", -100, 760, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47LB)

        Dim module8B47MB As New Amplifiers.Module8B(1313, "DI-8B47K-13", -100, 1350, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47MB)

        Dim module8B47NB As New Amplifiers.Module8B(1314, "DI-8B47K-14", 0, 1200, "C", 0, 5, channel)
        channel += 1
        listA.Add(module8B47NB)

        Dim module8B50AB As New Amplifiers.Module8B(1401, "DI-8B50-01", -20, 20, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B50AB)

        Dim module8B50AC As New Amplifiers.Module8B(1402, "DI-8B50-02", -50, 50, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B50AC)

        Dim module8B50BC As New Amplifiers.Module8B(1403, "DI-8B50-03", -100, 100, "mV", -5, 5, channel)
        channel += 1
        listA.Add(module8B50BC)

        Dim module8B50AD As New Amplifiers.Module8B(1404, "DI-8B50-04", -20, 20, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B50AD)

        Dim module8B50BD As New Amplifiers.Module8B(1405, "DI-8B50-05", -50, 50, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B50BD)

        Dim module8B50CD As New Amplifiers.Module8B(1406, "DI-8B50-06", -100, 100, "mV", 0, 5, channel)
        channel += 1
        listA.Add(module8B50CD)

        Dim module8B51AB As New Amplifiers.Module8B(1501, "DI-8B51-01", -1, 1, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B51AB)

        Dim module8B51BB As New Amplifiers.Module8B(1502, "DI-8B51-02", -5, 5, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B51BB)

        Dim module8B51CB As New Amplifiers.Module8B(1503, "DI-8B51-03", -10, 10, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B51CB)

        Dim module8B51DB As New Amplifiers.Module8B(1504, "DI-8B51-04", -1, 1, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B51DB)

        Dim module8B51EB As New Amplifiers.Module8B(1505, "DI-8B51-05", -5, 5, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B51EB)

        Dim module8B51FB As New Amplifiers.Module8B(1506, "DI-8B51-06", -10, 10, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B51FB)

        Dim module8B51GB As New Amplifiers.Module8B(1507, "DI-8B51-07", -20, 20, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B51GB)

        Dim module8B51HB As New Amplifiers.Module8B(1508, "DI-8B51-08", -20, 20, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B51HB)

        Dim module8B51IB As New Amplifiers.Module8B(1509, "DI-8B51-09", -40, 40, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B51IB)

        Dim module8B51JB As New Amplifiers.Module8B(1510, "DI-8B51-10", -40, 40, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B51JB)

        Dim module8B51LB As New Amplifiers.Module8B(1512, "DI-8B51-12", -60, 60, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8B51LB)

        Dim module8B51MB As New Amplifiers.Module8B(1513, "DI-8B51-13", -60, 60, "Volt", 0, 5, channel)
        channel += 1
        listA.Add(module8B51MB)

        'Module8B 2000 - Custom module
        Dim module8BCustom As New Amplifiers.Module8B(2000, "Custom", -5, 5, "Volt", -5, 5, channel)
        channel += 1
        listA.Add(module8BCustom)


        ' Every item, the StrainModule ones included, must convert to Amplifiers.Module8B here or
        ' the loop throws InvalidCastException. The numbers are appended to the shared
        ' my8BModuleIndexList without clearing it, so a second call adds all 117 numbers again.
        For Each module8B As Amplifiers.Module8B In listA
            my8BModuleIndexList.Add(module8B.Number)
        Next

        Return listA
    End Function

    ''' <summary>
    ''' Reads DeviceIDListFilename line by line, and the first line becomes DeviceIDListRevision.
    ''' Each later line with more than two comma-separated fields becomes a DeviceIDListItem keyed
    ''' by its first field, with NewFlag set False. An error is logged and ends the read, and the
    ''' entries added before the error are still returned.
    ''' </summary>
    Public Function GetDeviceIDList() As Dictionary(Of String, DeviceIDListItem)
        Dim myList As New Dictionary(Of String, DeviceIDListItem)
        Dim temp As String = ""
        Dim myStream As StreamReader = Nothing
        Dim tmpDeviceID As String

        Dim tmpDeviceIDListItem As New DeviceIDListItem

        Try
            myStream = My.Computer.FileSystem.OpenTextFileReader(DeviceIDListFilename)
            ' On an empty file ReadLine returns Nothing, which the VB = operator treats as equal
            ' to an empty string, so that case also takes the early return.
            temp = myStream.ReadLine()
            If temp = "" Then
                ' An empty file or a blank first line gives an empty list.
                myStream.Close()
                Return myList
            Else
                ' The revision is only stored: rows below are parsed the same way whatever it
                ' holds.
                DeviceIDListRevision = temp
            End If
            ' Peek returns -1 at end of stream, so the loop stops after the last line. A blank
            ' line splits into a single field and is skipped by the length test.
            Do While myStream.Peek <> -1
                temp = myStream.ReadLine
                'Parse the string into its parts: DeviceID, ModelNumber, SerialNumber, Family, Port
                Dim info() As String = temp.Split(New Char() {","c})
                ' Fields are taken by position, in the order SaveDeviceIDList writes them:
                ' DeviceID, ModelNumber, SerialNumber, Family, Port.
                If info.Length > 2 Then
                    tmpDeviceID = info(0)
                    tmpDeviceIDListItem = New DeviceIDListItem
                    tmpDeviceIDListItem.DeviceID = tmpDeviceID
                    tmpDeviceIDListItem.ModelNumber = info(1)
                    tmpDeviceIDListItem.SerialNumber = info(2)
                    tmpDeviceIDListItem.Family = info(3)
                    tmpDeviceIDListItem.Port = info(4)
                    tmpDeviceIDListItem.NewFlag = False

                    ' Dictionary.Add throws when the DeviceID is already present. That drops to
                    ' the catch below and ends the read, keeping the entries added earlier.
                    myList.Add(tmpDeviceID, tmpDeviceIDListItem)
                End If

            Loop
        Catch ex As Exception
            ' ex.TargetSite names the method where the exception was raised, which can be a
            ' library method rather than this one.
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

        ' Closes the reader whatever happened above. If opening the file failed, myStream is still
        ' Nothing and the resulting exception is swallowed by the empty catch.
        Try
            myStream.Close()
        Catch ex As Exception

        End Try

        Return myList
    End Function

    ''' <summary>
    ''' Overwrites DeviceIDListFilename with a revision line followed by one comma-joined line per
    ''' value, in the dictionary's enumeration order. Keys and NewFlag are not written, so on reload
    ''' each entry is keyed by its DeviceID property and gets NewFlag False. Returns 0 on success,
    ''' and -1 after logging an exception.
    ''' </summary>
    Public Function SaveDeviceIDList(ByVal DeviceIDsToSave As Dictionary(Of String, DeviceIDListItem)) As Integer
        Dim numSaved As Integer = 0
        Dim errorReturn As Integer = -1
        Dim successReturn As Integer = 0
        Dim tmpDeviceIDListItem As New DeviceIDListItem
        Dim saveString As String = ""
        Dim tmpString As String = ""
        Dim myStream As StreamWriter

        Try
            ' FileMode.Create truncates an existing file before anything is written, so the
            ' earlier contents are gone even if the loop below fails.
            myStream = New StreamWriter(System.IO.File.Open(DeviceIDListFilename, IO.FileMode.Create))
            'Save file revision information
            saveString = "1"
            myStream.WriteLine(saveString)

            For Each tmpDeviceIDListItem In DeviceIDsToSave.Values
                ' Fields must not contain commas: GetDeviceIDList splits on every comma, so a
                ' comma inside a field would shift every field after it on reload.
                saveString = tmpDeviceIDListItem.DeviceID & _
                ","c & tmpDeviceIDListItem.ModelNumber & _
                ","c & tmpDeviceIDListItem.SerialNumber & _
                ","c & tmpDeviceIDListItem.Family & _
                ","c & tmpDeviceIDListItem.Port
                myStream.WriteLine(saveString)
            Next
            myStream.Close()
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return errorReturn

        End Try
        Return successReturn
    End Function


    ''' <summary>
    ''' Appends one line (short date, long time, then Data) to the file at the given path, opening
    ''' and closing it on every call. It writes only while createLogFileFlag is set, and it clears
    ''' that flag once the file exceeds MAX_LOGFILE_LENGTH or any step throws. Returns 0 normally,
    ''' including when logging is off, and -1 after an exception.
    ''' </summary>
    Public Function SaveToLogFile(ByVal logFile As String, ByVal Data As String) As Integer

        Dim status As Integer = 0
        Dim myStream As StreamWriter
        Dim output As String = ""

        Try

            If createLogFileFlag Then
                ' FileMode.Append creates the file when it is missing and writes at its end.
                myStream = New StreamWriter(System.IO.File.Open(logFile, IO.FileMode.Append))
                ' Date and time come from two separate DateTime.Now reads formatted by the current
                ' culture, so the line's layout follows the user's regional settings.
                output = DateTime.Now.ToShortDateString & _
                " " & DateTime.Now.ToLongTimeString & _
                " " & Data
                myStream.WriteLine(output)
                myStream.Close()
                Dim logFileInfo As New System.IO.FileInfo(logFile)
                ' The size is checked after the write. Example: at 99,990 bytes a 60-byte line is
                ' still written, the file becomes 100,050 bytes, and the flag is cleared.
                If logFileInfo.Length > MAX_LOGFILE_LENGTH Then
                    createLogFileFlag = False
                End If
            Else
                'File marked NOT to log to

            End If
        Catch ex As Exception
            ' The message box blocks the calling thread until it is dismissed. Clearing the flag
            ' means later calls skip the write, so the box is not shown again for each one.
            MsgBox(ex.Message)
            createLogFileFlag = False
            Return -1
        End Try

        Return status

    End Function


    ''' <summary>
    ''' Loads the named DLL from the 32-bit system folder, looks up its GetAttachCount export, calls
    ''' it through the myGetAttachCount delegate, and frees the library. Returns the export's
    ''' result, 0 when the library does not load or lacks the export, and -1 on an exception, so a
    ''' real count of 0 looks the same as a missing library.
    ''' </summary>
    Public Function GetAttachCount(ByVal dllName As String) As Integer
        Dim value As Integer = 0
        Try


            Dim path As String = ""

            ' SpecialFolder.SystemX86 is the 32-bit system directory. dllName is appended after a
            ' backslash, so it should be a bare file name.
            path = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86) & "\" & dllName
            logText = "dll path: " & path
            SaveToLogFile(logFileName, logText)
            ' Each step logs its path or pointer, and these lines appear only while
            ' createLogFileFlag is set.
            Dim pLib As IntPtr = NativeMethods.LoadLibrary(path)
            logText = dllName & "LoadLibrary pointer: " & pLib.ToString
            SaveToLogFile(logFileName, logText)
            ' A zero handle means the load failed; the whole block is skipped and value stays 0.
            If pLib <> 0 Then
                Dim pMyGetAttachCount As IntPtr = NativeMethods.GetProcAddress(pLib, "GetAttachCount")
                logText = dllName & "GetAttachCount pointer: " & pMyGetAttachCount.ToString
                SaveToLogFile(logFileName, logText)
                If (pMyGetAttachCount <> 0) Then
                    ' The delegate is invoked while the library is still loaded, and FreeLibrary
                    ' runs only afterwards, because the function pointer is no longer valid once
                    ' the library is released.
                    Dim attachCountFunction As myGetAttachCount = Marshal.GetDelegateForFunctionPointer(pMyGetAttachCount, GetType(myGetAttachCount))
                    value = attachCountFunction.Invoke
                Else
                    value = 0
                End If
                Dim result As Boolean = NativeMethods.FreeLibrary(pLib)
            End If
        Catch ex As Exception
            value = -1
        End Try


        Return value

    End Function

    ''' <summary>
    ''' Rounds input so that one step in the last kept decimal place is no larger than the value's
    ''' magnitude divided by 2^sourceBits, so larger values keep fewer decimals. The place count is
    ''' Ceiling(log10(2^sourceBits) - log10(|input|)), held at 0 or more.
    ''' </summary>
    Public Function RoundValue(ByVal input As Double, Optional ByVal sourceBits As Integer = 16) As Double
        Dim roundedValue As Double = 0
        Dim roundingDigits As Integer = 0
        Dim tmp As Double = 0
        Dim tmp2 As Double = 0
        Try


            ' With 16 bits, log10(65536) is about 4.816. For 12.345, log10 is about 1.091; the
            ' difference of 3.725 rounds up to 4 places. For 1,000,000 the difference is about
            ' -1.18, Ceiling gives -1, and the clamp below makes it 0.
            tmp = Math.Log10((Math.Pow(2, sourceBits))) - (Math.Log10(Math.Abs(input)))
            ' Math.Ceiling returns a Double that is converted to Integer here. For input 0, log10
            ' is negative infinity, so the difference is positive infinity, the conversion throws,
            ' and the catch returns 0.
            roundingDigits = Math.Ceiling(tmp)

            ' Math.Round rejects a negative place count, so large magnitudes are rounded to whole
            ' numbers instead of to tens or hundreds.
            If roundingDigits < 0 Then
                roundingDigits = 0
            End If
            ' Math.Round with a place count uses round-half-to-even at midpoints, so 2.5 rounded
            ' to 0 places gives 2.
            tmp2 = Math.Round(input, roundingDigits)
            roundedValue = tmp2
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite?.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return 0
        End Try

        Return roundedValue

    End Function



#End Region

    ''' <summary>
    ''' Sends command as ASCII, then keeps reading from myConnection into one accumulated string. It
    ''' stops when that string holds the command's echo followed by at least returnLength
    ''' characters, or when timeout milliseconds pass. The reply is everything after the echo and
    ''' one separator character, trailing characters included. Returns "timeout" (and logs it) when
    ''' nothing matches in time, and "" when the connection is not open.
    ''' </summary>
    Public Function SendCommandEcho(ByVal myConnection As UDPConnection, ByVal command As String, _
                                    ByVal returnLength As Integer, ByVal timeout As Integer) As String

        Dim returnString As String = ""
        Dim bytesReturned As Integer
        ' myBuffer has 513 elements (0 to 512), and each Read asks for strLen bytes into it, so
        ' strLen has to stay within that size.
        Dim myBuffer(512) As Byte
        Dim byteString As String = ""
        Dim strToSend As String = command
        ' The starting threshold needs room for both the echo and the reply: a 6-character command
        ' with returnLength 4 waits for 10 characters. The same value is the count asked of each
        ' Read.
        Dim strLen As Integer = command.Length + returnLength
        Dim wrBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(strToSend + vbCr)
        Dim index As Integer
        Dim myWatch As New Stopwatch
        Dim foundReply As Boolean = False
        Dim temp As Integer = 0
        Dim tempString As String = command

        Try
            'remove any carriage returns from compare string
            tempString = tempString.Replace(vbCr, "")

            If myConnection.IsConnected Then
                myWatch.Start()
                myConnection.Write(wrBuffer, 0, Len(command))

                ' Both conditions are checked on every pass, and there is no pause between reads,
                ' so the time per pass depends only on how long Read waits.
                While foundReply = False And myWatch.ElapsedMilliseconds < timeout
                    'Check for dat
                    bytesReturned = myConnection.Read(myBuffer, 0, strLen)
                    ' Only the bytesReturned bytes are decoded. ASCII decoding turns bytes above
                    ' 127 into question marks, which can stop the echo from matching.
                    byteString += System.Text.Encoding.ASCII.GetString(myBuffer, 0, bytesReturned)

                    ' The echo is not searched for until the accumulated text reaches strLen
                    ' characters, and returnString stays empty until then.
                    If Len(byteString) >= strLen Then
                        temp = byteString.IndexOf(tempString)
                        If temp >= 0 Then
                            'Get start of command
                            index = temp + tempString.Length + vbCr.Length
                            If index > 0 Then
                                'Get length of return-2 (removing CR's)
                                strLen = (byteString.Length - index)
                                If strLen >= returnLength Then
                                    foundReply = True
                                    returnString = byteString.Substring(index, strLen)
                                End If
                            End If
                        End If
                    Else
                        returnString = ""
                    End If
                End While
                myWatch.Stop()
                ' The literal text timeout is the failure signal on this path. The not-connected
                ' path returns an empty string instead, and the catch path returns whatever
                ' returnString held.
                If foundReply = False Then
                    returnString = "timeout"
                    logText = "SendCommand: " & command & " timed out."
                    SaveToLogFile(logFileName, logText)
                End If
                myWatch = Nothing
            End If
        Catch ex As Exception
            ' The exception is logged and returnString is returned as it stands, which is empty
            ' unless a reply had already been found.
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim message As String = ex.Message
        End Try
        Return returnString
    End Function

    ''' <summary>
    ''' Single-read variant: one Read, no polling, timeout is never used and no CR is added to
    ''' command. It returns "" when the read brings fewer than command.Length + returnLength
    ''' characters or holds no echo of the command, and Nothing after an exception, so callers
    ''' must handle both.
    ''' </summary>
    Public Function SendCommandEcho1(ByVal myConnection As UDPConnection, ByVal command As String, _
                                    ByVal returnLength As Integer, ByVal timeout As Integer) As String

        Dim returnString As String = ""
        Dim bytesReturned As Integer
        Dim myBuffer(512) As Byte
        Dim byteString As String = ""
        Dim cmdStr As String = "" 'holds the command and return string that the unit sends back 
        Dim strToSend As String = command
        Dim strLen As Integer = command.Length + returnLength
        Dim wrBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(strToSend)
        Dim index As Integer

        Try

            If myConnection.IsConnected Then
                myConnection.Write(wrBuffer, 0, Len(command))

                ' A single Read asking for exactly the echo-plus-reply length; whatever that one
                ' call delivers is all this method examines.
                bytesReturned = myConnection.Read(myBuffer, 0, strLen)
                byteString = System.Text.Encoding.ASCII.GetString(myBuffer, 0, bytesReturned)
                ' Trim removes NUL characters only at the two ends, so they do not count toward
                ' the length test; NUL characters in the middle stay.
                byteString = byteString.Trim(ControlChars.NullChar).ToString()


                Dim Lens As Integer = byteString.Length
                If Len(byteString) >= strLen Then
                    'Get start of command
                    index = byteString.IndexOf(strToSend)
                    If index >= 0 Then
                        index = index + strToSend.Length + vbCr.Length
                        'Get length of return-2 (removing CR's)
                        strLen = (byteString.Length - index)
                        ' When the echo is the last thing in the text, index points past the end,
                        ' strLen goes negative, and Substring throws, so the catch returns
                        ' Nothing.
                        returnString = byteString.Substring(index, strLen)
                    End If
                Else
                    returnString = ""
                End If

            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim message As String = ex.Message
            returnString = Nothing

        End Try
        Return returnString
    End Function

    ''' <summary>
    ''' Same polling loop, echo matching, strLen reuse and return values as the UDPConnection
    ''' overload, applied to a LibUSBConnection.
    ''' </summary>
    Public Function SendCommandEcho(ByVal myConnection As LibUSBConnection, ByVal command As String, _
                                    ByVal returnLength As Integer, ByVal timeout As Integer) As String
        Dim returnString As String = ""
        Dim bytesReturned As Integer
        Dim myBuffer(512) As Byte
        Dim byteString As String = ""
        Dim strToSend As String = command
        Dim strLen As Integer = command.Length + returnLength
        Dim wrBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(strToSend + vbCr)
        Dim index As Integer
        Dim myWatch As New Stopwatch
        Dim foundReply As Boolean = False
        Dim temp As Integer = 0
        Dim tempString As String = command

        Try
            'remove any carriage returns from compare string
            tempString = tempString.Replace(vbCr, "")

            If myConnection.IsConnected Then
                myWatch.Start()
                myConnection.Write(wrBuffer, 0, Len(command))

                While foundReply = False And myWatch.ElapsedMilliseconds < timeout
                    'Check for dat
                    bytesReturned = myConnection.Read(myBuffer, 0, strLen)
                    byteString += System.Text.Encoding.ASCII.GetString(myBuffer, 0, bytesReturned)

                    ' Example: a 5-character command with returnLength 2 waits for 7 characters.
                    ' If the echo sits at position 3 in 9 received characters, index is 3 + 5 + 1
                    ' = 9, so nothing follows it, strLen becomes 0, and the loop reads again.
                    If Len(byteString) >= strLen Then
                        temp = byteString.IndexOf(tempString)
                        If temp >= 0 Then
                            'Get start of command
                            index = temp + tempString.Length + vbCr.Length
                            If index > 0 Then
                                'Get length of return-2 (removing CR's)
                                strLen = (byteString.Length - index)
                                If strLen >= returnLength Then
                                    foundReply = True
                                    returnString = byteString.Substring(index, strLen)
                                End If
                            End If
                        End If
                    Else
                        returnString = ""
                    End If
                End While
                myWatch.Stop()
                If foundReply = False Then
                    returnString = "timeout"
                    logText = "SendCommand: " & command & " timed out."
                    SaveToLogFile(logFileName, logText)
                End If
                myWatch = Nothing
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim message As String = ex.Message
        End Try
        Return returnString
    End Function

    ''' <summary>
    ''' Variant for UsbConnection: the carriage return is appended to strToSend, and because the
    ''' write count is taken from strToSend it is sent with the command. After a 20 ms pause, each
    ''' pass appends both Read's bytes and what _SerialPort.ReadExisting returns. Echo matching,
    ''' strLen reuse and the timeout result match the UDPConnection overload.
    ''' </summary>
    Public Function SendCommandEcho(ByVal myConnection As UsbConnection, ByVal command As String, _
                                    ByVal returnLength As Integer, ByVal timeout As Integer) As String
        Dim returnString As String = ""
        Dim bytesReturned As Integer
        Dim myBuffer(512) As Byte
        Dim byteString As String = ""
        Dim strToSend As String = command & vbCr
        Dim strLen As Integer = command.Length + returnLength
        Dim wrBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(strToSend)
        Dim index As Integer
        Dim myWatch As New Stopwatch
        Dim foundReply As Boolean = False
        Dim temp As Integer = 0
        Dim tempString As String = command

        Try
            'remove any carriage returns from compare string
            tempString = tempString.Replace(vbCr, "")

            If myConnection.IsConnected Then
                myWatch.Start()
                myConnection.Write(wrBuffer, 0, Len(strToSend))
                ' The stopwatch was started before this pause, so the pause counts toward timeout;
                ' a timeout of about 20 ms or less can end the loop before any read and return
                ' timeout.
                Thread.Sleep(20)
                While foundReply = False And myWatch.ElapsedMilliseconds < timeout
                    'Check for dat
                    bytesReturned = myConnection.Read(myBuffer, 0, strLen)
                    byteString += System.Text.Encoding.ASCII.GetString(myBuffer, 0, bytesReturned)

                    ' ReadExisting returns characters the serial port has already buffered without
                    ' waiting, so data that Read above did not return still joins byteString in
                    ' the same pass.
                    byteString += myConnection._SerialPort.ReadExisting

                    If Len(byteString) >= strLen Then
                        temp = byteString.IndexOf(tempString)
                        If temp >= 0 Then
                            'Get start of command
                            index = temp + tempString.Length + vbCr.Length
                            If index > 0 Then
                                'Get length of return-2 (removing CR's)
                                strLen = (byteString.Length - index)
                                If strLen >= returnLength Then
                                    foundReply = True
                                    returnString = byteString.Substring(index, strLen)
                                End If
                            End If
                        End If
                    Else
                        returnString = ""
                    End If

                End While
                myWatch.Stop()
                If foundReply = False Then
                    returnString = "timeout"
                    logText = "SendCommand: " & command & " timed out."
                    SaveToLogFile(logFileName, logText)
                End If
                myWatch = Nothing

            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim message As String = ex.Message
        End Try
        Return returnString
    End Function

    ''' <summary>
    ''' Compares two IPs and returns True if they are in the same subnet
    ''' </summary>
    ''' <param name="IPAddress1"></param>
    ''' <param name="IPAddress2"></param>
    ''' <param name="Subnet"></param>
    ''' <returns>1 if in the same subnet</returns>
    ''' <remarks></remarks>
    Public Function SameSubnet(ByVal IPAddress1 As String, _
                               ByVal IPAddress2 As String, _
                               ByVal Subnet As String) As Integer
        ' Returns 1 when every octet pair matches under the mask, and 0 at the first mismatch. It
        ' returns -1 after an exception, for instance when an address has fewer than four
        ' dot-separated parts. Val reads only leading digits, so an empty or non-numeric octet
        ' counts as 0.
        Dim sameNet As Integer = 1
        Dim index As Integer = 0
        Dim temp1 As Integer = 0
        Dim temp2 As Integer = 0
        Dim temp3 As Integer = 0
        Dim temp4 As Integer = 0
        Dim tempArray1() As String
        Dim tempArray2() As String
        Dim tempArray3() As String
        Try

            tempArray1 = IPAddress1.Split("."c)
            tempArray2 = IPAddress2.Split("."c)
            tempArray3 = Subnet.Split("."c)

            'Compare binary values of two IPs against the subnet mask.
            'If they are the same, they belong to the same network
            For index = 0 To 3
                ' Val returns Double, and And converts both operands to Long before masking.
                ' Example: octets 10 and 200 under mask octet 0 both give 0 and match, while
                ' octets 1 and 2 under mask octet 255 stay 1 and 2, so the result becomes 0.
                If (Val(tempArray1(index)) And Val(tempArray3(index))) = _
                   (Val(tempArray2(index)) And Val(tempArray3(index))) Then
                Else
                    sameNet = 0
                    Exit For
                End If
            Next
            'If the above test passed for all 4 bytes, then sameNet=1 and both IPs are on
            'on the same network.

            Return sameNet

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function

    Public Function GetSubnet(ByVal IPAddress As String) As String
        Dim tmpMask As System.Net.IPAddress
        Dim index As Integer = 0
        Dim masks() As Integer = {0, 0, 0, 0}
        Dim subnet As String = ""
        Dim hostName As String = ""
        Dim tmpIPAddress As System.Net.IPAddress
        Dim hostAddress As System.Net.IPAddress
        Dim testNet() As Integer = {0, 0, 0, 0}
        Dim maskByte() As Byte
        Dim ipByte() As Byte
        Dim index2 As Integer
        Dim foundNet = False
        Dim netNet() As Byte = {0, 0, 0, 0}

        Try
            hostName = System.Net.Dns.GetHostName

            ' The local addresses come from resolving the host's own name, and each one is then
            ' looked up among the adapter addresses below to find its mask.
            Dim ipList As System.Net.IPAddress() = System.Net.Dns.GetHostEntry(hostName).AddressList
            For Each hostAddress In ipList
                'look for IPv4
                If hostAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    ' All adapters are scanned again for every host address, so the work grows
                    ' with the number of host addresses times the number of adapter addresses.
                    For Each adapter As NetworkInformation.NetworkInterface _
                        In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                        For Each UniCastIp As NetworkInformation.UnicastIPAddressInformation In adapter.GetIPProperties.UnicastAddresses
                            If UniCastIp.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                                If hostAddress.Equals(UniCastIp.Address) Then
                                    ' The mask is read from the adapter entry whose address equals
                                    ' the local host address, so it is the local address's mask,
                                    ' not one belonging to the target.
                                    tmpMask = UniCastIp.IPv4Mask
                                    logText = "GetSubnet IP: " & hostAddress.ToString & "  Mask: " & tmpMask.ToString
                                    If logFileDiscoverCount = 0 Then
                                        SaveToLogFile(logFileName, logText)
                                    End If
                                    maskByte = tmpMask.GetAddressBytes()
                                    tmpIPAddress = System.Net.IPAddress.Parse(IPAddress)
                                    ipByte = tmpIPAddress.GetAddressBytes
                                    ' A result of -1 from SameSubnet is handled like 0. Continue
                                    ' For moves on to the next unicast address of the same
                                    ' adapter, not to the next adapter.
                                    If SameSubnet(IPAddress, hostAddress.ToString, tmpMask.ToString) = 1 Then
                                    Else
                                        Continue For
                                    End If

                                    ' Example: octets a, b, c, d under mask 255, 255, 255, 0 give
                                    ' a, b, c, 0 in netNet.
                                    For index2 = 0 To ipByte.Count - 1
                                        netNet(index2) = ipByte(index2) And maskByte(index2)
                                    Next
                                End If
                            End If
                        Next
                    Next
                End If
            Next
            ' An IPAddress built from four bytes is IPv4, so this path always yields dotted-quad
            ' text.
            tmpIPAddress = New System.Net.IPAddress(netNet)
            subnet = tmpIPAddress.ToString
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

        End Try
        Return subnet
    End Function

    ''' <summary>
    ''' Same search as the one-argument GetSubnet, and it also returns the mask through Mask.
    ''' foundNet records whether any local address passed the same-subnet test.
    ''' </summary>
    Public Function GetSubnet(ByVal IPAddress As String, ByRef Mask As String) As String
        Dim tmpMask As System.Net.IPAddress = Nothing
        Dim index As Integer = 0
        Dim masks() As Integer = {0, 0, 0, 0}
        Dim subnet As String = ""
        Dim hostName As String = ""
        Dim tmpIPAddress As System.Net.IPAddress
        Dim hostAddress As System.Net.IPAddress
        Dim testNet() As Integer = {0, 0, 0, 0}
        Dim maskByte() As Byte
        Dim ipByte() As Byte
        Dim index2 As Integer
        Dim foundNet = False
        Dim netNet() As Byte = {0, 0, 0, 0}

        Try
            hostName = System.Net.Dns.GetHostName

            Dim ipList As System.Net.IPAddress() = System.Net.Dns.GetHostEntry(hostName).AddressList
            For Each hostAddress In ipList
                'look for IPv4
                If hostAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    For Each adapter As NetworkInformation.NetworkInterface _
                        In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                        For Each UniCastIp As NetworkInformation.UnicastIPAddressInformation In adapter.GetIPProperties.UnicastAddresses
                            If UniCastIp.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                                If hostAddress.Equals(UniCastIp.Address) Then
                                    ' tmpMask is set before the same-subnet test; Mask takes it
                                    ' from the address that passes, else from the last one examined.
                                    tmpMask = UniCastIp.IPv4Mask
                                    logText = "GetSubnet IP: " & hostAddress.ToString & "  Mask: " & tmpMask.ToString
                                    If logFileDiscoverCount = 0 Then
                                        SaveToLogFile(logFileName, logText)
                                    End If
                                    maskByte = tmpMask.GetAddressBytes()
                                    tmpIPAddress = System.Net.IPAddress.Parse(IPAddress)
                                    ipByte = tmpIPAddress.GetAddressBytes
                                    If SameSubnet(IPAddress, hostAddress.ToString, tmpMask.ToString) = 1 Then
                                    Else
                                        Continue For
                                    End If

                                    For index2 = 0 To ipByte.Count - 1
                                        netNet(index2) = ipByte(index2) And maskByte(index2)
                                    Next
                                    Mask = tmpMask.ToString
                                    foundNet = True
                                End If
                            End If
                        Next
                    Next
                End If
            Next
            tmpIPAddress = New System.Net.IPAddress(netNet)
            subnet = tmpIPAddress.ToString
            If Not foundNet Then Mask = tmpMask.ToString
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

        End Try
        Return subnet
    End Function

    ''' <summary>
    ''' Builds the broadcast address by setting every host bit of IPAddress, ORing each octet with
    ''' the inverted mask octet. Example: octets a, b, c, 10 under mask 255, 255, 255, 0 keep a, b,
    ''' c and turn 10 into 255, since 10 Or 255 is 255. An exception, such as fewer than four parts
    ''' or a value that does not fit a Byte, returns the text built so far.
    ''' </summary>
    Public Function GetBroadcastIP(ByVal IPAddress As String, ByVal SubnetMask As String) As String
        Dim maskAddr() As String = SubnetMask.Split("."c)
        Dim bcast As String = ""
        Dim tmp As String = ""
        Dim ipAddr() As String = IPAddress.Split("."c)
        Dim ipValue As Byte
        Dim notMask As Byte
        Dim index As Integer = 0
        Try

            ' Convert each element of the address and mask to bytes and compute the broadcast bits...
            For index = 0 To 3
                ipValue = Val(ipAddr(index))
                ' Xor with &HFF flips all eight bits, so 255 becomes 0 and 0 becomes 255.
                notMask = (Val(maskAddr(index)) Xor &HFF)
                Dim bcastByte As Byte = (ipValue Or notMask)
                bcast = bcast & bcastByte.ToString
                If index < 3 Then bcast = bcast & "."
            Next index
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

        End Try
        Return bcast
    End Function


    ''' <summary>
    ''' One row of the device-list file: the five string properties map to the five comma-separated
    ''' fields, and NewFlag exists only in memory. NewFlag starts True, and GetDeviceIDList sets it
    ''' False for rows read from the file. Family has no initializer, so it is Nothing until set,
    ''' while the other strings start empty.
    ''' </summary>
    Public Class DeviceIDListItem
        Private _serialNumber As String = ""
        Private _deviceID As String = ""
        Private _port As String = ""
        Private _newFlag As Boolean = True
        Private _modelNumber As String = ""
        Private _Family As String
        Public Property SerialNumber() As String
            Get
                Return _serialNumber
            End Get
            Set(ByVal value As String)
                _serialNumber = value
            End Set
        End Property

        Public Property DeviceID() As String
            Get
                Return _deviceID
            End Get
            Set(ByVal value As String)
                _deviceID = value
            End Set
        End Property

        Public Property ModelNumber() As String
            Get
                Return _modelNumber
            End Get
            Set(ByVal value As String)
                _modelNumber = value
            End Set
        End Property

        Public Property Family() As String
            Get
                Return _Family
            End Get
            Set(ByVal value As String)
                _Family = value
            End Set
        End Property

        Public Property Port() As String
            Get
                Return _port
            End Get
            Set(ByVal value As String)
                _port = value
            End Set
        End Property

        Public Property NewFlag() As Boolean
            Get
                Return _newFlag
            End Get
            Set(ByVal value As Boolean)
                _newFlag = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Port and SerialNumber read "Unknown", and WelrovanHandle 0, until they are set.
    ''' </summary>
    Public Class FTDIDevice
        Private _port As String
        Private _serialNumber As String
        Private _welrovanHandle As Int64
        Public Property Port() As String
            Get
                Return _port
            End Get
            Set(ByVal value As String)
                _port = value
            End Set
        End Property

        Public Property SerialNumber() As String
            Get
                Return _serialNumber
            End Get
            Set(ByVal value As String)
                _serialNumber = value
            End Set
        End Property

        Public Property WelrovanHandle() As Int64
            Get
                Return _welrovanHandle
            End Get
            Set(ByVal value As Int64)
                _welrovanHandle = value
            End Set
        End Property

        Public Sub New()
            _port = "Unknown"
            _serialNumber = "Unknown"
            _welrovanHandle = 0
        End Sub

    End Class

    ''' <summary>
    ''' Managed layout of the Win32 device-interface broadcast record. Sequential layout marshals
    ''' the fields in declaration order, and CharSet.Auto selects wide characters on current
    ''' Windows. Before the structure is handed to the system, dbcc_size has to hold its marshaled
    ''' size, for example from Marshal.SizeOf.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As UInteger
        ''' <summary>
        ''' Holds a DBT_DEVTYP_ value such as DBT_DEVTYP_DEVICEINTERFACE above, which tells the
        ''' receiver how to read the rest of the record.
        ''' </summary>
        Public dbcc_devicetype As UInteger
        Public dbcc_reserved As UInteger
        Public dbcc_classguid As Guid
        ''' <summary>
        ''' ByValTStr with SizeConst 255 marshals a fixed 255-character buffer inline, so a longer
        ''' name is cut short and the last slot holds the terminating null.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=255)> _
        Public dbcc_name As String
    End Structure


End Module
