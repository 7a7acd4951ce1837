Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports VelmeNex.StrataFrame.UI.Windows.Forms

Namespace Business
''' <summary>
''' Internal Only. This Class is NOT available to the developer. It is for internal use only (by the Framework).
''' </summary>
''' <remarks>
''' </remarks>
Public NotInheritable Class BusinessBasics
	Private Sub New()
		' private constructor on class to ensure it's not instanciable
	End Sub

	''' <summary>
	''' Returns the nearest host from ctrl itself upward through Parent; Nothing if none is found or
	''' ctrl is Nothing.
	''' </summary>
	Public Shared Function GetIErrorProviderHost(ByVal ctrl As Control) As IErrorProviderHost

		Dim temp As Control = ctrl
		While temp IsNot Nothing
			Dim host As IErrorProviderHost = TryCast(temp, IErrorProviderHost)
			If host IsNot Nothing Then
				Return host
			End If
			temp = temp.Parent
		End While

		Return Nothing
	End Function

	''' <summary>
	''' The Natural and Expected Method Call for Attached "Primary" BusinessObjects
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Shared Sub DefaultBusinessObjectToFormPrimary(ByVal DesignMode As Boolean, ByRef Item As BusinessLayer, ByVal DesignerHost As IDesignerHost)

		' Only an unset Item is filled, never overwriting one the caller set; ByRef hands the
		' form's primary object back to the caller.
		If (Item Is Nothing) Then
			If DesignMode AndAlso DesignerHost IsNot Nothing Then
				' A root of exactly type BaseForm fails IsSubclassOf, so only derived forms
				' qualify.
				If DesignerHost.RootComponent.GetType.IsSubclassOf(GetType(BaseForm)) Then
					If Not (DesignerHost.RootComponent Is Item) Then
						Dim o As BaseForm = DirectCast(DesignerHost.RootComponent, BaseForm)
						If o.PrimaryBusinessObject IsNot Nothing Then
							' We HAVE a value set
							Item = o.PrimaryBusinessObject
						End If
						o = Nothing
					End If
				End If
			End If
		End If

	End Sub

End Class
End Namespace
