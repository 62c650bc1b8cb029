Imports System.Collections.Generic
Imports FarHost
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the dispatcher as FAR does: it is created by its ProgId and handed the host stand-in's
''' automation object, and commands are typed to the stand-in on standard input. The plug-ins are
''' the sample assemblies in Plugins/ beside the dispatcher, with the scripts a test drops there.
''' </summary>
Public Class JobsTests
    Implements IDisposable

    Private Shared ReadOnly NL As String = Environment.NewLine
    Private ReadOnly plugins As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins")
    ''' <summary>
    ''' Restored in Dispose because the "cd" command moves the whole process, and Md5Checker
    ''' resolves bare names against the current folder.
    ''' </summary>
    Private ReadOnly startFolder As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' Holds every dropped file together with its ".log" name, and Dispose deletes them all;
    ''' File.Delete does nothing for a path that does not exist, so a log that was never written
    ''' causes no error.
    ''' </summary>
    Private ReadOnly dropped As New List(Of String)
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a fresh automation
    ''' object that has no menu items or prefixes registered.
    ''' </summary>
    Private ReadOnly far As New FarObject
    Private dispatcher As Object

    ''' <summary>
    ''' Returns the full path so a test can read the ".log" written beside the script.
    ''' </summary>
    Private Function Drop(ByVal name As String, ByVal text As String) As String
        Dim file As String = Path.Combine(plugins, name)
        IO.File.WriteAllText(file, text)
        dropped.Add(file)
        dropped.Add(file & ".log")
        Return file
    End Function

    ''' <summary>
    ''' Setting Far is what makes the dispatcher load and initialise the plug-ins, so the returned
    ''' text holds the messages printed while loading.
    ''' </summary>
    Private Function Connect() As String
        dispatcher = CreateObject("Far.Plugins.NET")
        Return Capture(Sub() dispatcher.Far = far)
    End Function

    ''' <summary>
    ''' Far.Run reads until end of input, so every line given here is consumed, including the
    ''' answers that Menu.Show reads; the call returns only after the last line.
    ''' </summary>
    Private Function Typed(ByVal ParamArray lines() As String) As String
        Console.SetIn(New StringReader(String.Join(vbLf, lines)))
        Return Capture(AddressOf far.Run)
    End Function

    ''' <summary>
    ''' Console.SetOut is process-wide and stays on this writer after the call; each call gets a
    ''' fresh writer, so outputs never mix. Tests run one at a time because they share the console
    ''' and the current folder.
    ''' </summary>
    Private Shared Function Capture(ByVal action As Action) As String
        Dim output As New StringWriter
        Console.SetOut(output)
        action()
        Return output.ToString()
    End Function

    ''' <summary>
    ''' The number to type in FAR's plugins menu for the item with this name.
    ''' </summary>
    Private Function Choice(ByVal name As String) As String
        ' Menu.Show prints each item as its number right-aligned in two places, a space and the
        ' text, for example " 4 GUIDer", so the group captures "4". The menu then meets end of
        ' input and runs nothing. A name that is absent gives "", which a menu takes as no choice.
        Return Regex.Match(Typed("F11"), "(\d+) " & Regex.Escape(name) & NL).Groups(1).Value
    End Function

    ''' <summary>
    ''' Disconnecting first, as FarHost's Main does, unregisters the plug-ins' menu items and
    ''' prefixes before the folder is restored and the files are removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If dispatcher IsNot Nothing Then dispatcher.Far = Nothing
        Directory.SetCurrentDirectory(startFolder)
        For Each file As String In dropped
            IO.File.Delete(file)
        Next
    End Sub

    Private Const GreeterScript As String = "
Imports Far.Net
Public Class Greeter
    Inherits FarNetPlugin
    Dim handler As New HandlerWithOneArg(New FarOnPrefixDelegate(AddressOf Greet))
    Sub New()
        bForPanel = True
        sName = ""Greeter""
        sPrefix = ""hi""
    End Sub
    Sub Greet(ByVal text As String)
        Far.Msg(text, Name)
    End Sub
    Public Overrides Sub RegisterPrefixes()
        Far.RegisterPrefix(sPrefix, handler)
    End Sub
    Public Overrides Sub UnRegisterPrefixes()
    End Sub
