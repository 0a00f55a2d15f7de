Namespace Pribero
''' <summary>
''' Every WelroVan device can save its configuration between usages.
''' </summary>
Public Interface IWelrovan

    ''' <summary>
    ''' Gets or sets the Codaspar directory.
    ''' </summary>
    Property CodasparDirectory() As String
    ''' <summary>
    ''' DefaultCodasparFilename is read-only, while CodasparDirectory and DllName can be set freely.
    ''' </summary>
    ReadOnly Property DefaultCodasparFilename() As String
    Property WelrovanAppName() As String
    Property AppDirectory() As String
    ReadOnly Property DllRange() As Range(Of Integer)
    Property DllName() As String

End Interface

End Namespace
