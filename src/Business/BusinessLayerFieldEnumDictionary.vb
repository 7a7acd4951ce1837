' Maps field names to enum values, substituting the entry stored under "CUSTOM_FIELD" for any name
' that was never added.
Namespace Business

    Public Class BusinessLayerFieldEnumDictionary

        Private _EnumValues As Dictionary(Of String, [Enum])

        Public Sub New(ByVal Capacity As Integer)
            _EnumValues = New Dictionary(Of String, [Enum])(Capacity)
        End Sub

        Private Function GetEnum(ByVal FieldName As String) As [Enum]
            Dim eReturn As [Enum]
            If _EnumValues.ContainsKey(FieldName) Then
                eReturn = _EnumValues.Item(FieldName)
            Else
                ' If "CUSTOM_FIELD" itself was never added, this lookup throws
                ' KeyNotFoundException.
                eReturn = _EnumValues.Item("CUSTOM_FIELD")
            End If
            Return eReturn
        End Function

        Friend Default ReadOnly Property Item(ByVal FieldName As String) As [Enum]
            Get
                Return GetEnum(FieldName)
            End Get
        End Property

        Public Sub Add(ByVal FieldName As String, ByVal Value As [Enum])
            ' Adding a name twice throws ArgumentException, so each field name maps to exactly one
            ' value.
            _EnumValues.Add(FieldName, Value)
        End Sub

    End Class

End Namespace
