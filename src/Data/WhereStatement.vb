Namespace Data

    ''' <summary>
    ''' How a WhereStatement compares its fields with its values. Each name means the same: the fields
    ''' equal one of the value tuples.
    ''' </summary>
    Public Enum WhereStatementTypeOptions
        ''' <summary>The fields equal one of the value tuples.</summary>
        Equal = 0
        ''' <summary>The same as Equal.</summary>
        [In] = Equal
        ''' <summary>The same as Equal.</summary>
        IsInNumericList = Equal
        ''' <summary>The same as Equal.</summary>
        PrimaryKeyEquals = Equal
    End Enum

    ''' <summary>
    ''' One WHERE condition: the fields equal one of the value tuples. Values holds the tuples one after
    ''' another in field order, so with fields (A, B) the values 1, X, 2, Y mean (1, X) or (2, Y). No
    ''' values match no row.
    ''' </summary>
    Public Class WhereStatement

        ''' <summary>
        ''' Creates the condition; Values is kept, not copied, so values added to it later count. Every
        ''' WhereType means the same, so it is not kept.
        ''' </summary>
        Public Sub New(ByVal Fields As String(), ByVal Values As ArrayList, ByVal WhereType As WhereStatementTypeOptions)
            Me.Fields = Fields
            Me.Values = Values
        End Sub

        ''' <summary>Gets the fields compared.</summary>
        Public ReadOnly Property Fields As String()

        ''' <summary>Gets the value tuples, flattened in field order.</summary>
        Public ReadOnly Property Values As ArrayList

    End Class

End Namespace