End Class"

    <Fact>
    Public Sub Connect_LoadsEveryPluginRemotelyAndReportsOneThatFailsToInitialise()
        Drop("debug.flg", "")
        Drop("Failing.vb", GreeterScript.Replace("Far.RegisterPrefix(sPrefix, handler)", "Throw New System.Exception(""no prefix today"")"))

        Dim output As String = Connect()

        Assert.Contains("[Disp] Loaded 6 .net-plugin(s) remotely", output)
        Assert.Contains("[Init plugins] no prefix today", output)
        ' After the title line is skipped, Substring(3) removes the number and space that
        ' Menu.Show writes before each name, such as " 1 ". Sorting makes the check independent of
        ' load order, and the script that failed to initialise adds no name.
        Dim items() As String = Typed("F11").Split(New String() {NL}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(Function(line) line.Substring(3)).ToArray()
        Array.Sort(items)
        Assert.Equal({".NET Plugins", "GUIDer", "Hello from VB.NET, " & Environment.UserName & "!", "JS.NET Runner", "Md5.net-checksum!"}, items)
    End Sub

    <Fact>
    Public Sub PluginsMenu_ListsWhatFitsWhereItWasOpenedAndRunsTheChoice()
        Connect()

        ' Each opening types the .NET Plugins item and then "1". The first opening comes from
        ' plain F11, with from = 1, and the second from "F11 editor", with from = 5; the number in
        ' the message title shows which one reached the handler.
        Dim output As String = Typed("F11", Choice(".NET Plugins"), "1", "F11 editor", Choice(".NET Plugins"), "1")

        ' The same submenu must appear both times. Item 2 is a separator, so Reload is numbered 3,
        ' and the message must follow the menu directly to show that choice 1 ran.
        Dim dotNetMenu As String = ".Net Plugin(s)" & NL & " 1 Hello from VB.NET, " & Environment.UserName & "!!" & NL & "   --------" & NL & " 3 == &Reload ==" & NL
        Assert.Equal(2, Regex.Matches(output, Regex.Escape(dotNetMenu)).Count)
        Assert.Contains(dotNetMenu & "[.NET (1)] Now is ", output)
        Assert.Contains(dotNetMenu & "[.NET (5)] Now is ", output)
    End Sub

    <Fact>
    Public Sub PluginsMenu_Reload_PicksUpAddedScriptsAndRegistersEachItemOnce()
        Connect()
        ' Taken before Greeter.vb is dropped, so the later comparison shows that Reload adds no
        ' second copy of any top-level item.
        Dim menu As String = Typed("F11")
        Drop("Greeter.vb", GreeterScript)

        Typed("F11", Choice(".NET Plugins"), "3")

        Assert.Equal(menu, Typed("F11"))
        ' Greeter now sits at 2 in the .NET Plugins submenu; no choice follows, so the submenu is
        ' only listed.
        Assert.Contains(" 2 Greeter", Typed("F11", Choice(".NET Plugins")))
        ' The hi prefix registered by the reloaded script answers, and GUIDer still runs after the
        ' reload.
        Assert.Equal("[Greeter] again" & NL, Typed("hi:again"))
        Assert.Contains("[GUIDer] ", Typed("F11", Choice("GUIDer")))
    End Sub

    <Fact>
    Public Sub Disconnect_UnregistersEveryMenuItemAndPrefix()
        Connect()

        dispatcher.Far = Nothing
        ' Clearing the reference makes Dispose skip a second disconnect.
        dispatcher = Nothing

        ' The empty line answers the now empty plugins menu with no choice, and both prefixes are
        ' unknown to the host.
        Assert.Equal("Plugin commands" & NL & "Unknown command: guid:" & NL & "Unknown command: md5n:" & NL, Typed("F11", "", "guid:", "md5n:"))
    End Sub

    <Fact>
    Public Sub Scripts_VbLoadsAndRuns_WithErrorsGetALogAndLoadNothing()
        Drop("debug.flg", "")
        Drop("Greeter.vb", GreeterScript)
        ' "txt" is undeclared, so this script fails to compile and gets a log, while Greeter
        ' beside it still loads. Script.js goes through the stub provider, so its log holds that
        ' stub's single error.
        Dim broken As String = Drop("Broken.vb", GreeterScript.Replace("Far.Msg(text, Name)", "Far.Msg(txt, Name)"))
        Dim js As String = Drop("Script.js", "print(1)")

        Assert.Contains("Loaded 6 .net-plugin(s)", Connect())

        Assert.Equal("[Greeter] there" & NL, Typed("hi:there"))
        Assert.Matches("Broken\.vb\(12,0\) : error BC30451: 'txt' is not declared", File.ReadAllText(broken & ".log"))
        Assert.Contains("error JS0000: JScript .NET is not available on this machine", File.ReadAllText(js & ".log"))
    End Sub

    <Fact>
    Public Sub HelloFromNet_OwnMenuItemShowsItsName()
        Connect()

        ' The handler gets from = 1 and shows its own item name, with a single "!", unlike the
        ' double one in the .NET Plugins submenu.
        Assert.Contains("[.NET (1)] Hello from VB.NET, " & Environment.UserName & "!" & NL, Typed("F11", Choice("Hello from VB.NET, " & Environment.UserName & "!")))
    End Sub

    <Fact>
    Public Sub Guider_PutsNewOrEmptyGuidOnTheClipboard()
        Connect()

        Dim output As String = Typed("guid:", "guid:Empty", "F11", Choice("GUIDer"))

        ' The prefix calls only set the clipboard, with no message: "guid:" gives a new GUID and
        ' "guid:Empty" the all-zero one. The menu item sets a new GUID and shows the same text,
        ' which \k<guid> checks, and the DoesNotMatch line rules out the all-zero GUID being
        ' shown.
        Assert.Matches("^Clipboard: [0-9a-f]{8}(-[0-9a-f]{4}){3}-[0-9a-f]{12}" & NL &
                       "Clipboard: 00000000-0000-0000-0000-000000000000" & NL &
                       "Plugin commands" & NL & "(.*" & NL & ")+" &
                       "Clipboard: (?<guid>[0-9a-f-]{36})" & NL & "\[GUIDer\] \k<guid>" & NL & "$", output)
        Assert.DoesNotMatch("00000000-0000-0000-0000-000000000000" & NL & "\[GUIDer", output)
    End Sub

    <Fact>
    Public Sub Md5Checker_WritesDigestsAndChecksThem()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "md5-" & Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "a.txt"), "abc")
        File.WriteAllText(Path.Combine(folder, "empty"), "")
        File.WriteAllText(Path.Combine(folder, "empty.md5dig"), "")
        File.WriteAllText(Path.Combine(folder, "gone.md5dig"), "0123")
        File.WriteAllText(Path.Combine(folder, "b"), "")
        Directory.CreateDirectory(Path.Combine(folder, "b.md5dig"))
        Connect()

        ' After cd, names are typed bare and appear bare in the messages. gone.md5dig names the
        ' absent "gone", and the folder "b.md5dig" stops StreamWriter, so "b" gets an error title
        ' and no clipboard line.
        Dim output As String = Typed("cd " & folder, "md5n:a.txt", "md5n:a.txt.md5dig", "md5n:empty.md5dig", "md5n:gone.md5dig", "md5n:missing", "md5n:b")
        ' The contents become "abcd", which changes the digest, so the same check now fails.
        File.AppendAllText(Path.Combine(folder, "a.txt"), "d")
        output &= Typed("md5n:a.txt.md5dig")

        ' This is the MD5 of "abc" in lowercase hex, with no line break after it.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", File.ReadAllText(Path.Combine(folder, "a.txt.md5dig")))
        Assert.Equal(String.Join(NL, {
            "[md5.NET] File [a.txt.md5dig] created",
            "Clipboard: 900150983cd24fb0d6963f7d28e17f72",
            "[md5.NET] Test for file [a.txt] successful",
            "[md5.NET] File [empty.md5dig] contains no digest",
            "[md5.NET] File [gone] not found",
            "[md5.NET] File [missing] not found",
            "[md5.NET: Error] Access to the path '" & Path.Combine(folder, "b.md5dig") & "' is denied.",
            "[md5.NET] Test for file [a.txt] failed", ""}), output)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Md5Checker_TakesTheSelectionOrTheCurrentItemAndSkipsFolders()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "md5-" & Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.WriteAllText(Path.Combine(folder, "a.txt"), "abc")
        File.WriteAllText(Path.Combine(folder, "b.txt"), "")
        Connect()
        Dim md5Item As String = Choice("Md5.net-checksum!")

        ' With nothing selected and the current item "..", which counts as a folder, the bare
        ' prefix does nothing.
        Assert.Equal("", Typed("cd " & folder, "md5n:"))
        Assert.Contains("File [a.txt.md5dig] created", Typed("cur a.txt", "F11", md5Item))
        ' The selection wins over the current a.txt, and the folder "sub" is skipped, so only
        ' b.txt is hashed; d41d8cd98f00b204e9800998ecf8427e is the MD5 of empty input.
        Assert.Equal(String.Join(NL, {
            "[md5.NET] File [b.txt.md5dig] created",
            "Clipboard: d41d8cd98f00b204e9800998ecf8427e", ""}), Typed("sel sub b.txt", "md5n:"))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Js7runner_ShowsTheHintOrTheCompilersAnswer()
        Dim program As String = Path.Combine(Path.GetTempPath(), "js7-program.js")
        File.WriteAllText(program, "print(1)")
        ' Added directly, not through Drop, because it is written to the temp folder; Dispose
        ' still deletes it.
        dropped.Add(program)
        Connect()

        ' The bare prefix gives the usage hint. Both source text and a file name reach the stub
        ' compiler and come back as its single error under the JS7 title.
        Assert.Equal(String.Join(NL, {
            "Use command js7:<program>|<filename> to execute js.net programs",
            "[JS7] error JS0000: JScript .NET is not available on this machine",
            "[JS7] error JS0000: JScript .NET is not available on this machine", ""}),
            Typed("js7:", "js7:print(1)", "js7:" & program))
        ' The menu item shows a different hint from the one the prefix gives.
        Assert.Contains("Use prefix js7: to execute js.net programs", Typed("F11", Choice("JS.NET Runner")))
    End Sub

End Class
