' Assembly-internal new-data delegate, separate from the public delegate of the same name in
' Pribero.Devices.
Namespace Pribero.Connections
Friend Delegate Sub NewDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)
End Namespace
