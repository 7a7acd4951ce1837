Namespace UI
    ''' <summary>
    ''' Looks up localized texts by key.
    ''' </summary>
    Public NotInheritable Class Localization
        ''' <summary>
        ''' Gets the localized texts by key; the application adds its own. It starts with the texts
        ''' the library shows by key.
        ''' </summary>
        Public Shared ReadOnly Property Texts As New Dictionary(Of String, String) From {
            {"BaseForm_RegistryAccessDenied", "Access to the registry key '{0}' was denied, so the form's size and location were not saved."},
            {Security.SecurityBasics.DefaultBlockedMsgKey, Security.SecurityBasics.DefaultBlockedMsg}}

        ''' <summary>
        ''' Returns the text of a key, or the key itself when it has no text.
        ''' </summary>
        Public Shared Function RetrieveTextValue(ByVal Key As String) As String
            Return RetrieveTextValue(Key, Key)
        End Function

        ''' <summary>
        ''' Returns the text of a key, or DefaultText when the key is empty or has no text.
        ''' </summary>
        Public Shared Function RetrieveTextValue(ByVal Key As String, ByVal DefaultText As String) As String
            Dim Value As String = Nothing
            If String.IsNullOrEmpty(Key) OrElse Not Texts.TryGetValue(Key, Value) Then
                Return DefaultText
            End If
            Return Value
        End Function

        ''' <summary>
        ''' Replaces the text of the control and of each control inside it whose text is a key
        ''' with a localized text.
        ''' </summary>
        Public Shared Sub SetLocalizationOnControl(ByVal Target As ILocalizable)
            Dim TargetControl As Control = TryCast(Target, Control)
            If TargetControl IsNot Nothing Then
                LocalizeControl(TargetControl)
            End If
        End Sub

        Private Shared Sub LocalizeControl(ByVal Target As Control)
            Dim Text As String = RetrieveTextValue(Target.Text, Nothing)
            If Text IsNot Nothing Then
                Target.Text = Text
            End If
            For Each Child As Control In Target.Controls
                LocalizeControl(Child)
            Next
        End Sub
    End Class
End Namespace
