Imports System.ComponentModel

Namespace Business
    ''' <summary>
    ''' The component every business object derives from; it declares the members forms and bound
    ''' controls call without knowing the business object's type.
    ''' </summary>
    Public MustInherit Class BusinessLayerBase
        Inherits Component

        ''' <summary>
        ''' Gets or sets the relationship to the parent business object.
        ''' </summary>
        Public MustOverride Property ParentRelationship() As IBusinessParentRelationship

        ''' <summary>
        ''' Gets the primary key fields of the table.
        ''' </summary>
        Public MustOverride ReadOnly Property PrimaryKeyFields() As String()

        ''' <summary>
        ''' Adds a control to the business object's bound controls.
        ''' </summary>
        Public MustOverride Sub AddToListOfBoundControls(ByVal Control As UI.Windows.Forms.IBusinessBindable)

        ''' <summary>
        ''' Removes a control from the business object's bound controls.
        ''' </summary>
        Public MustOverride Sub RemoveFromListOfBoundControls(ByVal Control As UI.Windows.Forms.IBusinessBindable)

        ''' <summary>
        ''' Gets the description of a field.
        ''' </summary>
        Public MustOverride Function GetFieldDescription(ByVal FieldName As String) As String
    End Class
End Namespace
