' Models a DI-1120 acquisition device behind the IDevice interface, reaching the hardware through
' a LibUSBConnection that either constructor builds from a USB registry entry and a serial number.
' Timing is held as a 60 MHz base clock, a burst rate divider limited to 375–65535 and a
' decimation factor capped at 512. The reported sample interval is always recomputed as divider ×
' decimation ÷ clock instead of being read from the stored interval. Setting SampleInterval turns
' the interval into a divider using the current decimation factor, so the decimation factor should
' be set first. Key asks the device on first read, calling Connect before and Disconnect after the
' exchange.
Imports System.Runtime.InteropServices.Marshal
Imports WindowsApplication1.Pribero.Devices
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports System.Runtime.InteropServices
Imports WindowsApplication1.Pribero.Connections
Imports System.Text
Imports System.Threading
Imports WindowsApplication1.Pribero.Channels

Namespace Pribero.Devices
Public Class DI1120
    Implements IDevice

    ''' <summary>
    ''' Also seeds _ModelNumber, which is what the ModelNumber property returns.
    ''' </summary>
    Friend Const ModelName As String = "DI-1120"
    Private _Description As String
    Private _Running As Boolean
    ''' <summary>
    ''' Public field behind the Connection property; only a LibUSBConnection can be stored here.
    ''' </summary>
    Public WithEvents _Connection As LibUSBConnection
    Friend _commandBuffer() As Byte

    Private _acquiring As Boolean = False
    Private _DataBuffer() As Short
    Private _asciData As String = ""

    ''' <summary>
    ''' Filled by the constructors with a list this object creates, not with the caller's list.
    ''' </summary>
    Friend _serialNumber As List(Of String)
    Private _dllName As String
    Friend _status As Integer = 0
    Private _ModelNumber As String = ModelName
    Friend _key As String = ""
    'constants
    Private _baseClockFrequency As Double = 60.0 * 1000 * 1000
    ''' <summary>
    ''' Records the last value given to SampleInterval; GetSampleInterval does not read it.
    ''' </summary>
    Private _sampleInterval As Double = 1.0 / 1000.0
    Private _decimationFactor As Integer = 1
    ''' <summary>
    ''' Default divider 60000 at 60 MHz with decimation 1 gives 60000 ÷ 60,000,000 = 0.001 s, the
    ''' same as the default stored interval of 1/1000 s.
    ''' </summary>
    Private _burstrateDivider As Integer = 60000
    Friend Const _maxDecimationFactor As Integer = 512
    ''' <summary>
    ''' Inclusive bounds, set to 375–65535 by both constructors; BurstRateDivider drops any value
    ''' outside them.
    ''' </summary>
    Friend _burstRateDividerRange As Range(Of Integer)
    Private _averagingCounter As Integer = 1
    ''' <summary>
    ''' Upper limit for AveragingCounter; larger values are clamped down to it.
    ''' </summary>
    Private _maxAveragingCounter As Integer = 32767

    'Configuration Info
    Private _HardwareRev As String = ""
    Private _StandaloneFlag As Boolean = False
    Private _ethernetSupportedFlag As Boolean = False
    Private _syncSupportedFlag As Boolean = False
    Private _firwareRev As String = ""

    ''' <summary>
    ''' Builds the connection from the first serial number, so an empty list makes Item(0) throw
    ''' before any field is set. Every serial number is then copied into a new list, so later
    ''' changes to the caller's list do not show here.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal SerialNumber As List(Of String))
        _Connection = New LibUSBConnection(myUSBDevice, SerialNumber.Item(0))
        Me._Description = ""
        Me._Running = False


        'Acquisition
        Me._acquiring = False

        Me._serialNumber = New List(Of String)
        For Each s As String In SerialNumber
            Me._serialNumber.Add(s)
        Next
        Me._burstRateDividerRange = New Range(Of Integer)(375, 65535)

    End Sub
    ''' <summary>
    ''' Same setup as the list constructor, with a serial list holding just this one entry.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal SerialNumber As String)
        _Connection = New LibUSBConnection(myUSBDevice, SerialNumber)
        Me._Description = ""
        Me._Running = False


        'Acquisition
        Me._acquiring = False
        Me._serialNumber = New List(Of String)
        Me._serialNumber.Add(SerialNumber)
        Me._burstRateDividerRange = New Range(Of Integer)(375, 65535)
    End Sub


    Private Const DI245_DESCRIPTION_OFFSET As Integer = &H400

    Private _sampleIntervalMode As Integer = 0
    Public Property Connection As IConnection Implements IDevice.Connection
        Get
            Return Me._Connection
        End Get
        Set(value As IConnection)
            ' DirectCast throws InvalidCastException for any IConnection that is not a
            ' LibUSBConnection.
            Me._Connection = DirectCast(value, LibUSBConnection)
        End Set
    End Property

    ''' <summary>
    ''' Private, so it is reachable only through IDevice; it stays 0 because nothing here assigns
    ''' the field.
    ''' </summary>
    Private ReadOnly Property sampleIntervalMode() As Integer Implements IDevice.sampleIntervalMode
        Get
            Return Me._sampleIntervalMode
        End Get
    End Property

    Public Property SampleInterval() As Double Implements IDevice.SampleInterval
        Get
            Return GetSampleInterval()
        End Get
        Set(ByVal value As Double)
            Me._sampleInterval = value
            ' Converts the interval into clock ticks per sample, for example 0.001 s × 60,000,000
            ' ÷ 1 = 60000, or 15000 at decimation 4. CInt rounds to the nearest integer. A result
            ' outside 375–65535, such as 120000 from 0.002 s, is ignored by BurstRateDivider, and
            ' the reported interval stays at its old value.
            Me.BurstRateDivider = CInt(value * Me._baseClockFrequency / Me._decimationFactor)
        End Set
    End Property

    Public ReadOnly Property SampleIntervalRange() As Range(Of Double) Implements IDevice.SampleIntervalRange
        Get

        End Get
    End Property
    ' decimation factor for averaging
    Public Property DecimationFactor() As Integer Implements IDevice.DecimationFactor
        Get
            Return Me._decimationFactor
        End Get
        Set(ByVal value As Integer)
            ' Only the upper bound is enforced: 600 becomes 512, while zero or negative values are
            ' stored as given.
            If value <= Me._maxDecimationFactor Then
                Me._decimationFactor = value
            Else
                Me._decimationFactor = Me._maxDecimationFactor
            End If
        End Set
    End Property
    Public Property BurstRateDivider() As Integer
        Get
            Return Me._burstrateDivider
        End Get
        Set(ByVal value As Integer)
            ' An out-of-range value leaves the divider unchanged and raises no error, so reading
            ' the property back is the only way to see whether a value was accepted.
            If Me._burstRateDividerRange.ContainsValue(value) Then
                Me._burstrateDivider = value
            End If

        End Set
    End Property
    Public Property AveragingCounter() As Integer Implements IDevice.AveragingCounter
        Get
            Return Me._averagingCounter
        End Get
        Set(ByVal value As Integer)
            ' For example 40000 is stored as 32767; smaller values, including zero and negatives,
            ' are kept unchanged.
            If value <= Me._maxAveragingCounter Then
                Me._averagingCounter = value
            Else

                Me._averagingCounter = Me._maxAveragingCounter
            End If

        End Set
    End Property

    Public ReadOnly Property BaseClockFrequency() As Double Implements IDevice.BaseClockFrequency
        Get
            Return Me._baseClockFrequency
        End Get
    End Property

    Public ReadOnly Property IsRunning() As Boolean Implements IDevice.IsRunning
        Get

        End Get
    End Property

    Public ReadOnly Property StandaloneSupported() As Boolean Implements IDevice.StandaloneSupported
        Get
            Return Me._StandaloneFlag
        End Get
    End Property

    Public ReadOnly Property EthernetSupported() As Boolean Implements IDevice.EthernetSupported
        Get
            Return Me._ethernetSupportedFlag
        End Get
    End Property

    Public Property SyncSupported() As Boolean
        Get
            Return Me._syncSupportedFlag
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Public Property SerialNumber() As List(Of String) Implements IDevice.SerialNumber
        Get
            Return Me._serialNumber
        End Get
        Set(ByVal value As List(Of String))
            Me._serialNumber = value
        End Set

    End Property

    Public Property Status() As Integer Implements IDevice.Status
        Get
            Return Me._status
        End Get
        Set(ByVal value As Integer)
            Me._status = value
        End Set
    End Property


    Public ReadOnly Property Key() As String Implements IDevice.Key
        Get
            ' The device is queried only while no key is cached, so an empty answer leads to a
            ' fresh query on the next read.
            If Me._key = "" Then
                Me._key = GetKey()
            End If
            Return Me._key
        End Get
    End Property

    Public ReadOnly Property ModelNumber() As String Implements IDevice.ModelNumber
        Get
            Return _ModelNumber
        End Get
    End Property

    Public Property FirmwareRev() As String Implements IDevice.FirmwareRev
        Get
            Return Me._firwareRev
        End Get
        Set(ByVal value As String)
            Me._firwareRev = value
        End Set
    End Property

    Public ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
        Get
            Return Me._HardwareRev
        End Get
    End Property
    Dim _Channels As List(Of IChannel)
    Public ReadOnly Property Channels() As System.Collections.Generic.List(Of WindowsApplication1.Pribero.Channels.IChannel) Implements IDevice.Channels
        Get
            ' Callers get a new list, so adding to or removing from it does not change this
            ' device's channel list.
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property

    Public ReadOnly Property RecordOnPUSupported() As Boolean Implements IDevice.RecordOnPUSupported
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Private, so it is reached only through IDevice and through the SampleInterval getter.
    ''' </summary>
    Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
        Dim computedInterval As Double = 0.0

        Try
            ' The Integer product is divided as a Double: 60000 × 1 ÷ 60,000,000 = 0.001 s. The
            ' largest product allowed, 65535 × 512, still fits in an Integer. Any exception leaves
            ' the result at 0.0.
            computedInterval = CDbl(Me._burstrateDivider * Me._decimationFactor / Me._baseClockFrequency)

        Catch ex As Exception
            Dim message As String = ex.Message
        End Try
        Return computedInterval
    End Function
    Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
    End Function


    ''' <summary>
    ''' Writes the bytes of a fixed three-character command, waits, then reads up to 16 bytes back
    ''' into the same buffer. The result is built from responseString by the checks below.
    ''' </summary>
    Private Function GetKey() As String


        Dim responseString As String = vbNullChar + "A4"
        Dim responseChars As Byte()
        responseChars = Encoding.ASCII.GetBytes(responseString)
        _Connection.Connect()

        ' ASCII encodes each character as one byte, so the character count from Len equals the
        ' byte count written.
        _Connection.Write(responseChars, 0, Len(responseString))

        ' Gives the device 100 ms before Read is called.
        Thread.Sleep(100)
        _Connection.Read(responseChars, 0, 16)

        If Len(responseString) >= 16 Then
            Try


                ' Takes the 16 characters right after the first "A4". If "A4" is absent, IndexOf
                ' returns -1 and the substring starts at index 1. If fewer than 16 characters
                ' follow, Substring throws and the result becomes empty.
                Dim i As Integer = responseString.IndexOf("A4")
                responseString = responseString.Substring(i + 2, 16)

            Catch ex As Exception
                responseString = ""


            End Try
        Else
            responseString = ""
        End If
        ' Reached on both the extraction and the empty path. Exceptions from Connect, Write or
        ' Read are not caught here and go up to the Key caller.
        _Connection.Disconnect()



        Return responseString

    End Function

    Function SendCommandWithEcho(ByVal command As String, ByVal waitTime As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho
        MsgBox(" SendCommandWithEcho is not implemented yet")
    End Function
End Class
End Namespace
