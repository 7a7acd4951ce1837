Namespace Security
    ''' <summary>
    ''' What a permission lets the user do. Names that mean the same outcome share one value.
    ''' </summary>
    Public Enum PermissionAction
        ''' <summary>The permission is granted: the user may view, delete or edit.</summary>
        Grant = 0
        ''' <summary>The same value as Grant.</summary>
        Allow = 0
        ''' <summary>The same value as Grant.</summary>
        AllowInput = 0
        ''' <summary>The user may see a field but not edit it.</summary>
        DeniedReadOnly = 1
        ''' <summary>The permission is refused.</summary>
        Deny = 2
        ''' <summary>The same value as Deny.</summary>
        DeniedFull = 2
    End Enum
End Namespace
