' Stand-in for the FAR file manager, the host program that loads this plug-in host; FAR itself is not
' rebuilt. It does the host's part of the start: it creates the dispatcher by its ProgId, hands it
' this automation object through Far, runs typed commands until end of input, and then sets Far to
' Nothing. The automation object holds only the members that the project calls; plug-ins run in
' another application domain, so everything it hands out is a MarshalByRefObject that never expires.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO

Module FarHost
    Sub Main()
        Dim automation As New FarObject
        Dim dispatcher As Object = CreateObject("Far.Plugins.NET")
        dispatcher.Far = automation
        automation.Run()
        dispatcher.Far = Nothing
    End Sub
End Module

Public Class HostObject
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' FAR's automation object, as the dispatcher and the plug-ins see it.
''' </summary>
Public Class FarObject
    Inherits HostObject

    Private Const OPEN_PLUGINSMENU As Integer = 1
    Private Const OPEN_EDITOR As Integer = 5

    Private ReadOnly pluginsMenu As New ArrayList
    Private ReadOnly prefixes As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Panel As New Panel
    Private m_Clipboard As String = ""
    Private screens As Integer

    Public Sub Msg(ByVal text As String, Optional ByVal title As String = "")
        Console.WriteLine(If(title = "", text, "[" & title & "] " & text))
    End Sub

    Public Function CreateMessage() As Message
        Return New Message
    End Function

    Public Function SaveScreen() As Integer
        screens += 1
        Return screens
    End Function

    ''' <summary>
    ''' The console keeps what was printed, so there is nothing to put back.
    ''' </summary>
    Public Sub RestoreScreen(ByVal screen As Integer)
    End Sub

    Public Property Clipboard() As String
        Get
            Return m_Clipboard
        End Get
        Set(ByVal value As String)
            m_Clipboard = value
            Console.WriteLine("Clipboard: {0}", value)
        End Set
    End Property

    Public ReadOnly Property Panel() As Panel
        Get
            Return m_Panel
        End Get
    End Property

    Public Function CreatePluginsMenuItem() As PluginsMenuItem
        Return New PluginsMenuItem
    End Function

    Public Sub RegisterPluginsMenuItem(ByVal item As Object)
        pluginsMenu.Add(item)
    End Sub

    Public Sub UnregisterPluginsMenuItem(ByVal item As Object)
        pluginsMenu.Remove(item)
    End Sub

    Public Sub RegisterPrefix(ByVal prefix As String, ByVal handler As Object)
        prefixes(prefix) = handler
    End Sub

    Public Sub UnregisterPrefix(ByVal handler As Object)
        For Each pair As KeyValuePair(Of String, Object) In prefixes
            If pair.Value Is handler Then
                prefixes.Remove(pair.Key)
                Exit For
            End If
        Next
    End Sub

    Public Function CreateObject(ByVal name As String) As Object
        If name = "Menu" Then Return New Menu
        Throw New ArgumentException("No such object: " & name)
    End Function

    ''' <summary>
    ''' Runs the commands typed on standard input, one a line, until its end.
    ''' </summary>
    Public Sub Run()
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            Execute(line)
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>
    ''' Runs one typed command: F11 [editor], cd, cur, sel, or prefix:text. An error thrown by a
    ''' plug-in is printed, as FAR shows it, and the host goes on.
    ''' </summary>
    Private Sub Execute(ByVal line As String)
        Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Try
            Select Case words(0)
                Case "F11"
                    OpenPluginsMenu(If(words.Length > 1 AndAlso words(1) = "editor", OPEN_EDITOR, OPEN_PLUGINSMENU))
                Case "cd"
                    Directory.SetCurrentDirectory(line.Substring(3).Trim())
                Case "cur"
                    m_Panel.CurrentItem = New PanelItem(line.Substring(4).Trim())
                Case "sel"
                    m_Panel.Selection = New PanelSelection(words.Skip(1).ToArray())
                Case Else
                    Dim colon As Integer = line.IndexOf(":"c)
                    Dim handler As Object = Nothing
                    If colon > 0 AndAlso prefixes.TryGetValue(line.Substring(0, colon), handler) Then
                        handler.DefProc(line.Substring(colon + 1))
                    Else
                        Console.WriteLine("Unknown command: {0}", line)
                    End If
            End Select
        Catch ex As Exception
            Console.WriteLine("Error: {0}", ex.Message)
        End Try
    End Sub

    Private Sub OpenPluginsMenu(ByVal from As Integer)
        Dim menu As New Menu
        menu.Title = "Plugin commands"
        For Each item As Object In pluginsMenu
            menu.Items.Add(item.Name)
        Next
        If Not menu.Show() Then Return
        Dim chosen As Object = pluginsMenu(menu.Selected)
        For Each handler As Object In chosen.OnOpen
            handler.DefProc(chosen, from)
        Next
    End Sub
