Namespace Pribero.Devices
Public Enum StartResultCode
    Success = 0
    ''' <summary>
    ''' GeneralFailure is 1, the same number that IChannel.Initialize uses for failure.
    ''' </summary>
    GeneralFailure
    Busy = 1

End Enum

Public Enum DeviceStatus
    Ready
    Busy
    ConnectionError
    Available = Ready
    Recording = ConnectionError
    Failure = ConnectionError
End Enum

''' <summary>DI-4208 acquisition modes (the same codes as DI4718bxModes).</summary>
Public Enum DI4208AcquisitionMode
    AnalogIn = 0
    dio = &H28
    FrequencyOn = &H65
    CounterOn = &H66
End Enum

Public Enum DI4208DigitalDirections
    Input = 0
End Enum

''' <summary>
''' DI-4208 frequency gain codes, keyed as the FrequencyIn Rate dictionary: 10000 Hz = 3 .. 10 Hz = 12.
''' </summary>
Public Enum DI4208GainIndex
    _10000 = 3
    _5000 = 4
    _2000 = 5
    _1000 = 6
    _500 = 7
    _200 = 8
    _100 = 9
    _50 = 10
    _20 = 11
    _10 = 12
    _FrequencyCounterEnable = &H10
End Enum

''' <summary>
''' DI-4718BX modes: DIO_DIRECTION Or DIO_IN = &amp;H28, DIO_DIRECTION Or DIO_INPUT_WITH_RESET = &amp;H66.
''' </summary>
Public Enum DI4718bxModes
    DIO_DIRECTION = &H20
    DIO_IN = &H8
    DIO_INPUT_WITH_RESET = &H46
    Frequency_IN = &H65
    Frequency_256 = &H10
End Enum

''' <summary>Header FileStorageMode value in which the DI-4718 limits the sample interval.</summary>
Public Enum acquisitionMode
    storageAndViewer = 0
End Enum
End Namespace
