Namespace Pribero.Channels
Public Enum InputConfiguration
    SingleEnded
    Differential
End Enum

''' <summary>Defines the direction of an Input or Output device.</summary>
Public Enum IODirection
    [Input]
    Output
    Both
    READ = 0
End Enum

Public Enum OversamplingMethod
    Average
    Maximum
    Minimum
    RMS
    Frequency
    ''' <summary>
    ''' LastPoint is 8, so values 5 to 7 are skipped and the values are not contiguous.
    ''' </summary>
    LastPoint = 8
End Enum

Public Enum TCType
    B
    E
    J
    K
    R
    S
    T
    N
End Enum
End Namespace
