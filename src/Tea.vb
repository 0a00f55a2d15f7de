''' <summary>
''' Tiny Encryption Algorithm (TEA) mix of two 32-bit values with a fixed key. Used to fold device
''' serial numbers into one value for the sync group folder name (Form1.7 CreateSyncGroupFolderName).
''' </summary>
Public Class Tea

    Private Const DELTA As ULong = &H9E3779B9UL
    Private Const MASK As ULong = &HFFFFFFFFUL
    Private Const ROUNDS As Integer = 32
    Private ReadOnly _key() As ULong = {&H57656C72UL, &H6F56616EUL, &H44617368UL, &H626F6172UL}

    ''' <summary>
    ''' Encrypts the pair (value1, value2) with 32 TEA rounds and returns both halves of the result
    ''' folded together with Xor. The same pair always gives the same value.
    ''' </summary>
    Public Function EncryptValues(ByVal value1 As Integer, ByVal value2 As Integer) As Integer
        Dim v0 As ULong = BitConverter.ToUInt32(BitConverter.GetBytes(value1), 0)
        Dim v1 As ULong = BitConverter.ToUInt32(BitConverter.GetBytes(value2), 0)
        Dim sum As ULong = 0
        Try
            For i As Integer = 1 To ROUNDS
                sum = (sum + DELTA) And MASK
                v0 = (v0 + ((((v1 << 4) And MASK) + _key(0)) Xor (v1 + sum) Xor ((v1 >> 5) + _key(1)))) And MASK
                v1 = (v1 + ((((v0 << 4) And MASK) + _key(2)) Xor (v0 + sum) Xor ((v0 >> 5) + _key(3)))) And MASK
            Next
            Return BitConverter.ToInt32(BitConverter.GetBytes(CUInt(v0 Xor v1)), 0)
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return value2
        End Try
    End Function

End Class
