Namespace Win32
    ''' <summary>
    ''' Stores Int32 values under a key of the current user's registry.
    ''' </summary>
    Public Class RegistryRepository
        ''' <summary>
        ''' Gets or sets the key path under HKEY_CURRENT_USER; empty stores nothing.
        ''' </summary>
        Public Property RegistryKey As String = String.Empty

        ''' <summary>
        ''' Reads a value; returns DefaultValue when the key is empty or the value is missing or unreadable.
        ''' </summary>
        Public Function ReadInt32(ByVal ValueName As String, ByVal DefaultValue As Integer) As Integer
            If String.IsNullOrEmpty(RegistryKey) Then
                Return DefaultValue
            End If
            Try
                Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegistryKey)
                    If Key Is Nothing Then
                        Return DefaultValue
                    End If
                    Return CInt(Key.GetValue(ValueName, DefaultValue))
                End Using
            Catch ex As Exception
                Return DefaultValue
            End Try
        End Function

        ''' <summary>
        ''' Writes a value, creating the key when missing. Throws UnauthorizedAccessException when the
        ''' key may not be written.
        ''' </summary>
        Public Sub WriteValue(ByVal ValueName As String, ByVal Value As Integer)
            Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistryKey)
                Key.SetValue(ValueName, Value, Microsoft.Win32.RegistryValueKind.DWord)
            End Using
        End Sub
    End Class
End Namespace