End Class

Public Class Message
    Inherits HostObject

    Private ReadOnly m_Body As New MessageBody

    Public ReadOnly Property Body() As MessageBody
        Get
            Return m_Body
        End Get
    End Property

    Public Sub Show()
        Console.WriteLine(m_Body.Text)
    End Sub
End Class

Public Class MessageBody
    Inherits HostObject
    Public Property Text As String = ""
End Class

''' <summary>
''' An item of FAR's plugins menu; OnOpen holds the handlers called when it is chosen.
''' </summary>
Public Class PluginsMenuItem
    Inherits HostObject
    Public Property Name As String = ""
    Public ReadOnly Property OnOpen As New HandlerList
End Class

Public Class HandlerList
    Inherits HostObject
    Implements IEnumerable

    Private ReadOnly handlers As New ArrayList

    Public Sub Add(ByVal handler As Object)
        handlers.Add(handler)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return handlers.GetEnumerator()
    End Function
End Class

''' <summary>
''' A menu printed on the console; the choice is read from standard input.
''' </summary>
Public Class Menu
    Inherits HostObject

    Public Property Title As String = ""
    Public ReadOnly Property Items As New MenuItems
    Public Property AutoAssignHotkeys As Boolean
    Public Property WrapCursor As Boolean
    Public Property Selected As Integer = -1

    ''' <summary>
    ''' Returns False, with nothing chosen, on an empty line or at end of input.
    ''' </summary>
    Public Function Show() As Boolean
        Console.WriteLine(Title)
        For i As Integer = 0 To Items.Count - 1
            If Items(i).IsSeparator Then
                Console.WriteLine("   --------")
            Else
                Console.WriteLine("{0,2} {1}", i + 1, Items(i).Text)
            End If
        Next
        Dim line As String = Console.ReadLine()
        If String.IsNullOrEmpty(line) Then Return False
        Selected = CInt(line) - 1
        Return True
    End Function
End Class

Public Class MenuItems
    Inherits HostObject

    Private ReadOnly items As New List(Of MenuItem)

    Public Function Add(ByVal text As String) As MenuItem
        Dim item As New MenuItem
        item.Text = text
        items.Add(item)
        Return item
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As MenuItem
        Get
            Return items(index)
        End Get
    End Property
End Class

Public Class MenuItem
    Inherits HostObject
    Public Property Text As String = ""
    Public Property IsSeparator As Boolean
End Class

''' <summary>
''' The active panel, over the process's current folder; as in FAR, the current item is ".." until
''' another is chosen.
''' </summary>
Public Class Panel
    Inherits HostObject

    Friend CurrentItem As New PanelItem("..")
    Friend Selection As New PanelSelection(New String() {})

    Public ReadOnly Property Current() As PanelItem
        Get
            Return CurrentItem
        End Get
    End Property

    Public ReadOnly Property Selected() As PanelSelection
        Get
            Return Selection
        End Get
    End Property
End Class

Public Class PanelSelection
    Inherits HostObject

    Private ReadOnly items() As PanelItem

    Public Sub New(ByVal names() As String)
        items = Array.ConvertAll(names, Function(name) New PanelItem(name))
    End Sub

    Public ReadOnly Property Size() As Integer
        Get
            Return items.Length
        End Get
    End Property

    Public Function Item(ByVal index As Integer) As PanelItem
        Return items(index)
    End Function
End Class

Public Class PanelItem
    Inherits HostObject

    Private ReadOnly m_Name As String

    Public Sub New(ByVal name As String)
        m_Name = name
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property IsFolder() As Boolean
        Get
            Return m_Name = ".." OrElse Directory.Exists(m_Name)
        End Get
    End Property
End Class
