''' <summary>
''' Holder of shared helper functions; Globals creates one instance, no job calls a member yet.
''' </summary>
Public Class clsDivFnkt
End Class
