Imports Far.Net
Imports js4far

''' <summary>
''' Runs JScript .NET text typed after the js7 prefix: the host calls ProcessJsNet through
''' hPrefixHandler once RegisterPrefixes has registered it, and an empty command or opening from the
''' menu only shows a hint.
''' </summary>
Public Class Js7runner
	Inherits FarNetPlugin
	Sub New()
		bForPluginsMenu = True
		sName = "JS.NET Runner"
		sPrefix = "js7"
	End Sub

	''' <summary>
	''' Held in a field so the same delegate instance is given to both RegisterPrefix and
	''' UnregisterPrefix.
	''' </summary>
	Dim hPrefixHandler As New HandlerWithOneArg(AddressOf ProcessJsNet)

	Protected Sub ProcessJsNet(ByVal Command As String)
		If Command = "" Then
			Far.Msg("Use command js7:<program>|<filename> to execute js.net programs")
		Else
			With New JS7(Far, Command)
				.Execute()
			End With
		End If
	End Sub

	Public Overrides Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
		Far.Msg("Use prefix js7: to execute js.net programs")
	End Sub

	Public Overrides Sub RegisterPrefixes()
		Far.RegisterPrefix(sPrefix, hPrefixHandler)
	End Sub

	Public Overrides Sub UnRegisterPrefixes()
		If hPrefixHandler IsNot Nothing Then
			Far.UnregisterPrefix(hPrefixHandler)
		End If
	End Sub

End Class
