''' <summary>
''' Holder of the run parameters; Globals creates one instance, no job calls a member yet.
''' </summary>
Public Class ClsParameters
End Class
