' Defines two exceptions: ErrnoException carries an integer error number and adds it to its
' message, while VersionException carries no extra data.
Namespace Pribero
Public Class ErrnoException
    Inherits Exception
    Public Sub New(ByVal _errno As Integer)
        m_errno = _errno
    End Sub
    ReadOnly Property Errno() As Integer
        Get
            Return m_errno
        End Get
    End Property

    ''' <summary>
    ''' Appends a second line such as "Errno: 5" after the base message.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return String.Format("{0}" & System.Environment.NewLine & "Errno: {1}",
                        MyBase.Message, m_errno)
        End Get
    End Property
    Private m_errno As Integer
    Private Sub New()
        MyBase.New()
    End Sub
End Class


Public Class VersionException
    Inherits Exception
    Public Sub New()
        MyBase.New()
    End Sub
End Class

End Namespace
