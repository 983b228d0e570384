Namespace edokadb


Public Enum LLBLError
    ''' <summary>
    ''' AllOk is the only member, and as value 0 it is also the default of any unassigned LLBLError.
    ''' </summary>
    AllOk = 0
End Enum

End Namespace
