' Models a DI-710 acquisition unit reached over USB or TCP, for the acquisition code through
' IDevice and for launching the legacy software through IWelrovan. The constructor that takes a
' connection checks its concrete type and fills in the matching model string, DLL number range,
' program and calibration-file names. The serial number and key are fetched on first read and
' cached. The serial number comes from a raw query on the USB serial port. The sample interval is
' derived from the burst-rate divider times the decimation factor over the base clock, and the
' setters for these limit their values.
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Channels

Namespace Pribero.Devices
   ''' <summary>
   ''' Describes the DI-710 over USB or TCP. IWelrovan supplies the directories, file names and dll
   ''' range used by the legacy acquisition software.
   ''' </summary>
   Public Class DI710
      Implements IDevice, IWelrovan

      Friend Const ModelName As String = "DI-710"


#Region "Property Variables"
      Private _Description As String
      Private _Running As Boolean
      ''' <summary>
      ''' Typed as the IConnection interface so either transport fits; members that need
      ''' USB-specific calls test for UsbConnection and cast first.
      ''' </summary>
      Public WithEvents _Connection As IConnection

#End Region

#Region "Class Variables"
      Friend _commandBuffer() As Byte                  ' Command buffer
      Private _acquiring As Boolean = False            ' Currently Acquiring
      Private _DataBuffer() As Int16                   ' Buffer for short data
      Private _asciData As String = ""                 ' Buffer for scanned data
      ''' <summary>
      ''' Both constructors seed index 0 with an empty string, which the SerialNumber getter takes
      ''' to mean the number has not been read yet.
      ''' </summary>
      Private _serialNumber As List(Of String)         ' List of serial numbers of multiple units
      Private _dllName As String                       ' Name of the dll being communicated to
      Private _ModelNumber As String = ModelName       ' The model ID string
      Friend _status As Integer = 0                     ' Return Code from last operation
      Friend _key As String = ""                       ' Multiple Command Key
      Private _HardwareRev As String = ""              ' Hardware revision of the connected unit
      Private _StandaloneFlag As Boolean = False       ' Standalone supported flag
      Private _firwareRev As String = ""               ' Firmware revision of the connected unit
      Private _ethernetSupportedFlag As Boolean = False  'Flag from key to indicate Ethernet is supported
      Private _syncSupportedFlag As Boolean = False    ' Flag from key to indicate 'sync ' is supported
      ''' <summary>
      ''' Starts empty, and callers only ever get a copy of it through Channels.
      ''' </summary>
      Private _Channels As New List(Of IChannel)
      Private _baseClockFrequency As Double = 60000000.0  ' Base clock frequency of the unit
      Private _sampleInterval As Double = 0.001           ' Time between samples
      Private _decimationFactor As Integer = 1           ' Decimation factor on master sample rate
      Private _burstrateDivider As Integer = 60000 ' Divider for Decimated sample rate
      Friend Const _maxDecimationFactor As Integer = 512       ' Maximum decimation factor
      ''' <summary>
      ''' Both constructors set this to (0, 0); BurstRateDivider only accepts values this range
      ''' contains.
      ''' </summary>
      Friend _burstRateDividerRange As Range(Of Integer) ' Ranges for Sample Interval components (Burst Rate)

      Private _averagingCounter As Integer = 1           ' Turns on averaging
      Private _maxAveragingCounter As Integer = 32767    ' Maximum Averaging Counter value
      Private _sampleIntervalMode As Integer = 1  'Single Sample Interval rate mode= Burst Rate


      ' Multi-Device support
      Private Const DI245_DESCRIPTION_OFFSET As Integer = 1024                        ' Offset into the memstor

      Private _codasparDirectory As String = "" 'Directory this di710 is using for codaspar file
      Private _defaultCodasparFilename As String = "" 'Name of file last loaded for use by user to initialize Codaspar
      Private _welrovanAppName As String = ""
      Private _appDirectory As String = ""
      ''' <summary>
      ''' Filled only by the constructor that takes a connection, and only for TCP or USB
      ''' connections.
      ''' </summary>
      Private _dllRange As New Range(Of Integer)
#End Region
#Region "Constructors"
      ''' <summary>
      ''' Always builds a fresh UsbConnection for this type. Unlike the other constructor it does
      ''' not set the IWelrovan fields or the DLL range, so they stay empty and the model stays
      ''' "DI-710".
      ''' </summary>
      Public Sub New()
         _Connection = New UsbConnection(GetType(DI710))
         _Description = ""
         _Running = False
         _acquiring = False
         _serialNumber = New List(Of String)
         _serialNumber.Add("")
         _dllName = ""
         _burstRateDividerRange = New Range(Of Integer)(0, 0)

      End Sub
      Public Sub New(ByVal myConnection As IConnection)
         _Connection = myConnection
         _Description = ""
         _Running = False
         _acquiring = False
         _serialNumber = New List(Of String)
         _serialNumber.Add("")
         _dllName = ""
         _burstRateDividerRange = New Range(Of Integer)(0, 0)
         ' The concrete connection type picks the variant: TCP gives "DI-710E", DLL numbers
         ' 640–669 and codas710e.bin, while USB gives "DI-710", 1–255 and codas710.bin. Any other
         ' IConnection matches neither branch and leaves these settings at their empty defaults.
         If TypeOf myConnection Is TCPConnection Then
            _dllRange.Maximum = 669
            _dllRange.Minimum = 640
            _welrovanAppName = "di100ant.exe"
            _appDirectory = "newsk710"
            _defaultCodasparFilename = "codas710e.bin"
            _codasparDirectory = "newsk710\drivers"
            _ModelNumber = "DI-710E"
         ElseIf TypeOf myConnection Is UsbConnection Then
            _dllRange.Maximum = 255
            _dllRange.Minimum = 1
            _welrovanAppName = "di100ant.exe"
            _appDirectory = "newsk710"
            _defaultCodasparFilename = "codas710.bin"
            _codasparDirectory = "newsk710\drivers"
            _ModelNumber = ModelName
         End If

      End Sub

