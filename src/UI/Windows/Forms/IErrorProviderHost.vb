Imports System.Windows.Forms
Imports VelmeNex.StrataFrame.Configuration

Namespace UI.Windows.Forms

  ''' <summary>
  ''' When implemented, it allows other widgets outside of the ones provided
  ''' by the ErrorProvider to utilize the use of it.
  ''' </summary>
  Public Interface IErrorProviderHost

#Region " Methods "

    ''' <summary>
    ''' This method sets the error provider for a hosted control.
    ''' </summary>
    ''' <param name="ctrl">The hosted control</param>
    '''  <param name="errorMessage">The error message to be added to the provider.</param>
    Sub SetErrorProvider(ByVal ctrl As Control, ByVal errorMessage As String)

    ''' <summary>
    ''' This method would return the attached error message
    ''' associated with a hosted control.
    ''' </summary>
    Function GetErrorProvider(ByVal ctrl As Control) As String

#End Region

#Region " Properties "

    ''' <summary>
    ''' This property represents the hosted error provider that would be attached
    ''' control.
    ''' </summary>
    ReadOnly Property ErrorProviderInstance() As ErrorProvider

    ''' <summary>
    ''' Specify if the form will configure an error provider to be used on child controls.
    ''' </summary>
    ReadOnly Property UseErrorProvider() As Boolean

    ''' <summary>
    ''' Specify the rate at which  child's icon will blink (Milliseconds)
    ''' </summary>
    ReadOnly Property ErrorProviderBlinkRate() As Integer

    ''' <summary>
    ''' Specify the style of the blink.
    ''' </summary>
    ReadOnly Property ErrorProviderBlinkStyle() As ErrorBlinkStyle

    ''' <summary>
    '''   Specify the icon to be used.
    ''' </summary>
    ReadOnly Property ErrorProviderIcon() As System.Drawing.Icon

    ''' <summary>
    ''' Specify the location that the icon will be placed.
    ''' </summary>
    ReadOnly Property ErrorProviderIconAlignment() As ErrorIconAlignment

    ''' <summary>
    '''   Specify the icon padding for the error provider.
    ''' </summary>
    ReadOnly Property ErrorProviderIconPadding() As Integer

    ''' <summary>
    '''   Default Text placed in the ReuiredControlsErrorList if not alternative text is supplied.
    ''' </summary>
    ReadOnly Property ErrorProviderRequiredFieldDesc() As String

#End Region

  End Interface

End Namespace
