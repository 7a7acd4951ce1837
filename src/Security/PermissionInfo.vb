Namespace Security
    ''' <summary>
    ''' A user's permission on one permission key.
    ''' </summary>
    Public Class PermissionInfo
        ''' <summary>
        ''' Gets or sets what the permission lets the user do.
        ''' </summary>
        Public Property Action As PermissionAction = PermissionAction.Grant

        ''' <summary>
        ''' Gets or sets what happens when the permission is refused.
        ''' </summary>
        Public Property DenyAction As DeniedActions = DeniedActions.FailWithCustomMessage

        ''' <summary>
        ''' Gets or sets the message, or localization key, shown when the permission is refused; empty
        ''' for the default.
        ''' </summary>
        Public Property BlockedMessageOrKey As String = String.Empty
    End Class
End Namespace
