#Region "Using"

Imports Far.Net
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text.RegularExpressions
#End Region

''' <summary>
''' Creates or checks MD5 digest files for items in the file manager's panel. A file ending in the
''' digest extension is treated as a stored digest: the file it names, with that extension removed,
''' is hashed and compared to the stored text. Any other file gets a new digest file beside it, and
''' its hex digest is copied to the clipboard. The no-argument ProcessMd5 takes the selected items,
''' or the current item if none is selected, skips folders, and hands each name to the one-argument
''' form. Opening the plugin from its menu and the registered prefix both lead there.
''' </summary>
Public Class Md5Checker
    Inherits FarNetPlugin

    ''' <summary>
    ''' Used as the exact extension to compare and, with "$" appended, as the pattern that strips
    ''' the extension from the end of a digest file's name.
    ''' </summary>
    Dim md5digExt As String = ".md5dig"

#Region "Constructors"
    Sub New()
		bForPanel = True
		bForPluginsMenu = True
		sName = "Md5.net-checksum!"
        sPrefix = "md5n"
	End Sub
#End Region

    Protected Sub ProcessMd5(ByVal FileName As String)
        ' An empty name, such as a prefix command with no argument, falls back to the panel-based
        ' overload.
        If FileName = "" Then
            ProcessMd5()
            Exit Sub
        End If
        Dim md5digExtRegex As Regex = New Regex(md5digExt & "$")
        Dim fi, testedFile As System.IO.FileInfo
        Dim digFile, strDigRef, strTestedDigest, testedFileName As String
        fi = New System.IO.FileInfo(FileName)
        If fi.Exists Then
            If fi.Extension = md5digExt Then
                'We are going to test a file.
                testedFileName = md5digExtRegex.Replace(FileName, "")
                testedFile = New System.IO.FileInfo(testedFileName)
                If testedFile.Exists Then
                    'Let's test the file.
                    Dim objReader As New System.IO.StreamReader(fi.FullName, System.Text.Encoding.ASCII)
                    ' Lowercased to match md5File's lowercase hex; the whole text is compared, so
                    ' any extra characters in the digest file make the test fail.
                    strDigRef = objReader.ReadToEnd.ToLower
                    objReader.Close()
                    If strDigRef <> "" Then
                        ' md5File returns "" when it cannot read the file, and "" never equals the
                        ' non-empty reference, so that case reports "failed".
                        strTestedDigest = md5File(testedFile.FullName)
                        Far.Msg("Test for file [" & _
                                testedFileName & _
                                "] " & IIf(strDigRef = strTestedDigest, "successful", "failed"), "md5.NET")
                    Else
                        Far.Msg("File [" & FileName & "] contains no digest", "md5.NET")
                    End If
                Else
                    Far.Msg("File [" & testedFileName & "] not found", "md5.NET")
                End If
            Else  'File is not a digest, so we'll create one.
                ' For example, "a.txt" gets "a.txt.md5dig"; append is False, so an existing digest
                ' file is replaced.
                digFile = FileName & md5digExt
                strDigRef = md5File(FileName)
                Try
                    Dim sw As StreamWriter = New StreamWriter(digFile, False)
                    sw.Write(strDigRef)
                    sw.Close()
                    Far.Msg("File [" & digFile & "] created", "md5.NET")
                    ' Reached only after the write and close succeed, so a failed write leaves the
                    ' clipboard unchanged.
                    Far.Clipboard = strDigRef
                Catch ex As System.Exception
                    Far.Msg(ex.Message, "md5.NET: Error")
                End Try
            End If
        Else
            Far.Msg("File [" & FileName & "] not found", "md5.NET")
        End If
    End Sub

    Protected Sub ProcessMd5()
        If Far.Panel.Selected.Size <> 0 Then
            'Select the files...
            For I As Integer = 0 To Far.Panel.Selected.Size - 1
                Dim thisItem = Far.Panel.Selected.Item(I)
                If Not thisItem.IsFolder Then
                    ' Only the item name is passed, so FileInfo resolves it against the process's
                    ' current directory.
                    ProcessMd5(Far.Panel.Selected.Item(I).Name)
                End If
            Next
        Else
            If Not Far.Panel.Current.IsFolder Then
                ProcessMd5(Far.Panel.Current.Name)
            End If
        End If
    End Sub

    Function md5File( _
        ByVal filename As String) As String
        Dim fi As New System.IO.FileInfo(filename)
        If fi.Exists Then
            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
            Dim checksum As Byte()
            Dim filestream As System.IO.Stream = Nothing
            Try
                filestream = New System.IO.FileStream( _
                filename, IO.FileMode.Open, IO.FileAccess.Read)
                checksum = md5.ComputeHash(filestream)
                Dim result As String = ""
                For i As Integer = 0 To checksum.Length - 1
                    ' Each hash byte becomes two lowercase hex digits, for example 10 becomes
                    ' "0a", so the 16-byte MD5 gives a 32-character string.
                    result += checksum(i).ToString("x2")
                Next
                Return result
            Catch ex As Exception
                Far.Msg(ex.Message, "md5.NET")
                Return ""
            Finally
                ' Closing in Finally releases the file handle on success and on failure.
                If Not filestream Is Nothing Then
                    filestream.Close()
                End If
            End Try
        End If
        ' A missing file returns "" without a message.
        Return ""
    End Function

    Public Overrides Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
        ProcessMd5()
    End Sub

    ''' <summary>
    ''' Kept in a field so that the same handler instance that is registered is later unregistered.
    ''' </summary>
    Dim hPrefixHandler As HandlerWithOneArg = New HandlerWithOneArg(AddressOf ProcessMd5)

    Public Overrides Sub RegisterPrefixes()
        'Register this plugin for prefixes managed by this module
        Far.RegisterPrefix(sPrefix, hPrefixHandler)
    End Sub

    Public Overrides Sub UnRegisterPrefixes()
        If Not hPrefixHandler Is Nothing Then
            Far.UnregisterPrefix(hPrefixHandler)
        End If
    End Sub

End Class
