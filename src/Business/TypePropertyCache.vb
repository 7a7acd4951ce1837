Imports System.Reflection

Namespace Business
    ''' <summary>
    ''' Finds the public properties of controls and business objects by name, caching each lookup
    ''' per type.
    ''' </summary>
    Public NotInheritable Class TypePropertyCache

        Private Shared _Cache As New Dictionary(Of Type, Dictionary(Of String, PropertyInfo))

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the public instance property of the type, or Nothing when it has none of that
        ''' name.
        ''' </summary>
        Public Shared Function GetPropertyInfo(ByVal ObjectType As Type, ByVal PropertyName As String) As PropertyInfo
            Dim reval As PropertyInfo = Nothing
            SyncLock _Cache
                Dim properties As Dictionary(Of String, PropertyInfo) = Nothing
                If Not _Cache.TryGetValue(ObjectType, properties) Then
                    properties = New Dictionary(Of String, PropertyInfo)
                    _Cache.Add(ObjectType, properties)
                End If
                If Not properties.TryGetValue(PropertyName, reval) Then
                    reval = ObjectType.GetProperty(PropertyName, BindingFlags.Public Or BindingFlags.Instance)
                    properties.Add(PropertyName, reval)
                End If
            End SyncLock
            Return reval
        End Function

        ''' <summary>
        ''' Returns the public instance property of the object's type.
        ''' </summary>
        Public Shared Function GetPropertyInfo(ByVal Instance As Object, ByVal PropertyName As String) As PropertyInfo
            Return GetPropertyInfo(Instance.GetType(), PropertyName)
        End Function

        ''' <summary>
        ''' Sets a property of the object.
        ''' </summary>
        Public Shared Sub SetPropertyValue(ByVal Instance As Object, ByVal PropertyName As String, ByVal Value As Object)
            GetPropertyInfo(Instance, PropertyName).SetValue(Instance, Value, Nothing)
        End Sub

        ''' <summary>
        ''' Sets a property of the object to the value formatted with Format; an empty format sets
        ''' the value as it is.
        ''' </summary>
        Public Shared Sub SetPropertyValue(ByVal Instance As Object, ByVal PropertyName As String, ByVal Value As Object, ByVal Format As String)
            If String.IsNullOrEmpty(Format) Then
                SetPropertyValue(Instance, PropertyName, Value)
            Else
                SetPropertyValue(Instance, PropertyName, String.Format("{0:" & Format & "}", Value))
            End If
        End Sub
    End Class
End Namespace
