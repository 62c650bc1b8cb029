#Region "Imports"
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Serialization.Formatters
Imports System.Security.Permissions


#End Region

''' <summary>
''' COM-visible entry object the file manager creates by ProgId; setting Far brings everything
''' up, and setting Far to Nothing or DBNull tears it down.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDispatch), _
ProgIdAttribute("Far.Plugins.NET"), _
GuidAttribute("6503CD4F-8713-4bc5-90E6-07A581899495")> _
   Public Class Dispatcher

       ''' <summary>
       ''' Values of the From argument passed to OnOpenItem; only OPEN_PLUGINSMENU and OPEN_EDITOR
       ''' take part in choosing which add-ons are listed.
       ''' </summary>
       Private Const OPEN_DISKMENU = &H0
       Private Const OPEN_PLUGINSMENU = &H1
       Private Const OPEN_FINDLIST = &H2
       Private Const OPEN_SHORTCUT = &H3
       Private Const OPEN_COMMANDLINE = &H4
       Private Const OPEN_EDITOR = &H5
       Private Const OPEN_VIEWER = &H6

       Private Const LocalMenuTitle As String = ".Net Plugin(s)"

#Region "Public properties to access from FAR"

       ''' <summary>
       ''' m_PluginSubdir and m_Item share the trailing As clause, so both are Object;
       ''' m_PluginSubdir holds the subfolder name that is joined to this module's directory.
       ''' </summary>
       Private m_Far As Object, m_Name As String, m_PluginSubdir, m_Item As Object

	Public Property Far() As Object
		Get
			Return m_Far
		End Get
		Set(ByVal value As Object)
			' The teardown path unregisters the menu item, calls InitAll with Nothing so that each
			' plug-in unregisters its own, and then unloads the loader, the same sequence
			' ReloadAssemblies uses before it reloads.
			If IsDBNull(value) Or IsNothing(value) Then
                   Try
                       m_Far.UnregisterPluginsMenuItem(m_Item)
                       availablePlugins.InitAll(Nothing)
                       oLoader.Unload()
                   Catch ex As Exception
                       MsgBox(ex.Message)
                   End Try

			Else
                   Try
                       m_Far = value
                   Catch ex As Exception
                       MsgBox(ex.Message, MsgBoxStyle.SystemModal, "Error in NET-Plug")
                   End Try
                   ' A failure while creating or registering the menu item is swallowed, so
                   ' loading still goes ahead without a menu entry.
                   Try
                       m_Item = m_Far.CreatePluginsMenuItem
                       m_Item.Name = Name
                       m_Item.OnOpen.Add(New HandlerWithTwoArg(New PluginsMenuItemOnOpenDelegate(AddressOf OnOpenItem)))
                       m_Far.RegisterPluginsMenuItem(m_Item)
                   Catch ex As Exception
                   End Try

                   ' The plugin folder sits beside the module that holds this class, e.g. a
                   ' module in C:\Far\Net gives C:\Far\Net\Plugins by default.
                   pluginAssemblyDirectory = Path.Combine(New FileInfo(Me.GetType().Module.FullyQualifiedName).DirectoryName, m_PluginSubdir)
                   ' The loader and the folder path must be set before LoadUserAssemblies, which
                   ' reads both and also uses m_Far for its progress message.
                   oLoader = New Loader(pluginAssemblyDirectory)
                   LoadUserAssemblies()

                   ' A file named debug.flg in the plugin folder turns on a report of how many
                   ' add-ons loaded and whether the loader is local.
                   Dim debugFlag As New FileInfo(System.IO.Path.Combine(pluginAssemblyDirectory, "debug.flg"))

                   If debugFlag.Exists Then
                       m_Far.Msg(String.Format("Loaded {0} .net-plugin(s) {1}", _
                                                availablePlugins.Count, _
                                                IIf(oLoader.IsLocal = True, _
                                                    "locally", _
                                                    "remotely")), "Disp")
                   End If

                   availablePlugins.InitAll(m_Far)
                   ' Only the last error kept by the list is shown, so earlier initialisation
                   ' failures are not reported.
                   If availablePlugins.LastError IsNot Nothing Then _
                       m_Far.Msg(String.Format("{0}", availablePlugins.LastError.Message), "Init plugins")

			End If
		End Set
	End Property

	''' <summary>
	''' Used as the caption of the menu item when Far is set, so it must be assigned before Far
	''' to take effect.
	''' </summary>
	Public Property Name() As String
		Get
			Return m_Name
		End Get
		Set(ByVal Value As String)
			m_Name = Value
		End Set
	End Property

	Public Sub New()
		m_Name = ".NET Plugins"
		m_PluginSubdir = "Plugins"
		m_Item = Nothing
	End Sub

#End Region

#Region "Internals"
       Private _plugin As FarNetPlugin = New NullNetPlugin

       Private availablePlugins As PluginList ' All plugin assemblies in the folder
       Private pluginAssemblyDirectory As String ' Path for loading plugin assemblies
       Private oLoader As Loader
#End Region

#Region "Private methods to handle FAR events"

       ''' <summary>
       ''' Builds a fresh menu on every open, so the list always reflects the add-ons currently
       ''' loaded.
       ''' </summary>
       Protected Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
		Dim menu, item As Object
		Dim AvailablePlugs As New System.Collections.ArrayList

           Dim p As FarNetPlugin
           Dim MenuShowEntry As Boolean = False

           menu = m_Far.CreateObject("Menu")
		menu.Title = LocalMenuTitle

		For Each PlugEntry As Plugin In availablePlugins
               p = CType(PlugEntry.Instance, FarNetPlugin)
               ' For example, opened from the editor with ShowInPlaginsMenu False and
               ' ShowInEditor True, the expression inside Not is False, so the entry is listed.
               MenuShowEntry = Not (p.ShowInPlaginsMenu() _
                        OrElse (((From <> OPEN_PLUGINSMENU) OrElse Not p.ShowInPanels) _
                        AndAlso ((From <> OPEN_EDITOR) OrElse Not p.ShowInEditor)))

               If MenuShowEntry Then
                   menu.Items.Add(p.Name)
                   ' AvailablePlugs is filled in the same order as the menu entries, so a menu
                   ' position maps to its add-on.
                   AvailablePlugs.Add(p)
               End If

           Next

           ' The separator and Reload entries come after every add-on, so their positions lie
           ' past the end of AvailablePlugs.
           item = menu.Items.Add("")
           item.IsSeparator = True

           item = menu.Items.Add("== &Reload ==")

           menu.AutoAssignHotkeys = True
           menu.WrapCursor = True

           If menu.Show Then
               Try
                   ' Choosing the separator or Reload indexes past the end of AvailablePlugs and
                   ' throws, and the Catch turns that into a reload; an exception thrown by the
                   ' add-on itself also triggers a reload.
                   CType(AvailablePlugs(menu.Selected), FarNetPlugin).OnOpenItem(anItem, From)
               Catch
                   ReloadAssemblies()
               End Try
           End If
	End Sub

#End Region

#Region "Private methods to load and reload the .net plugins"

       ''' <summary>
       ''' The plugin folder must exist, because DirectoryInfo.GetFiles throws otherwise, and the
       ''' screen saved here is restored only at the end.
       ''' </summary>
       Sub LoadUserAssemblies()
		Dim msg As Object
		
		msg = m_Far.CreateMessage

           Dim screen As Integer = m_Far.SaveScreen
           msg.Body.Text = "Loading .net plugins"
		msg.Show

           availablePlugins = New PluginList
           Dim di As New IO.DirectoryInfo(pluginAssemblyDirectory)
           For Each fi As FileInfo In di.GetFiles("*.dll")
               Dim assemblyName As New AssemblyName
               assemblyName.CodeBase = fi.FullName
               Dim plugins As PluginList = oLoader.LoadAssembly(assemblyName)
               availablePlugins.Merge(plugins)
           Next

           For Each fi As FileInfo In di.GetFiles("*.vb")
               Dim scriptName As String = fi.FullName
               ' Scripts compile against System.dll and the PlugLib.dll beside this module, so
               ' their add-on types must come from those references.
               Dim plugins As PluginList = _
                   oLoader.CompileAndLoadAssembly(scriptName, _
                        New String() {"System.dll", _
                                       Path.Combine( _
                                         New FileInfo(Me.GetType().Module.FullyQualifiedName).DirectoryName, _
                                        "PlugLib.dll" _
                                       ) _
                                      } _
                        )
               availablePlugins.Merge(plugins)
           Next

           For Each fi As FileInfo In di.GetFiles("*.js")
               Dim scriptName As String = fi.FullName
               Dim plugins As PluginList = _
                   oLoader.CompileAndLoadAssembly(scriptName, _
                        New String() {"System.dll", _
                                       Path.Combine( _
                                         New FileInfo(Me.GetType().Module.FullyQualifiedName).DirectoryName, _
                                        "PlugLib.dll" _
                                       ) _
                                      } _
                        )
               availablePlugins.Merge(plugins)
           Next

           m_Far.RestoreScreen(screen)
       End Sub

	''' <summary>
	''' The sender argument is ignored; this overload runs the parameterless reload.
	''' </summary>
	Sub ReloadAssemblies(ByVal sender As Object)
           ReloadAssemblies()
	End Sub

	Sub ReloadAssemblies()
           ' SyncLock Me keeps two reloads from swapping the loader and the list at the same
           ' time.
           SyncLock Me
               availablePlugins.InitAll(Nothing)
               oLoader.Unload()
               availablePlugins = Nothing

               ' A new Loader is needed because the old one was unloaded, and LoadUserAssemblies
               ' replaces availablePlugins before InitAll runs on it.
               oLoader = New Loader(pluginAssemblyDirectory)
               LoadUserAssemblies()
               availablePlugins.InitAll(m_Far)
               If availablePlugins.LastError IsNot Nothing Then _
                   m_Far.Msg(String.Format("{0}", availablePlugins.LastError.Message), "Init plugins")
           End SyncLock
       End Sub

#End Region

   End Class

   ''' <summary>
   ''' Placeholder add-on with empty prefix registration, used as the starting value of _plugin.
   ''' </summary>
   Friend Class NullNetPlugin
       Inherits FarNetPlugin
       Public Sub New()
           Me.sName = "NullNetPlugin"
       End Sub

       Public Overrides Sub RegisterPrefixes()
       End Sub

       Public Overrides Sub UnRegisterPrefixes()
       End Sub

   End Class
