Namespace UI
    ''' <summary>
    ''' A control whose texts Localization.SetLocalizationOnControl replaces with localized texts.
    ''' </summary>
    Public Interface ILocalizable
    End Interface
End Namespace
