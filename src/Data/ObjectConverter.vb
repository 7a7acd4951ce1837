Namespace Data
    ''' <summary>
    ''' Converts field values to the type of the property they are written to.
    ''' </summary>
    Public NotInheritable Class ObjectConverter

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Converts Value to DestinationType: Nothing and DBNull become the type's default, a
        ''' string or number becomes an enum member, anything else goes through Convert.
        ''' </summary>
        Public Shared Function ConvertValue(ByVal Value As Object, ByVal DestinationType As Type) As Object
            If Value Is Nothing OrElse Value Is DBNull.Value Then
                Return If(DestinationType.IsValueType, Activator.CreateInstance(DestinationType), Nothing)
            ElseIf DestinationType.IsInstanceOfType(Value) Then
                Return Value
            ElseIf DestinationType.IsEnum Then
                If TypeOf Value Is String Then
                    Return [Enum].Parse(DestinationType, CStr(Value), True)
                End If
                Return [Enum].ToObject(DestinationType, Value)
            End If
            Return Convert.ChangeType(Value, DestinationType)
        End Function
    End Class
End Namespace
