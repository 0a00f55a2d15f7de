Namespace Pribero

''' <summary>
''' Channel settings are stored as raw bytes, and thermocoupleType is a Byte rather than a TCType,
''' so callers convert the values themselves.
''' </summary>
Public Interface IWelrovanChannel

    ''' <summary>
    ''' Serves as an X-mark indicating this physical channel has been moved to a new position
    ''' </summary>
    Property changedFlag() As Boolean

    ''' <summary>
    ''' Gets or sets the slope associated with the window min to max.
    ''' </summary>
    Property windowSlope() As Single
    ''' <summary>
    ''' This pairs with windowSlope as a Single, while the EU pair is Double, so mixing the two
    ''' promotes the result to Double.
    ''' </summary>
    Property windowOFfset() As Single
    ''' <summary>
    ''' Gets or sets the multiplier for the End-User scaling.
    ''' </summary>
    Property euSlope() As Double
    ''' <summary>
    ''' Gets or sets the offset for the End-User scaling.
    ''' </summary>
    Property euOffset() As Double
    ''' <summary>
    ''' Gets or sets the End-User units to report.
    ''' </summary>
    Property engineeringUnits() As String
    ''' <summary>
    ''' Gets or sets the Input channel number.
    ''' </summary>
    Property physicalChannel() As Byte
    ''' <summary>
    ''' Gets or sets the input range of this channel. e.g. +-5V
    ''' </summary>
    Property mvFullScale() As Byte

    ''' <summary>
    ''' Gets or sets the gain index. PGA Setttings. e.g. 0x01 = 2x index in view.
    ''' </summary>
    Property gGainIndex() As Byte
    ''' <summary>
    ''' Gets or sets the analog input mode.
    ''' MODE_MASK = 0x07
    ''' SET 1x000xx - Differential Input
    ''' ADJ_MODE_MASK = 0x10
    ''' </summary>
    Property acquisitionMode() As Byte

    ''' <summary>
    ''' Gets or sets the thermocouple type name. e.g. THERMOCOUPLE_K
    ''' </summary>
    Property thermocoupleType() As Byte
    ''' <summary>
    ''' Range and gain each have their own flag, so either one can be marked without the other.
    ''' </summary>
    Property useNewRangeFlag() As Boolean
    Property useNewGainFlag() As Boolean

End Interface

End Namespace
