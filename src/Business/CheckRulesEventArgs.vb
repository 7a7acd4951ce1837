Namespace Business
    ''' <summary>
    ''' Event arguments for CheckRules Event
    ''' </summary>
	Public Class CheckRulesEventArgs
		Inherits EventArgs
	End Class
End Namespace
