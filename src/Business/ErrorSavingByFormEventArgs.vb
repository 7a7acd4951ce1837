' Gathers the results of saving several business objects: one overall result plus each object's
' own error arguments, keyed by the object. The first result assigned is kept.
Imports System.Collections.Generic
Imports VelmeNex.StrataFrame.Data

Namespace Business
    Public Class ErrorSavingByFormEventArgs : Inherits EventArgs

#Region " Constructors "


        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal Result As SaveUndoResult)
            MyBase.New()
            Me._SaveUndoResult = Result
        End Sub

#End Region ' End Constructors

#Region " Properties "

        Public ReadOnly Property SaveUndoResult() As SaveUndoResult
            Get
                Return Me._SaveUndoResult
            End Get
        End Property
        Private _SaveUndoResult As SaveUndoResult = Nothing

        Public ReadOnly Property ResultsByBusinessObject() As Dictionary(Of BusinessLayer, ErrorSavingEventArgs)
            Get
                Return _ResultsByBusinessObject
            End Get
        End Property
        Private _ResultsByBusinessObject As New Dictionary(Of BusinessLayer, ErrorSavingEventArgs)

#End Region ' End Properties

#Region " Methods "

        Public Sub SetSaveUndoResult(ByVal SaveUndoResult As SaveUndoResult)
            ' Stores the value only while the field still equals Nothing, so a result from the
            ' constructor or an earlier call is not overwritten.
            If Me._SaveUndoResult = Nothing Then
                Me._SaveUndoResult = SaveUndoResult
            End If
        End Sub

        Public Sub AddBusinessObjectResult(ByVal BusinessObject As BusinessLayer, ByVal ErrorEventArgs As ErrorSavingEventArgs)
            ' Dictionary.Add throws if this business object already has an entry.
            Me._ResultsByBusinessObject.Add(BusinessObject, ErrorEventArgs)
        End Sub

#End Region ' End Methods

    End Class
End Namespace
