Namespace Enumerations
Module modEnumeration
    ''' <summary>
    ''' Initialization Statetype had to be added, to avoid quandaries when proj. is linked in,
    ''' i.e. initialization order.
    ''' </summary>
    Public Enum InitializeEnum As Byte
        ''' <summary>
        ''' The first member is 0, the default for a Byte field, so the state starts as
        ''' NotInitialized.
        ''' </summary>
        NotInitialized
        Initialized
        IsInitializing
    End Enum

End Module
End Namespace
