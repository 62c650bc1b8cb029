Imports Far.Net
Public Class Hello2FromNet
    Inherits FarNetPlugin
    Sub New()
        bForEditor = true
        bForPanel = true
        sName = "Hello from VB.NET, ###!!"
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Each read swaps the ### placeholder in sName for the current user name, so "Hello
            ' from VB.NET, ###!!" becomes "Hello from VB.NET, Alice!!" for user Alice.
            Return sName.Replace("###", Environment.UserName)
        End Get
    End Property

    Public Overrides Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
        ' Ignores anItem and shows the current local date and time, with From wrapped into the
        ' second argument, so From = 2 gives ".NET (2)".
        oFar.Msg("Now is " & DateTime.Now, ".NET (" & From & ")")
    End Sub

    Dim hPrefixHandler As HandlerWithOneArg = Nothing

    Public Overrides Sub RegisterPrefixes()
    End Sub

    Public Overrides Sub UnRegisterPrefixes()
    End Sub

    Private Sub ProcessPrefix(ByVal Command As String)
    End Sub
End Class
