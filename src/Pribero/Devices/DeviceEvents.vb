' Public gap and new-data event delegates, each taking a sender and plain EventArgs.
Namespace Pribero.Devices
Public Delegate Sub GapEventHandler(ByVal sender As Object, ByVal e As EventArgs)
Public Delegate Sub NewDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)
End Namespace
