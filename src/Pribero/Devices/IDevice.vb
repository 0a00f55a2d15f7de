Namespace Pribero.Devices
''' <summary>
''' The definition of a physical data collection device. Records how many channels the device has and how many samples each channel should collect. The connection is where
''' we define how to connect to the physical unit. WinUSB, GPIU, etc.
''' </summary>
Public Interface IDevice

    ''' <summary>
    ''' Status is typed Integer and holds DeviceStatus values, where Ready = 0, Busy = 1 and
    ''' ConnectionError = 2.
    ''' </summary>
    ReadOnly Property Channels() As List(Of Channels.IChannel)

    ''' <summary>
    ''' Returns true if this device is currently acquiring data samples.
    ''' </summary>
    ReadOnly Property IsRunning() As Boolean

    ''' <summary>
    ''' Returns the current device status code.
    ''' </summary>
    Property Status() As Integer ' DeviceStatus

    ''' <summary>
    ''' Gets or sets the firmware revision number of the connected device.
    ''' </summary>
    Property FirmwareRev() As String

    ''' <summary>
    ''' Gets the hardware revision of the connected device.
    ''' </summary>
    ReadOnly Property HardwareRev() As String

    ReadOnly Property Key() As String

    ''' <summary>
    ''' Gets the frequency of the WelroVan sampling system (hz).
    ''' </summary>
    ReadOnly Property BaseClockFrequency() As Double

    ''' <summary>
    ''' Gets or sets the desired sample interval.
    ''' </summary>
    Property SampleInterval() As Double

    ''' <summary>
    ''' Gets the sampling mode.
    ''' </summary>
    ''' <returns>SampleModeType</returns>
    ReadOnly Property sampleIntervalMode() As Integer

    'Available/valid sample intervals change based on the device settings. 
    'This function makes a device calculate its sampling settings based on user input.

    ''' <summary>
    ''' Gets or sets the decimation factor (downsampling data) for the Usb7 system.
    ''' </summary>
    Property DecimationFactor() As Integer

    ''' <summary>
    ''' Gets or sets the number of samples for the averaging function.
    ''' </summary>
    Property AveragingCounter() As Integer

    ''' <summary>
    ''' Gets or sets the connection type used for this device.
    ''' </summary>
    Property Connection() As Connections.IConnection

    ''' <summary>
    ''' Gets or sets the serial number of the connected device.
    ''' </summary>
    Property SerialNumber() As List(Of String)
    ''' <summary>
    ''' ModelNumber is a single read-only string, while SerialNumber is a settable list of strings.
    ''' </summary>
    ReadOnly Property ModelNumber() As String

    ''' <summary>
    ''' Gets the range of valid sample intervals based on the supplied Usb410 rates.
    ''' </summary>
    ReadOnly Property SampleIntervalRange() As Range(Of Double)

    ''' <summary>
    ''' Sets the sample interval to the closest valid value.
    ''' </summary>
    ''' <param name="Interval">The requested interval.</param>
    ''' <returns>The closest interval to the requested.</returns>
    Function SetSampleInterval(ByVal Interval As Double) As Double
    ''' <summary>
    ''' SetSampleInterval may move the request to the closest valid value, so read the interval back
    ''' here rather than assuming the requested one.
    ''' </summary>
    Function GetSampleInterval() As Double

    ''' <summary>
    ''' The command and its reply are strings, returnLength and timeout are plain Integers, and this
    ''' contract gives no units for either.
    ''' </summary>
    Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String

    ReadOnly Property RecordOnPUSupported() As Boolean
    ReadOnly Property StandaloneSupported() As Boolean
    ReadOnly Property EthernetSupported() As Boolean

    ''' <summary>
    ''' The Status values that discovery stores: 0 = Available, 1 = Busy, 2 = Recording.
    ''' </summary>
    Enum DeviceStatus
        Available = 0
        Busy = 1
        Recording = 2
    End Enum

End Interface
End Namespace