#End Region

#Region "Public Methods"


#Region "IDevice Interface properties"

      Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
         Get
            Return _Running
         End Get
      End Property
      Public ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
         Get
            Return _StandaloneFlag
         End Get
      End Property
      Public ReadOnly Property EthernetSupported As Boolean Implements IDevice.EthernetSupported
         Get
            Return _ethernetSupportedFlag
         End Get
      End Property
      Public Property SyncSupported As Boolean
         Get
            Return _syncSupportedFlag
         End Get
         Set(ByVal value As Boolean)

         End Set
      End Property
      Public Property Status As Integer Implements IDevice.Status
         Get
            Return _status
         End Get
         Set(ByVal value As Integer)
            _status = value
         End Set
      End Property
      Public ReadOnly Property Key As String Implements IDevice.Key
         Get
            ' Fetched on first read and cached; if GetKey yields an empty string, the cache stays
            ' empty and every later read calls GetKey again.
            If _key = "" Then
               _key = GetKey()
            End If
            Return _key
         End Get
      End Property
      Public ReadOnly Property ModelNumber As String Implements IDevice.ModelNumber
         Get
            Return _ModelNumber
         End Get
      End Property

      Public Property FirmwareRev As String Implements IDevice.FirmwareRev
         Get
            Return _firwareRev
         End Get
         Set(ByVal value As String)
            _firwareRev = value
         End Set
      End Property
      Public ReadOnly Property HardwareRev As String Implements IDevice.HardwareRev
         Get
            Return _HardwareRev
         End Get
      End Property
      Public Property SerialNumber As List(Of String) Implements IDevice.SerialNumber
         Get
            ' Only a USB connection triggers the query; over TCP the list is returned as stored.
            ' The list must hold at least one entry, because index 0 is read directly.
            If TypeOf _Connection Is UsbConnection Then
               If _serialNumber(0) = "" Then
                  ' A failed or short reply leaves "" in the entry, so the next read queries the
                  ' unit again.
                  _serialNumber(0) = GetSerialNumber()
               End If
            End If
            Return _serialNumber
         End Get
         Set(ByVal value As List(Of String))
            _serialNumber = value
         End Set
      End Property
      Public Property Connection As IConnection Implements IDevice.Connection
         Get
            Return _Connection
         End Get
         Set(ByVal value As IConnection)
            _Connection = value
         End Set
      End Property

      ''' <summary>
      ''' Success is judged by IsConnected after the call, not by Connect returning normally; any
      ''' exception becomes GeneralFailure and is not passed on to the caller.
      ''' </summary>
      Public Function Connect() As StartResultCode
         Try
            _Connection.Connect()
            If _Connection.IsConnected Then
               Return StartResultCode.Success
            Else
               Return StartResultCode.GeneralFailure
            End If
         Catch exc As Exception
            Return StartResultCode.GeneralFailure
         End Try
      End Function

      Public Function Disconnect() As StartResultCode
         Try
            _Connection.Disconnect()
            ' Works like Connect: success requires IsConnected to be False after the call.
            If Not _Connection.IsConnected Then
               Return StartResultCode.Success
            Else
               Return StartResultCode.GeneralFailure
            End If
         Catch exc As Exception
            Return StartResultCode.GeneralFailure
         End Try
      End Function


      ''' <summary>
      ''' Private, so code can reach it only through an IDevice reference.
      ''' </summary>
      Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
         Get
            Return _sampleIntervalMode
         End Get
      End Property
      ''' <summary>
      ''' Reading recomputes the interval from the divider, decimation factor and clock through
      ''' GetSampleInterval; writing only records the value in _sampleInterval.
      ''' </summary>
      Public Property SampleInterval As Double Implements IDevice.SampleInterval
         Get
            Return GetSampleInterval()
         End Get
         Set(ByVal value As Double)
            _sampleInterval = value
         End Set
      End Property
      Public ReadOnly Property SampleIntervalRange As Range(Of Double) Implements IDevice.SampleIntervalRange
         Get

         End Get
      End Property
      Public Property DecimationFactor As Integer Implements IDevice.DecimationFactor
         Get
            Return _decimationFactor
         End Get
         Set(ByVal value As Integer)
            ' Limits only from above: 600 becomes 512, while zero or negative values are stored as
            ' given.
            If value <= _maxDecimationFactor Then
               _decimationFactor = value
            Else
               _decimationFactor = _maxDecimationFactor
            End If
         End Set
      End Property
      Public Property BurstRateDivider As Integer
         Get
            Return _burstrateDivider
         End Get
         Set(ByVal value As Integer)
            ' Values outside the range are dropped without notice and the previous divider is
            ' kept, unlike DecimationFactor and AveragingCounter, which clamp.
            If _burstRateDividerRange.ContainsValue(value) Then

               _burstrateDivider = value
            End If
         End Set
      End Property

      Public Property AveragingCounter As Integer Implements IDevice.AveragingCounter
         Get
            Return _averagingCounter
         End Get
         Set(ByVal value As Integer)
            ' Same rule as DecimationFactor: 40000 becomes 32767, and there is no lower bound.
            If value <= _maxAveragingCounter Then
               _averagingCounter = value
            Else
               _averagingCounter = _maxAveragingCounter

            End If
         End Set
      End Property
      Public ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
         Get
            Return _baseClockFrequency
         End Get
      End Property

      Public Property Description As String
         Get
            ' Reads go through GetDescription rather than returning the _Description written by
            ' the setter.
            Return GetDescription()
         End Get

         Set(ByVal value As String)
            Dim postValue As String = ""

            ' Makes the text exactly 16 characters long: "Pump 3" (6 characters) gets 10 trailing
            ' spaces, and a 20-character text keeps its first 16. A Nothing value throws here on
            ' .Length.
            If value.Length > 16 Then
               postValue = value.Substring(0, 16)
            ElseIf value.Length < 16 Then
               postValue = value & Space(16 - value.Length)
            Else
               postValue = value
            End If

            ' The padded text is written to the unit's flash at offset 1024 before it is cached in
            ' _Description.
            Dim sts As Integer = StoreToFlash(postValue, DI245_DESCRIPTION_OFFSET)
            _Description = postValue
         End Set
      End Property
      Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
         Get

            ' Returns a shallow copy: adding or removing items in the returned list leaves the
            ' device's list unchanged, but the IChannel objects themselves are shared.
            Return New List(Of IChannel)(_Channels)
         End Get
      End Property
      Public ReadOnly Property RecordOnPUSupported As Boolean Implements IDevice.RecordOnPUSupported

         Get
            Return False
         End Get
      End Property

#End Region
      Private Function GetDescription() As String

         Dim sDescription As String = ""
         Return sDescription
      End Function

      Public Function SendCommandWithEcho(ByVal command As String, ByVal waitTime As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho
         MsgBox(" SendCommandWithEcho is not implemented yet")
      End Function
      Private Function GetSerialNumber() As String
         Dim response As String = ""
         Dim sn As String = ""

         ' The query writes a NUL followed by "NZ", waits 50 ms, then takes whatever the serial
         ' port has buffered by then.
         Try
            If TypeOf _Connection Is UsbConnection Then
               response = Chr(0) & "NZ"
               Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(response)
               CType(_Connection, UsbConnection).Write(data, 0, Len(response))
               Threading.Thread.Sleep(50)

               response = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
               If Len(response) >= 12 Then
                  ' 12 chars is ecccected length => get the next 8 digits
                  Try
                     ' Example: a reply made of a NUL, "NZ", "12345678" and one trailing character
                     ' has "NZ" at index 1, so Substring(3, 8) yields "12345678".
                     Dim ind As Integer = response.IndexOf("NZ")
                     ' If "NZ" is missing the result is empty; if it is present but fewer than 8
                     ' characters follow it, Substring throws and the inner Catch also yields "".
                     If ind >= 0 Then response = response.Substring(ind + 2, 8) Else response = ""
                  Catch exc As Exception
                     response = ""
                  End Try
               Else
                  response = ""
               End If
               sn = response
               ' Status 0 marks a completed exchange even when no serial number was found; only an
               ' exception from the write or read sets 2. Non-USB connections return "" and leave
               ' _status as it was.
               _status = 0
            End If
            Return sn
         Catch ex As Exception
            _status = 2
            Return sn
         End Try
      End Function
      Private Function GetKey() As String
      End Function
      Private Function StoreToFlash(ByVal Data As String, ByVal offset As Integer) As Integer
         'Stores Data (ending with Chr(0)) to the EEPROM starting at the 'offset' location
         'Returns -1 for Error, 0 for Success
         On Error GoTo ErrorHandler
         Return 0
ErrorHandler:
         Return -1
      End Function
      Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
         Dim sampleInterval As Double = 0.0
         Dim sampleRate As Double = 0.0

         Try
            ' The product is computed as an Integer before CDbl, so an overflow throws, the Catch
            ' absorbs it and 0.0 is returned. The defaults give 60000 × 1 / 60,000,000 = 0.001 s,
            ' and a decimation factor of 4 gives 0.004 s; the result is a time in seconds.
            sampleRate = (CDbl(_burstrateDivider * _decimationFactor) / (_baseClockFrequency))

         Catch ex As Exception
            Dim msg As String = ex.Message
         End Try
         Return sampleRate
      End Function
      Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
         Dim returnValue As Double = _sampleInterval

         Try

         Catch ex As Exception
            Dim msg As String = ex.Message
         End Try
         Return returnValue
      End Function
      Public Property CodasparDirectory As String Implements IWelrovan.CodasparDirectory
         Get
            Return _codasparDirectory
         End Get
         Set(ByVal value As String)
            _codasparDirectory = value
         End Set
      End Property
      ''' <summary>
      ''' Read-only; only the constructor that takes a connection sets it.
      ''' </summary>
      Public ReadOnly Property DefaultCodasparFilename As String Implements IWelrovan.DefaultCodasparFilename

         Get
            Return _defaultCodasparFilename
         End Get
      End Property
      Public Property WelrovanAppName As String Implements IWelrovan.WelrovanAppName
         Get
            Return _welrovanAppName
         End Get
         Set(ByVal value As String)
            _welrovanAppName = value
         End Set
      End Property

      Public Property AppDirectory As String Implements IWelrovan.AppDirectory
         Get
            Return _appDirectory
         End Get
         Set(ByVal value As String)
            _appDirectory = value
         End Set
      End Property

      ''' <summary>
      ''' Returns the device's own Range object, so changing its Minimum or Maximum through this
      ''' property changes the device's DLL range.
      ''' </summary>
      Public ReadOnly Property DllRange As Range(Of Integer) Implements IWelrovan.DllRange
         Get
            Return _dllRange
         End Get
      End Property

      Public Property DllName As String Implements IWelrovan.DllName
         Get
            Return _dllName
         End Get
         Set(ByVal value As String)
            _dllName = value
         End Set
      End Property
#End Region
   End Class
End Namespace
