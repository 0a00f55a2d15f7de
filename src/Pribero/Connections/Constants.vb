' Holds fixed connection settings: a manufacturer string, a default data-buffer size and a command
' timeout.
Namespace Pribero.Connections
Friend NotInheritable Class Constants

	Public Const Manufacturer       As String = "Pribero Instruments, Inc"
	Public Const DEFAULT_DATA_BUFFER_SIZE  As Integer = 1000000
    Public Const COMMAND_TIMEOUT  As Integer = 10000
End Class
End Namespace
