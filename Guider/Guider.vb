Imports Far.Net

Public Class Guider
	Inherits FarNetPlugin

    ''' <summary>
    ''' One handler instance is created per plugin object, so the reference given to RegisterPrefix
    ''' is the same one later passed to UnregisterPrefix.
    ''' </summary>
    Dim hPrefixHandler As HandlerWithOneArg = New HandlerWithOneArg(New FarOnPrefixDelegate(AddressOf GuidToClipboard))

    Public Sub New()
        Me.bForEditor = True
        Me.bForPanel = True
        Me.bForPluginsMenu = True
        Me.sName = "GUIDer"
        Me.sPrefix = "guid"
    End Sub

    Protected Sub GuidToClipboard(ByVal text As String)
        Far.Clipboard = GetGuid(text).ToString()
    End Sub

    Public Function GetGuid(ByVal text As String) As System.Guid
        ' Lowercasing makes the match case-insensitive, so "Empty" or "EMPTY" yields the all-zero
        ' value; any other text, including "", gives a fresh one.
        If text.ToLower = "empty" Then
            GetGuid = System.Guid.Empty
        Else
            GetGuid = System.Guid.NewGuid()
        End If
    End Function

    Public Overrides Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
        ' An empty argument always selects a new identifier; the message then reads the value back
        ' from the clipboard.
        GuidToClipboard("")
        Far.Msg(Far.Clipboard, Name)
    End Sub

    Public Overrides Sub RegisterPrefixes()
        Far.RegisterPrefix(sPrefix, hPrefixHandler)
    End Sub

    Public Overrides Sub UnRegisterPrefixes()
        If Not hPrefixHandler Is Nothing Then
            Far.UnregisterPrefix(hPrefixHandler)
        End If
    End Sub

End Class
