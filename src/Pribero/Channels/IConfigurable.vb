Namespace Pribero.Channels

''' <summary>
''' Interface for channels that have a configurable startup state
''' </summary>
Public Interface IConfigurable
    ''' <summary>
    ''' Toggles the state of this channel from input to output or vice-versa.
    ''' </summary>
    ''' <returns>The new channel object of this conversion</returns>
    Function ChangeType() As Object
End Interface
End Namespace
