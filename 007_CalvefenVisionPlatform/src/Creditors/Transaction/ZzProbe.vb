Namespace Creditors.Transaction
 Friend Module ZzProbe
 Sub Probe()
 Dim x As Integer = NoSuchThing.Foo
 End Sub
 End Module
End Namespace
