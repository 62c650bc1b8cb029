' Stand-in for Microsoft.JScript, the JScript .NET compiler, which Mono lacks and no package serves.
' Its compiler answers every compile with one error saying so, and no assembly.
Imports System.CodeDom
Imports System.CodeDom.Compiler

Public Class JScriptCodeProvider
    Inherits CodeDomProvider

    <Obsolete> Public Overrides Function CreateCompiler() As ICodeCompiler
        Return New JScriptCompiler
    End Function

    <Obsolete> Public Overrides Function CreateGenerator() As ICodeGenerator
        ' Returns Nothing in this stub, unlike the Microsoft.JScript provider, whose
        ' CreateGenerator gives a working JScript code generator.
        Return Nothing
    End Function
End Class

Friend Class JScriptCompiler
    Implements ICodeCompiler

    Private Function NotAvailable(ByVal options As CompilerParameters) As CompilerResults
        Dim results As New CompilerResults(options.TempFiles)
        results.Errors.Add(New CompilerError("", 0, 0, "JS0000", "JScript .NET is not available on this machine"))
        Return results
    End Function

    Public Function CompileAssemblyFromDom(options As CompilerParameters, compilationUnit As CodeCompileUnit) As CompilerResults Implements ICodeCompiler.CompileAssemblyFromDom
        Return NotAvailable(options)
    End Function

    Public Function CompileAssemblyFromDomBatch(options As CompilerParameters, compilationUnits() As CodeCompileUnit) As CompilerResults Implements ICodeCompiler.CompileAssemblyFromDomBatch
        Return NotAvailable(options)
    End Function

    Public Function CompileAssemblyFromFile(options As CompilerParameters, fileName As String) As CompilerResults Implements ICodeCompiler.CompileAssemblyFromFile
        Return NotAvailable(options)
    End Function

    Public Function CompileAssemblyFromFileBatch(options As CompilerParameters, fileNames() As String) As CompilerResults Implements ICodeCompiler.CompileAssemblyFromFileBatch
        Return NotAvailable(options)
    End Function

    Public Function CompileAssemblyFromSource(options As CompilerParameters, source As String) As CompilerResults Implements ICodeCompiler.CompileAssemblyFromSource
        Return NotAvailable(options)
    End Function

    Public Function CompileAssemblyFromSourceBatch(options As CompilerParameters, sources() As String) As CompilerResults Implements ICodeCompiler.CompileAssemblyFromSourceBatch
        Return NotAvailable(options)
    End Function
End Class
