Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection
Imports Microsoft.JScript

Namespace js4far

    ''' <summary>
    ''' Compiles a JScript .NET program, given as its text or as the name of a file that holds it,
    ''' in memory as an executable and runs its entry point; compiler errors are shown through Far.
    ''' </summary>
    Public Class JS7
        Private oFar As Object
        Private sCommand As String

        Public Sub New(ByVal Far As Object, ByVal Command As String)
            oFar = Far
            sCommand = Command
        End Sub

        Public Sub Execute()
            Dim provider As New JScriptCodeProvider
            Dim cp As New CompilerParameters
            cp.GenerateExecutable = True
            cp.GenerateInMemory = True
            Dim cr As CompilerResults
            If File.Exists(sCommand) Then
                cr = provider.CompileAssemblyFromFile(cp, sCommand)
            Else
                cr = provider.CompileAssemblyFromSource(cp, sCommand)
            End If

            If cr.Errors.HasErrors Then
                oFar.Msg(String.Join(vbLf, cr.Errors.Cast(Of CompilerError)()), "JS7")
                Exit Sub
            End If

            ' A JScript .NET executable's entry point takes the program's arguments, here none.
            Dim entry As MethodInfo = cr.CompiledAssembly.EntryPoint
            entry.Invoke(Nothing, If(entry.GetParameters().Length = 0, Nothing, New Object() {New String() {}}))
        End Sub
    End Class

End Namespace
