Namespace Security
    ''' <summary>
    ''' The current user and the defaults used when a permission is refused.
    ''' </summary>
    Public NotInheritable Class SecurityBasics
        ''' <summary>
        ''' Gets or sets the current user; the default user is granted every permission.
        ''' </summary>
        Public Shared Property CurrentUser As New SecurityUser()

        ''' <summary>
        ''' Gets or sets the text shown when a permission is refused without a message of its own.
        ''' </summary>
        Public Shared Property DefaultBlockedMsg As String = "You do not have permission to access this item."

        ''' <summary>
        ''' Gets or sets the localization key of the default blocked message.
        ''' </summary>
        Public Shared Property DefaultBlockedMsgKey As String = "SecurityBasics_DefaultBlockedMsg"

        ''' <summary>
        ''' Gets or sets the character that replaces the blocked characters of a masked field.
        ''' </summary>
        Public Shared Property BlockedReplacementCharacter As Char = "*"c

        ''' <summary>
        ''' Gets or sets the pattern of the characters masked in a blocked field.
        ''' </summary>
        Public Shared Property BlockedReplacementRegex As String = "."
    End Class
End Namespace
