Namespace Security
    ''' <summary>
    ''' What happens when a permission is refused. Names that mean the same outcome share one value.
    ''' </summary>
    Public Enum DeniedActions
        ''' <summary>No message is shown.</summary>
        FailSilently = 0
        ''' <summary>No message is shown.</summary>
        FailWithLogging = 1
        ''' <summary>BlockedMessageOrKey is shown as text, or the default blocked message when it is empty.</summary>
        FailWithCustomMessage = 2
        ''' <summary>The same value as FailWithCustomMessage.</summary>
        Message = 2
        ''' <summary>BlockedMessageOrKey is a localization key, or the default key when it is empty.</summary>
        FailWithCustomMessageKey = 3
        ''' <summary>The same value as FailWithCustomMessageKey.</summary>
        Localization = 3
        ''' <summary>A field's text is masked with the blocked replacement character.</summary>
        Asterisk = 4
    End Enum
End Namespace
