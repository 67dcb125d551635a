Imports System.Collections.ObjectModel
Imports System.IO
Imports SiMon_Classes
Imports SiMon_Compile_DLL
Imports Xunit

' The compiler and the stand-ins write to the console, which some tests read.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CompileTests

    ''' <summary>
    ''' The console output is swapped for a StringWriter and put back in Finally, even if the action
    ''' throws. Without that, every later write, including other tests' output, would go to the dead
    ''' writer.
    ''' </summary>
    Friend Shared Function CaptureConsole(action As Action) As String
        Dim oldOut As TextWriter = Console.Out
        Dim writer As New StringWriter()
        Console.SetOut(writer)
        Try
            action()
        Finally
            Console.SetOut(oldOut)
        End Try
        Return writer.ToString()
    End Function

    <Fact>
    Public Sub CompileCode_GoodCode_GivesClass1AndInstance()
        Dim asm As Type = Nothing, obj As Object = Nothing
        Dim messages As ObservableCollection(Of String) = Nothing
        Dim cache As New clsCacheBase()

        ' The test expects the compiled type to be named Class1 and obj to be an instance of it.
        ' On success it expects exactly one message. The shared function Answer must then be
        ' reachable through InvokeMember, with no arguments.
        Dim ok As Boolean = modSimonCompiler.CompileCode("Public Shared Function Answer() As Integer" & vbCrLf & "Return 42" & vbCrLf & "End Function", "good", asm, obj, messages, cache)

        Assert.True(ok)
        Assert.Equal("Class1", asm.Name)
        Assert.IsType(asm, obj)
        Assert.Equal({"Keine Fehler!"}, messages)
        Assert.Equal(42, modSimonCompiler.InvokeMember("Answer", asm, obj, Nothing))
    End Sub

    <Fact>
    Public Sub CompileCode_BadCode_GivesOneTextLineAnError()
        Dim asm As Type = Nothing, obj As Object = Nothing
        ' The list starts with "old". The count of 2 afterwards shows that CompileCode replaces or
        ' clears the list rather than adding to it: one "Text: " line for each of the two
        ' undeclared names.
        Dim messages As New ObservableCollection(Of String) From {"old"}

        Dim ok As Boolean = modSimonCompiler.CompileCode("Public Shared Function F() As Integer" & vbCrLf & "Return Undefined1 + Undefined2" & vbCrLf & "End Function", "bad", asm, obj, messages, New clsCacheBase())

        Assert.False(ok)
        Assert.Equal(2, messages.Count)
        Assert.All(messages, Sub(m) Assert.StartsWith("Text: ", m))
        Assert.Contains("Undefined1", messages(0))
    End Sub

    <Fact>
    Public Sub CompileCode_Flag_BecomesConstThatIfSees()
        ' The #If block checks that a flag string such as "DEBUGX = True" reaches conditional
        ' compilation. Without it, the #Else branch is compiled.
        Dim code As String = "Public Shared Function F() As String" & vbCrLf & "#If DEBUGX Then" & vbCrLf & "Return ""debug""" & vbCrLf & "#Else" & vbCrLf & "Return ""plain""" & vbCrLf & "#End If" & vbCrLf & "End Function"
        For Each flagged In {True, False}
            Dim asm As Type = Nothing, obj As Object = Nothing
            Dim messages As ObservableCollection(Of String) = Nothing
            ' In the unflagged case the flag list is Nothing. CompileCode must accept that and
            ' compile the #Else branch.
            Dim flags As List(Of String) = If(flagged, New List(Of String) From {"DEBUGX = True"}, Nothing)

            Assert.True(modSimonCompiler.CompileCode(code, "flags", asm, obj, messages, New clsCacheBase(), flags))
            Assert.Equal(If(flagged, "debug", "plain"), CStr(modSimonCompiler.InvokeMember("F", asm, obj, Nothing)))
        Next
    End Sub

    <Fact>
    Public Sub CompileCodeWithErrorReport_GoodCode_CallsBackKeineFehler()
        Dim asm As Type = Nothing, obj As Object = Nothing
        Dim compileError As clsCodeCompileError = Nothing
        Dim messages As New List(Of String)

        ' The callback text on success is "Keine Fehler", without the exclamation mark that the
        ' list overload uses. compileError stays Nothing.
        Assert.True(modSimonCompiler.CompileCode("Public Shared Sub S()" & vbCrLf & "End Sub", "good", asm, obj, New clsCacheBase(), compileError, AddressOf messages.Add))

        Assert.Null(compileError)
        Assert.NotNull(obj)
        Assert.Equal({"Keine Fehler"}, messages)
    End Sub

    <Fact>
    Public Sub CompileCodeWithErrorReport_BadCode_FillsCompileError()
        Dim asm As Type = Nothing, obj As Object = Nothing
        Dim compileError As clsCodeCompileError = Nothing
        Dim messages As New List(Of String)

        Assert.False(modSimonCompiler.CompileCode("Public Shared Function F() As Integer" & vbCrLf & "Return Undefined1" & vbCrLf & "End Function", "bad", asm, obj, New clsCacheBase(), compileError, AddressOf messages.Add))

        ' Only one diagnostic is expected: the one that the undeclared Undefined1 raises.
        Dim diagnostic = Assert.Single(compileError.Errors)
        Assert.Equal("BC30451", diagnostic.Id)
        Dim lines As List(Of String) = compileError.GetCompiledCodeLines()
        ' The compiled lines include the wrapping "Public Class Class1". The diagnostic's
        ' zero-based line therefore counts within the wrapped code, and it still points at "Return
        ' Undefined1".
        Assert.Contains("Public Class Class1", lines)
        Assert.Equal("Return Undefined1", lines(diagnostic.Location.GetLineSpan().StartLinePosition.Line))
        Dim message As String = Assert.Single(messages)
        Assert.StartsWith("Text: ", message)
        Assert.Contains("line/column: ", message)
    End Sub

    <Fact>
    Public Sub InvokeMember_NameInOtherCase_GivesResultAndByRefArgument()
        Dim asm As Type = Nothing, obj As Object = Nothing
        Dim messages As ObservableCollection(Of String) = Nothing
        ' Twice takes its argument ByRef, so the test can check that the invoked call writes back
        ' into the args array.
        Assert.True(modSimonCompiler.CompileCode("Public Shared Function Twice(ByRef value As Integer) As Integer" & vbCrLf & "value = value * 2" & vbCrLf & "Return value + 1" & vbCrLf & "End Function", "invoke", asm, obj, messages, New clsCacheBase()))
        Dim args() As Object = {5}

        ' "TWICE" still finds Twice, so the lookup ignores case. With 5 in, the function stores 10
        ' in args(0) and returns 11.
        Assert.Equal(11, modSimonCompiler.InvokeMember("TWICE", asm, obj, args))
        Assert.Equal(10, args(0))

        ' An unknown member name gives Nothing instead of throwing, and the console text it writes
        ' contains the name.
        Dim output As String = CaptureConsole(Sub() Assert.Null(modSimonCompiler.InvokeMember("Missing", asm, obj, args)))
        Assert.Contains("Missing", output)
    End Sub

End Class
