Namespace Business
    ''' <summary>
    ''' Which bound fields are checked for field-level security; WhenPermissionKeySet checks the
    ''' fields listed in FieldPermissionKeys.
    ''' </summary>
    Public Enum CheckFieldSecurityType
        UseFieldPermissionKeysList = 0
        WhenPermissionKeySet = UseFieldPermissionKeysList
        SecureAllFields = 1
        NoFieldSecurity = 2
    End Enum
End Namespace
