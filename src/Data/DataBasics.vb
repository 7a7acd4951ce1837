Namespace Data

    ''' <summary>
    ''' The registered data sources and small helpers for data values.
    ''' </summary>
    Public NotInheritable Class DataBasics

        Private Shared ReadOnly _DataSources As New DataSourceCollection()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gets the data sources, by DataSourceKey.
        ''' </summary>
        Public Shared ReadOnly Property DataSources() As DataSourceCollection
            Get
                Return _DataSources
            End Get
        End Property

        ''' <summary>
        ''' Returns whether two arrays (such as row versions or BLOB values) have equal elements.
        ''' </summary>
        Public Shared Function CompareArray(ByVal Array1 As Array, ByVal Array2 As Array) As Boolean
            If Array1.Length <> Array2.Length Then
                Return False
            End If
            For Index As Integer = 0 To Array1.Length - 1
                If Not Object.Equals(Array1.GetValue(Index), Array2.GetValue(Index)) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Returns whether two times are equal within SQL Server datetime's precision of 1/300 second,
        ''' so a local time and the same time read back from the server compare equal.
        ''' </summary>
        Public Shared Function CompareDateTime(ByVal Date1 As Date, ByVal Date2 As Date) As Boolean
            Return Math.Abs((Date1 - Date2).TotalSeconds) < 1 / 300
        End Function

        ''' <summary>
        ''' Returns the default value of a type: "" for String, the zero value of a value type, and
        ''' Nothing for other types.
        ''' </summary>
        Public Shared Function GetSystemTypeDefaultValue(ByVal SystemType As Type) As Object
            If SystemType Is GetType(String) Then
                Return String.Empty
            ElseIf SystemType.IsValueType Then
                Return Activator.CreateInstance(SystemType)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Gives every column of a new row, except the ExcludeFields (compared ignoring case), the
        ''' default value of its type. Date columns whose native type is SQL Server datetime or
        ''' smalldatetime, which cannot hold Date.MinValue, get 1 January 1900.
        ''' </summary>
        Public Shared Sub InitializeNewRow(ByVal Row As DataRow, ByVal ExcludeFields As Specialized.StringCollection, ByVal FieldNativeDbTypes As Dictionary(Of String, Integer))
            For Each Column As DataColumn In Row.Table.Columns
                If ExcludeFields.Cast(Of String)().Any(Function(Field) Field.Equals(Column.ColumnName, StringComparison.OrdinalIgnoreCase)) Then
                    Continue For
                End If

                Dim NativeType As Integer
                Dim Value As Object = GetSystemTypeDefaultValue(Column.DataType)
                If Column.DataType Is GetType(Date) AndAlso FieldNativeDbTypes.TryGetValue(Column.ColumnName, NativeType) AndAlso
                    (NativeType = SqlDbType.DateTime OrElse NativeType = SqlDbType.SmallDateTime) Then
                    Value = #1/1/1900#
                End If

                If Value IsNot Nothing Then
                    Row(Column) = Value
                End If
            Next
        End Sub

    End Class

End Namespace
