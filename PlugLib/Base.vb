''' <summary>
''' These signatures fix the argument counts that the adapter classes below expect when the host
''' calls back.
''' </summary>
Public Delegate Sub FarOnPrefixDelegate(ByVal Command As String)
Public Delegate Sub PluginsMenuItemOnOpenDelegate(ByVal anItem As Object, ByVal From As Integer)
Public Delegate Sub EditorOnKeyDelegate(ByVal Editor As Object, ByVal Key As Object)
Public Delegate Sub EditorAfterOpenDelegate(ByVal Editor As Object)

Public Delegate Sub EditorOnMouseDelegate(ByVal Editor As Object, ByVal Mouse As Object)
Public Delegate Sub EditorOnRedrawDelegate(ByVal Editor As Object, ByVal Mode As Integer)
Public Delegate Sub EditorBeforeSaveDelegate(ByVal Editor As Object)
Public Delegate Sub EditorBeforeCloseDelegate(ByVal Editor As Object)

''' <summary>
''' Adapts a one-argument delegate for a COM or late-bound caller: DispId(0) makes DefProc the
''' default member, so the host can invoke the object itself.
''' </summary>
Public Class HandlerWithOneArg
    Inherits MarshalByRefObject
    ' Held by the host across the domain boundary, so its remoting lease must never run out.
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Sub New(ByVal ref As FarOnPrefixDelegate)
        m_delegate = ref
    End Sub
    Sub New(ByVal ref As EditorAfterOpenDelegate)
        m_delegate = ref
    End Sub

    <System.Runtime.InteropServices.DispId(0)> _
    Sub DefProc(ByVal arg1 As Object)
        ' The call is late-bound on Object, so the argument must convert at run time to the
        ' wrapped delegate's parameter type.
        m_delegate.Invoke(arg1)
    End Sub

    ''' <summary>
    ''' Holds either delegate type as Object, which is why one DefProc serves both constructors.
    ''' </summary>
    Private m_delegate As Object

End Class

''' <summary>
''' Same adapter pattern as above, for delegates taking two arguments.
''' </summary>
Public Class HandlerWithTwoArg
    Inherits MarshalByRefObject
    ' Held by the host across the domain boundary, so its remoting lease must never run out.
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Sub New(ByVal ref As PluginsMenuItemOnOpenDelegate)
        m_delegate = ref
    End Sub
    Sub New(ByVal ref As EditorOnKeyDelegate)
        m_delegate = ref
    End Sub

    <System.Runtime.InteropServices.DispId(0)> _
    Sub DefProc(ByVal arg1 As Object, ByVal arg2 As Object)
        ' With PluginsMenuItemOnOpenDelegate, arg2 must convert to Integer at run time or the
        ' call throws.
        m_delegate.Invoke(arg1, arg2)
    End Sub
    Private m_delegate As Object

End Class


''' <summary>
''' Subclasses set the protected fields before the host assigns Far, because the Far setter
''' reads them to decide what to register.
''' </summary>
Public MustInherit Class FarNetPlugin
    Inherits MarshalByRefObject
    ' Held by the host across the domain boundary, so its remoting lease must never run out.
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public ForFar As Boolean = True
    Protected oFar As Object
    ''' <summary>
    ''' Set only after a plugins-menu item is created; the disconnect path uses it to decide
    ''' whether to unregister.
    ''' </summary>
    Protected Menu_Item As Object = Nothing

    ''' <summary>
    ''' RegisterPrefixes runs on every non-null Far assignment, while UnRegisterPrefixes runs
    ''' only on disconnect when a menu item exists.
    ''' </summary>
    Public MustOverride Sub RegisterPrefixes()
    Public MustOverride Sub UnRegisterPrefixes()

    Protected sPrefix As String = String.Empty
    Protected sDescription As String = "Base-plugin"
    Protected bForPanel As Boolean = False
    Protected bForEditor As Boolean = False
    Protected bForPluginsMenu As Boolean = False
    Protected sName As String = "Empty .net-Plugin"

    Public ReadOnly Property ShowInEditor() As Boolean
        Get
            Return bForEditor
        End Get
    End Property

    Public ReadOnly Property ShowInPanels() As Boolean
        Get
            Return bForPanel
        End Get
    End Property

    ''' <summary>
    ''' The same flag decides at connect time whether a menu item is created.
    ''' </summary>
    Public ReadOnly Property ShowInPlaginsMenu() As Boolean
        Get
            Return bForPluginsMenu
        End Get
    End Property

    Public Overridable ReadOnly Property Name() As String
        Get
            Return sName
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return sDescription
        End Get
    End Property

    Public Overridable ReadOnly Property Prefix() As String
        Get
            Return sPrefix
        End Get
    End Property

    Public Property Far() As Object
        Get
            Return oFar
        End Get
        Set(ByVal value As Object)

            ' Nothing or DBNull means disconnect, which still uses the previously stored oFar.
            If IsDBNull(value) Or IsNothing(value) Then
                If Not IsNothing(Menu_Item) Then
                    ' Errors are swallowed so a failed unregistration never reaches the host.
                    Try
                        oFar.UnregisterPluginsMenuItem(Menu_Item)
                        Me.UnRegisterPrefixes()
                    Catch e As Exception
                    End Try
                End If
            Else

                Try
                    oFar = value
                Catch ex As Exception
                    ' A system-modal box reports the error, and the setter then exits before
                    ' any menu or prefix registration.
                    MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, "Error in NET-Plug")
                    oFar = Nothing
                    Exit Property
                End Try

                ' Any failure while building the menu item is ignored, and prefixes are still
                ' registered below.
                If Me.bForPluginsMenu Then
                    Try
                        Menu_Item = oFar.CreatePluginsMenuItem
                        Menu_Item.Name = Me.Name
                        Menu_Item.OnOpen.Add(New HandlerWithTwoArg(AddressOf OnOpenItem))
                        oFar.RegisterPluginsMenuItem(Menu_Item)
                    Catch
                    End Try

                End If
                RegisterPrefixes()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does nothing by default; override it to react when the user opens this plugin's menu
    ''' item.
    ''' </summary>
    Public Overridable Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
    End Sub

    ''' <summary>
    ''' Returns the same value as Prefix unless a subclass overrides it separately.
    ''' </summary>
    Public Overridable ReadOnly Property UsedPrefixes() As String
        Get
            Return sPrefix
        End Get
    End Property
End Class
