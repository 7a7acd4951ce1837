Namespace Security
    ''' <summary>
    ''' The user whose permissions forms and business objects check.
    ''' </summary>
    Public Class SecurityUser
        ''' <summary>
        ''' Gets or sets the user's permissions by permission key. Nothing (the default) grants every
        ''' permission; otherwise a key that is not listed is refused.
        ''' </summary>
        Public Property Permissions As Dictionary(Of String, PermissionInfo)

        ''' <summary>
        ''' Returns the user's permission on a key. An empty key secures nothing and is granted.
        ''' </summary>
        Public Function GetPermission(ByVal PermissionKey As String) As PermissionInfo
            Dim Info As PermissionInfo = Nothing
            If Permissions Is Nothing OrElse String.IsNullOrEmpty(PermissionKey) Then
                Return New PermissionInfo()
            ElseIf Permissions.TryGetValue(PermissionKey, Info) Then
                Return Info
            End If
            Return New PermissionInfo With {.Action = PermissionAction.Deny}
        End Function
    End Class
End Namespace
