Imports Microsoft.CodeAnalysis

Public Class clsCodeCompileError
    Public ReadOnly Property CompiledCode As String
    Private ReadOnly _LazyCompiledCodeLines As Lazy(Of List(Of String))
    Public ReadOnly Property LineSeparator() As String
    Public ReadOnly Property Errors As List(Of Diagnostic) = New List(Of Diagnostic)

    Public Function GetCompiledCodeLines() As List(Of String)
        Return _LazyCompiledCodeLines.Value
    End Function

    ''' <summary>
    ''' Constructor Code compile error Class
    ''' </summary>
    Public Sub New(compiledCode As String, errors As List(Of Diagnostic), lineSeparator As String)
        Me.CompiledCode = compiledCode
        Me.Errors = errors
        Me.LineSeparator = lineSeparator

        ' Splitting runs once, on the first GetCompiledCodeLines call, and every call returns that
        ' same list.
        _LazyCompiledCodeLines = New Lazy(Of List(Of String))(
            Function() If(compiledCode.Split({lineSeparator}, StringSplitOptions.None)?.ToList(),
                          New List(Of String)))
    End Sub
End Class
