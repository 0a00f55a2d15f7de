' Generic inclusive interval over any IComparable type, used to test whether a value or another
' range lies between Minimum and Maximum.
Namespace Pribero
Public Class Range(Of T As IComparable)
    Public Minimum As T
    Public Maximum As T
    Public Sub New()
    End Sub
    Public Sub New(ByVal Min As T, ByVal Max As T)
        minimum = Min
        maximum = Max
    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("[{0} - {1}]", Me.Minimum, Me.Maximum)
    End Function
    Public Function IsValid() As Boolean
        Return Me.Minimum.CompareTo(Me.Maximum) <= 0
    End Function
    Public Function ContainsValue(ByVal value As T) As Boolean
        ' Both ends count, so [375, 65535] contains 375 and 65535 but not 374. An inverted range
        ' contains nothing.
        Return (Me.Minimum.CompareTo(value) <= 0) And (value.CompareTo(Me.Maximum) <= 0)
    End Function
    Public Function ContainsRange(ByVal range As Range(Of T)) As Boolean
        Return Me.IsValid() And range.IsValid() And Me.ContainsValue(range.Minimum) And Me.ContainsValue(range.Maximum)
    End Function
End Class
End Namespace
