Imports Far.Net
Public Class HelloFromNet
    Inherits FarNetPlugin
    Sub New()
        bForPluginsMenu = true
        sName = "Hello from VB.NET, ###!"
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Fills the ### placeholder on every read, leaving sName itself unchanged, so the
            ' stored template keeps working later.
            Return sName.Replace("###", Environment.UserName)
        End Get
    End Property

    Public Overrides Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
        ' Passes the resolved Name and a From-tagged second argument, so From = 1 gives ".NET
        ' (1)"; anItem is not used.
        oFar.Msg(Name, ".NET (" & From & ")")
    End Sub

    Dim hPrefixHandler As HandlerWithOneArg = Nothing

    Public Overrides Sub RegisterPrefixes()
    End Sub

    Public Overrides Sub UnRegisterPrefixes()
        ' The Nothing check keeps Far.UnregisterPrefix from being called when hPrefixHandler holds
        ' no handler.
        If Not hPrefixHandler Is Nothing Then
            Far.UnregisterPrefix(hPrefixHandler)
        End If
    End Sub
End Class
