' Holds the settings that link a business object to its parent: the parent type's name as a
' string, the parent's primary key field names and the child's foreign key field names, exposed
' through the relationship interface. Clone produces a new instance with the same three values.
Imports System.ComponentModel
Imports System.Drawing.Design
Namespace Business

    ''' <summary>
    ''' Converter and editor are named by assembly-qualified strings, so designers resolve them at
    ''' design time rather than through a compile-time reference.
    ''' </summary>
    <TypeConverter("VelmeNex.StrataFrame.Extensibility.BusinessParentRelationshipTypeConverter, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7"), Editor("VelmeNex.StrataFrame.Extensibility.BusinessParentRelationshipEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", GetType(UITypeEditor))> _
    Public Class BusinessParentRelationship : Implements IBusinessParentRelationship

#Region " Properties "

        Public Property ParentBusinessObjectType() As String Implements IBusinessParentRelationship.ParentBusinessObjectType
            Get
                Return _ParentBusinessObjectType
            End Get
            Set(ByVal Value As String)
                _ParentBusinessObjectType = Value
            End Set
        End Property
        Private _ParentBusinessObjectType As String = ""

        Public Property ParentPrimaryKeyField() As String() Implements IBusinessParentRelationship.ParentPrimaryKeyField
            Get
                Return _ParentPrimaryKeyField
            End Get
            Set(ByVal Value As String())
                _ParentPrimaryKeyField = Value
            End Set
        End Property
        ''' <summary>
        ''' Starts as Nothing, as does the foreign key array, until assigned.
        ''' </summary>
        Private _ParentPrimaryKeyField As String()

        Public Property ForeignKeyField() As String() Implements IBusinessParentRelationship.ForeignKeyField
            Get
                Return _ForeignKeyField
            End Get
            Set(ByVal Value As String())
                _ForeignKeyField = Value
            End Set
        End Property
        Private _ForeignKeyField As String()

#End Region ' End Properties

#Region " Methods "

        Public Function Clone() As IBusinessParentRelationship Implements IBusinessParentRelationship.Clone
            ' Arrays are assigned by reference, so the clone shares the original's arrays;
            ' changing an element in one shows in the other.
            Return New BusinessParentRelationship With {.ForeignKeyField = _ForeignKeyField, .ParentBusinessObjectType = _ParentBusinessObjectType, .ParentPrimaryKeyField = _ParentPrimaryKeyField}
        End Function

#End Region ' End Methods

    End Class
End Namespace
