' Turns user-defined macros, rules and formulas into Visual Basic source, compiles it in memory
' with Microsoft.CodeAnalysis and calls the resulting members by reflection. The Get*Code methods
' append Shared Subs and Functions to a string and rewrite the marker syntax into cache calls.
' CompileCode wraps that text in the import list and an open Class1, compiles it against the
' assemblies of the running process, loads it, and constructs Class1 with the cache, which is
' stored in a Shared field. The Invoke methods then find members by the name prefixes the
' generators used (Func, Sub, SubSimple), so those prefixes must match on both sides.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.Emit
Imports SiMon_Classes

Public Module modSimonCompiler

    ''' <summary>
    ''' Broad binding used by InvokeMember. IgnoreCase lets a name that differs only in case still
    ''' match. Static, Instance and NonPublic let it reach the Public Shared members the generators
    ''' emit as well as any other member of the compiled Class1.
    ''' </summary>
    Private _bindFlags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.NonPublic


    ''' <summary>
    ''' Wraps CodeInput into the full class source, compiles it in memory, loads it, and returns
    ''' both the Class1 type and an instance built with RefCache. Compiler errors are written as
    ''' text lines into MessageOutput, which is created when Nothing and cleared on each call.
    ''' Returns True only when emission succeeds and construction does not throw; every failure is
    ''' logged and yields False.
    ''' </summary>
    Public Function CompileCode(CodeInput As String, IdForLog As String, ByRef AssemblyOutput As Type, ByRef ClassObjectOutput As Object, ByRef MessageOutput As ObservableCollection(Of String), ByRef RefCache As clsCacheBase, Optional CompilerFlags As List(Of String) = Nothing) As Boolean
        Try
            ' Reset first so that a failed call does not leave a type from an earlier compilation
            ' in the caller's variable.
            AssemblyOutput = Nothing
            If MessageOutput Is Nothing Then MessageOutput = New ObservableCollection(Of String)
            MessageOutput.Clear()
            Dim FullCode As String = ""

            ' The source order is: #Const lines from the flags, the Imports and open Class1 from
            ' CodeStartupHeader, the caller's code, then the closing End Class. CodeInput must
            ' therefore consist of declarations that are valid inside a class body.
            FullCode = GenerateCodeForCompilerFlags(CompilerFlags)

            'um alle globalen Deklarationen und Konstanten etc. verfügbar zu machen, wird der Code als Class deklariert
            FullCode = FullCode & vbCrLf & CodeStartupHeader()
            FullCode = FullCode & vbCrLf & CodeInput

            FullCode = FullCode & vbCrLf & "End Class"

            Dim myCompilation As Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilation = Nothing
            ' On failure no compilation exists, so Exit Function returns the False result set just
            ' before it.
            If Not VBAssemblyCreation(FullCode, myCompilation) Then
                CompileCode = False
                LogError(New Exception(String.Format("Error in Assembly Creation of {0}", IdForLog)), True)
                LogInfo(String.Format("Error in Assembly Creation of {0}", IdForLog), True)
                Exit Function
            End If

            MessageOutput.Clear()

            Using ms = New MemoryStream()
                ' Emitting into a MemoryStream keeps the assembly off disk; the random name from
                ' VBAssemblyCreation serves only as the assembly name.
                Dim result As EmitResult = myCompilation.Emit(ms)

                If Not result.Success Then
                    ' The filter admits errors and warnings promoted to errors, but the loop below
                    ' reports only the diagnostics not flagged IsWarningAsError.
                    Dim failures As IEnumerable(Of Diagnostic) = result.Diagnostics.Where(Function(diagnostic) diagnostic.IsWarningAsError OrElse diagnostic.Severity = DiagnosticSeverity.Error)
                    For Each diagnostic In failures
                        If Not diagnostic.IsWarningAsError Then
                            LogError(New Exception(String.Format("Error in {0}: {1} || {2}", IdForLog, diagnostic.Id, diagnostic.GetMessage())), True)

                            Console.Error.WriteLine("{0}: {1}", diagnostic.Id, diagnostic.GetMessage())

                            'Log Message Text
                            Dim strText As String = "Text: " & diagnostic.GetMessage
                            ' Only the message text is added, without the diagnostic id or
                            ' location; the second overload also adds the line span.
                            MessageOutput.Add(strText)
                        End If
                    Next

                    Return False
                Else
                    ms.Seek(0, SeekOrigin.Begin)
                    ' Assembly.Load on the byte array loads a new assembly into the process on
                    ' every successful call, so recompiling the same code gives a distinct Class1
                    ' type each time.
                    Dim assembly As Reflection.Assembly = Reflection.Assembly.Load(ms.ToArray())

                    MessageOutput.Add("Keine Fehler!")

                    ' Class1 is the name fixed in CodeStartupHeader. It is looked up unqualified
                    ' because the generated source declares no namespace and the options set no
                    ' root namespace.
                    AssemblyOutput = assembly.GetType("Class1")

                End If

            End Using

            ' GetConstructors returns only public constructors, so the private parameterless one
            ' from the header is excluded and index 0 is New(ByRef RefCache). That constructor
            ' stores RefCache in the Shared Cache field, which every instance of this compiled
            ' type then shares.
            ClassObjectOutput = AssemblyOutput.GetConstructors()(0).Invoke(New Object() {RefCache})

            CompileCode = True
        Catch ex As Exception
            LogError(ex, True)

            LogInfo(String.Format("Ex in CompileCode of {0}", IdForLog), True)

            CompileCode = False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same compile path as the first overload, but reports through messageCallback,
    ''' one line per error including its line span, and returns the failing source with its
    ''' diagnostics in compileError. With ignoreBC35000CompilerError set, BC35000 diagnostics are
    ''' neither logged nor collected, yet a failed emit still returns False. If that id was the only
    ''' error, compileError holds an empty diagnostic list.
    ''' </summary>
    Public Function CompileCode(CodeInput As String, IdForLog As String, ByRef AssemblyOutput As Type, ByRef ClassObjectOutput As Object, ByRef RefCache As clsCacheBase, ByRef compileError As clsCodeCompileError, messageCallback As Action(Of String), Optional CompilerFlags As List(Of String) = Nothing, Optional ignoreBC35000CompilerError As Boolean = False) As Boolean
        Try
            AssemblyOutput = Nothing
            ' Cleared up front so that compileError is set only after a failed emit.
            compileError = Nothing

            Dim FullCode As String = ""

            FullCode = GenerateCodeForCompilerFlags(CompilerFlags)

            'um alle globalen Deklarationen und Konstanten etc. verfügbar zu machen, wird der Code als Class deklariert
            FullCode = FullCode & vbCrLf & CodeStartupHeader()
            FullCode = FullCode & vbCrLf & CodeInput

            FullCode = FullCode & vbCrLf & "End Class"


            Dim myCompilation As Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilation = Nothing
            If Not VBAssemblyCreation(FullCode, myCompilation) Then
                CompileCode = False
                LogError(New Exception(String.Format("Error in Assembly Creation of {0}", IdForLog)), True)
                LogInfo(String.Format("Error in Assembly Creation of {0}", IdForLog), True)
                Exit Function
            End If

            Using ms = New MemoryStream()
                Dim result As EmitResult = myCompilation.Emit(ms)

                If Not result.Success Then
                    Dim failures As IEnumerable(Of Diagnostic) = result.Diagnostics.Where(Function(diagnostic) diagnostic.IsWarningAsError OrElse diagnostic.Severity = DiagnosticSeverity.Error)
                    Dim diagnosticError As New List(Of Diagnostic)
                    For Each diagnostic In failures
                        If Not diagnostic.IsWarningAsError Then
                            '' 2023-02-08
                            '' Pragmas missmatch im LogWrapperDLL
                            ' bc35000: #Disable Warning Global "BC42105" und "BC42106" müssen wieder aktiviert werden, da spätestens der Ganze Codeblock ignoriert wurde und es zu einem Missmatch der Pragmas geführt hat, da Functions übersprungen werden
                            Dim ErrorCode As String = diagnostic.Id
                            ' The id is compared ignoring case, so the compiler's "BC35000"
                            ' matches the lowercase literal.
                            If ignoreBC35000CompilerError = True AndAlso String.Equals(ErrorCode, "bc35000", StringComparison.OrdinalIgnoreCase) Then
                                Continue For
                            End If
                            '' Pragmas missmatch im LogWrapperDLL

                            LogError(New Exception(String.Format("Error in {0}: {1} || {2}", IdForLog, ErrorCode, diagnostic.GetMessage())), True)

                            Console.Error.WriteLine("{0}: {1}", diagnostic.Id, diagnostic.GetMessage())

                            diagnosticError.Add(diagnostic)

                            'Log Message Text
                            Dim strText As String = String.Format("Text: {0}, line/column: {1}", diagnostic.GetMessage, diagnostic?.Location?.GetLineSpan())
                            If messageCallback IsNot Nothing Then messageCallback.Invoke(strText)
                        End If
                    Next

                    ' The complete generated source, not CodeInput alone, is passed along with the
                    ' collected diagnostics, because their locations refer to that full text.
                    compileError = New clsCodeCompileError(FullCode, diagnosticError, vbCrLf)

                    Return False

                Else
                    ms.Seek(0, SeekOrigin.Begin)
                    Dim assembly As Reflection.Assembly = Reflection.Assembly.Load(ms.ToArray())

                    If messageCallback IsNot Nothing Then messageCallback.Invoke("Keine Fehler")

                    AssemblyOutput = assembly.GetType("Class1")

                End If

            End Using

            ' Reached only after a successful emit; the constructor is chosen the same way as in
            ' the first overload.
            ClassObjectOutput = AssemblyOutput.GetConstructors()(0).Invoke(New Object() {RefCache})

            CompileCode = True
        Catch ex As Exception
            LogError(ex, True)

            LogInfo(String.Format("Ex in CompileCode of {0}", IdForLog), True)

            CompileCode = False
        End Try
    End Function

    ''' <summary>
    ''' Turns each flag into a conditional-compilation line, each preceded by a line break. For
    ''' example, {"DEBUG=True"} gives a line break followed by "#Const DEBUG=True". A list that
    ''' PortingFromFramework.IsNothing rejects yields an empty string.
    ''' </summary>
    Private Function GenerateCodeForCompilerFlags(input As List(Of String)) As String
        GenerateCodeForCompilerFlags = ""
        Try
            If Not PortingFromFramework.IsNothing(input) Then
                For Each flag As String In input
                    GenerateCodeForCompilerFlags = GenerateCodeForCompilerFlags & vbCrLf & String.Format("#Const {0}", flag)
                Next
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Parses the source into one syntax tree and builds a DLL compilation. Its references are the
    ''' core library, the executing, calling and entry assemblies, the two SiMon DLLs expected
    ''' beside the executing assembly, and the assemblies those three reference. Returns True once
    ''' the compilation object exists; binding errors surface only later, in Emit. Any exception,
    ''' such as a missing DLL file or an entry assembly that cannot be read, is logged and gives
    ''' False.
    ''' </summary>
    Private Function VBAssemblyCreation(ByRef sourceCode As String, ByRef CompileOutput As Compilation) As Boolean
        VBAssemblyCreation = False
        Try
            Dim syntaxTree = Microsoft.CodeAnalysis.VisualBasic.VisualBasicSyntaxTree.ParseText(sourceCode)
            Dim compilationOptions = New Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, scriptClassName:="Script")

            ' Because the VB core runtime is not embedded, calls into Microsoft.VisualBasic from
            ' the generated code bind to that library among the references.
            Dim compilationOptionsWithEmbedVBCoreRuntime As Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilationOptions = compilationOptions.WithEmbedVbCoreRuntime(False)

            Dim SingleTree As New ObservableCollection(Of Microsoft.CodeAnalysis.VisualBasic.VisualBasicSyntaxTree)
            SingleTree.Add(syntaxTree)

            Dim CallingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetCallingAssembly()
            Dim ExecutingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim EntryAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()


            Dim ExecutingAssemblyLocation As String = ExecutingAssembly.Location
            Dim PathToSiMon_DLL_Standard As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(ExecutingAssemblyLocation), "SiMon_DLL_Standard.dll")
            Dim PathToSiMon_Classes As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(ExecutingAssemblyLocation), "SiMon_Classes.dll")

            ' Used only as the assembly name; nothing is written to this path.
            Dim outFile As String = System.IO.Path.GetRandomFileName()

            ' The fixed references come first and the loops below only append. Both SiMon paths
            ' assume the DLLs are deployed in the executing assembly's folder; a missing file
            ' makes CreateFromFile throw, which ends in False.
            Dim myReferencesOb As MetadataReference() = {
                    MetadataReference.CreateFromFile(GetType(Object).Assembly.Location),
                    MetadataReference.CreateFromFile(ExecutingAssemblyLocation),
                    MetadataReference.CreateFromFile(CallingAssembly.Location),
                    MetadataReference.CreateFromFile(EntryAssembly.Location),
                    MetadataReference.CreateFromFile(PathToSiMon_DLL_Standard),
                    MetadataReference.CreateFromFile(PathToSiMon_Classes)
                    }

            ' Tracks simple names across all three loops so that an assembly referenced by several
            ' of them is added once. Only Name is compared, so when two versions share a name, the
            ' first one met is kept.
            Dim newNameList As New List(Of String)

            For Each item As System.Reflection.AssemblyName In ExecutingAssembly.GetReferencedAssemblies
                If Not (newNameList.Contains(item.Name)) Then
                    newNameList.Add(item.Name)
                    ' Assembly.Load resolves the reference to a loaded assembly in order to get
                    ' its file path. If the assembly cannot be loaded, the exception aborts the
                    ' whole method with False.
                    Dim tmpAsm As PortableExecutableReference = MetadataReference.CreateFromFile(System.Reflection.Assembly.Load(item).Location)
                    ' Growing the array by one per addition keeps it an exact-size
                    ' MetadataReference array for VisualBasicCompilation.Create.
                    Array.Resize(myReferencesOb, myReferencesOb.Length + 1)
                    myReferencesOb(myReferencesOb.Length - 1) = tmpAsm
                End If
            Next


            ' Same pattern for the calling assembly's references; names already taken from the
            ' executing assembly are skipped.
            For Each item As System.Reflection.AssemblyName In CallingAssembly.GetReferencedAssemblies
                If Not (newNameList.Contains(item.Name)) Then
                    newNameList.Add(item.Name)
                    Dim tmpAsm As PortableExecutableReference = MetadataReference.CreateFromFile(System.Reflection.Assembly.Load(item).Location)
                    Array.Resize(myReferencesOb, myReferencesOb.Length + 1)
                    myReferencesOb(myReferencesOb.Length - 1) = tmpAsm
                End If
            Next

            ' Same pattern for the entry assembly's references, skipping names collected by the
            ' two earlier loops.
            For Each item As System.Reflection.AssemblyName In EntryAssembly.GetReferencedAssemblies
                If Not (newNameList.Contains(item.Name)) Then
                    newNameList.Add(item.Name)
                    Dim tmpAsm As PortableExecutableReference = MetadataReference.CreateFromFile(System.Reflection.Assembly.Load(item).Location)
                    Array.Resize(myReferencesOb, myReferencesOb.Length + 1)
                    myReferencesOb(myReferencesOb.Length - 1) = tmpAsm
                End If
            Next

            newNameList.Clear()

            'Application deployment: https://github.com/dotnet/roslyn/wiki/Runtime-code-generation-using-Roslyn-compilations-in-C%23 

            Debug.Print("Compile Output File: " & outFile)

            ' The single syntax tree, the reference array and the options are combined here. The
            ' result is handed back through CompileOutput for the caller to emit.
            CompileOutput = Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilation.Create(outFile, SingleTree, myReferencesOb, compilationOptionsWithEmbedVBCoreRuntime)

            VBAssemblyCreation = True

        Catch ex As Exception
            LogError(ex, True)

            VBAssemblyCreation = False
        End Try
    End Function

    ''' <summary>
    ''' Appends to output and keeps whatever it already holds. First comes the general code, with
    ''' markers bound to the Shared Cache field, then one wrapped Sub per template and one per
    ''' simple macro. Each generated Sub takes seven ByRef parameters in the order InvokeMacro and
    ''' InvokeMacroVorlage pass them. Each Sub catches its own exceptions through
    ''' SI.ErrorLogForMacros. Returns False only if building the text throws.
    ''' </summary>
    Public Function GetMacroCode(allgemeinerCode As String, usedMacroVs As IEnumerable(Of clsMacroVorlage), usedMacros As IEnumerable(Of clsMacro), ByRef output As String) As Boolean
        GetMacroCode = False
        Try
            ' General code is placed at class level, so its markers use Cache, the Shared field
            ' from CodeStartupHeader, rather than a parameter.
            If Not String.IsNullOrWhiteSpace(allgemeinerCode) Then
                '' Allgemeinen Code hinzufügen
                output = output & vbCrLf & ReplaceInMacro(allgemeinerCode, enumMacroTextType.allgemeinerMacroCode)

                output = output & vbCrLf
                output = output & vbCrLf
            End If

            '' Codes der Macro-Vorlagen hinzufügen
            For Each Macrovorlage As clsMacroVorlage In usedMacroVs
                If Not String.IsNullOrEmpty(Macrovorlage.MacroText) Then

                    Dim VorlageTemp As String = ""
                    'Macros@Me ersetzen
                    VorlageTemp = ReplaceInMacro(Macrovorlage)

                    ' The name is Sub plus the template ID; for example, ID 7 gives Sub7, which is
                    ' the name InvokeMacroVorlage builds. A template with empty MacroText gets no
                    ' Sub, so invoking it fails inside InvokeMember and returns Nothing.
                    output = output & vbCrLf & "Public Shared Sub Sub" & CStr(Macrovorlage.ID) & "(ByRef SI As clsCacheBase, ByRef Macro as clsMacro, ByRef MyName as String, ByRef Trigger as String, ByRef Worker as clsSiMonMFRBackgroundWorker, ByRef InputDKs as clsMacroDictionary(of string, clsDataKonfig), ByRef OutputDKs as clsMacroDictionary(of string, clsDataKonfig))"
                    output = output & vbCrLf & "Try"
                    output = output & vbCrLf & VorlageTemp
                    output = output & vbCrLf & "Catch ex as Exception"
                    output = output & vbCrLf & "SI.ErrorLogForMacros(ex)"
                    output = output & vbCrLf & "End Try"
                    output = output & vbCrLf & "End Sub"

                    output = output & vbCrLf
                    output = output & vbCrLf

                End If
            Next

            '' Codes der nicht benötigten Macros
            For Each Macro As clsMacro In usedMacros.Where(Function(x) (String.IsNullOrEmpty(x.refMacroVorlage) And x.MetaData Is Nothing) Or x.MacroTypeBasedOnMetaData = MetaMacroType.NotSet)
                If Not String.IsNullOrEmpty(Macro.MacroText) Then

                    Dim VorlageTemp As String = ""
                    'Macros@Me ersetzen
                    VorlageTemp = ReplaceInMacro(Macro)

                    ' SubSimple plus the macro ID matches what InvokeMacro calls. This keeps these
                    ' Subs apart from the template Subs even when a macro and a template share an
                    ' ID number.
                    output = output & vbCrLf & "Public Shared Sub SubSimple" & CStr(Macro.ID) & "(ByRef SI As clsCacheBase, ByRef Macro as clsMacro, ByRef MyName as String, ByRef Trigger as String, ByRef Worker as clsSiMonMFRBackgroundWorker, ByRef InputDKs as clsMacroDictionary(of string, clsDataKonfig), ByRef OutputDKs as clsMacroDictionary(of string, clsDataKonfig))"
                    output = output & vbCrLf & "Try"
                    output = output & vbCrLf & VorlageTemp
                    output = output & vbCrLf & "Catch ex as Exception"
                    output = output & vbCrLf & "SI.ErrorLogForMacros(ex)"
                    output = output & vbCrLf & "End Try"
                    output = output & vbCrLf & "End Sub"

                    output = output & vbCrLf
                    output = output & vbCrLf

                End If
            Next

            GetMacroCode = True
        Catch ex As Exception
            LogError(ex, True)

            GetMacroCode = False
        End Try

    End Function

    ''' <summary>
    ''' Emits one Sub per rule with IstAktiv = 1 and at least one detail, named Sub plus the rule
    ''' name as InvokeRegel expects; the name is inserted unchanged. The Sub's parameter Cache
    ''' shadows the Shared field inside the Sub, so the Cache calls produced by RegelToCode go to
    ''' the instance the invoker passes.
    ''' </summary>
    Public Function GetRegelCode(usedRegeln As IEnumerable(Of clsRegel), _Meldungen As IEnumerable(Of clsMeldung), ByRef output As String) As Boolean
        GetRegelCode = False
        Try
            '' Codes der benötigten Regeln hinzufügen
            For Each Regel As clsRegel In usedRegeln
                If Regel.IstAktiv = 1 AndAlso Regel.RegelDetails.Count > 0 Then

                    output = output & vbCrLf & "Public Shared Sub Sub" & Regel.sName & "(ByRef Cache As clsCacheBase)"
                    output = output & vbCrLf & "Try"
                    ' The cast requires _Meldungen to be an ObservableCollection at run time. Any
                    ' other enumerable throws InvalidCastException, which ends the whole call with
                    ' False.
                    output = output & vbCrLf & RegelToCode(Regel, CType(_Meldungen, ObservableCollection(Of clsMeldung)))
                    output = output & vbCrLf & "Catch ex As Exception"
                    output = output & vbCrLf & "Cache.LogErrorForRegeln(ex)"
                    output = output & vbCrLf & "End Try"
                    output = output & vbCrLf & "End Sub"

                    output = output & vbCrLf
                    output = output & vbCrLf

                End If
            Next

            GetRegelCode = True
        Catch ex As Exception
            LogError(ex, True)

            GetRegelCode = False
        End Try

    End Function

    ''' <summary>
    ''' Each non-empty formula becomes a Func function through ReturnSingleFormelFunction. A failure
    ''' there is logged by that method while the loop continues, and the result is set to True once
    ''' the loop ends.
    ''' </summary>
    Public Function GetFormelCode(usedFormeln As ObservableCollection(Of clsFormel), ByRef output As String) As Boolean
        GetFormelCode = False
        Try
            '' Codes der benötigten Formeln hinzufügen
            For Each Formel As clsFormel In usedFormeln
                If Not String.IsNullOrEmpty(Formel.formel) Then

                    GetFormelCode = ReturnSingleFormelFunction(Formel.formel, Formel.sName, output)

                End If
            Next

            GetFormelCode = True
        Catch ex As Exception
            LogError(ex, True)

            GetFormelCode = False
        End Try
    End Function

    ''' <summary>
    ''' Same body as the ObservableCollection overload. That overload is chosen when the argument's
    ''' static type is ObservableCollection; this one handles any other enumerable.
    ''' </summary>
    Public Function GetFormelCode(usedFormeln As IEnumerable(Of clsFormel), ByRef output As String) As Boolean
        GetFormelCode = False
        Try
            '' Codes der benötigten Formeln hinzufügen
            For Each Formel As clsFormel In usedFormeln
                If Not String.IsNullOrEmpty(Formel.formel) Then

                    GetFormelCode = ReturnSingleFormelFunction(Formel.formel, Formel.sName, output)

                End If
            Next

            GetFormelCode = True
        Catch ex As Exception
            LogError(ex, True)

            GetFormelCode = False
        End Try
    End Function

    ''' <summary>
    ''' Produces a one-expression function. Markers are translated, lines that begin with an
    ''' apostrophe in the first column are dropped, and the rest follows Return. For example, name
    ''' Avg with formula "&lt;&lt;T1&gt;&gt; / 2" yields FuncAvg(ByVal SI As clsCacheBase) As Object
    ''' with the body Return SI.Wert("T1") / 2. Indented comment lines are kept because only
    ''' StartsWith is tested.
    ''' </summary>
    Public Function ReturnSingleFormelFunction(input As String, formelName As String, ByRef output As String) As Boolean
        ReturnSingleFormelFunction = False
        Try
            '' Code in Formel kommentarbereinigen und in Array überführen
            Dim cleanedLines As String() = ReplaceInFormel(input).Split({vbCrLf}, StringSplitOptions.None)

            '' Array der Codezeilen iterieren und Kommentarzeilen entfernen
            '' Danach die übrigen Zeilen wieder im String zusammen führen
            Dim cleanedCode As String = String.Join(vbCrLf, cleanedLines.Where(Function(x) Not x.StartsWith("'")))

            output = output & vbCrLf & "Public Shared Function Func" & formelName & "(ByVal SI As clsCacheBase) As Object"
            ' Only the first remaining line is sure to belong to the Return expression; later
            ' lines join it only through VB line continuation.
            output = output & vbCrLf & "Return " & cleanedCode
            output = output & vbCrLf & "End Function"

            ReturnSingleFormelFunction = True
        Catch ex As Exception
            LogError(ex, True)

            ReturnSingleFormelFunction = False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites a template's markers for macro code, binding them to the SI parameter. A Nothing
    ''' template throws at the first line, outside the Try.
    ''' </summary>
    Public Function ReplaceInMacro(_macroV As clsMacroVorlage) As String
        ReplaceInMacro = _macroV.MacroText
        Try
            ReplaceInMacro = ReplaceInMacro(_macroV.MacroText, enumMacroTextType.macroCode)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Same as the template overload but for a single macro; its markers are also bound to SI.
    ''' </summary>
    Public Function ReplaceInMacro(_macro As clsMacro) As String
        ReplaceInMacro = _macro.MacroText
        Try
            ReplaceInMacro = ReplaceInMacro(_macro.MacroText, enumMacroTextType.macroCode)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Translates the marker syntax into calls on the named cache variable. Order matters:
    ''' "&gt;&gt;(" is replaced before "&gt;&gt;" so that an argument list survives. With SI,
    ''' "&lt;&lt;Temp&gt;&gt;(3)" becomes SI.MacroWert("Temp",3), while "&lt;&lt;Temp&gt;&gt;"
    ''' becomes SI.MacroWert("Temp"). {{X}} and [[X]] become DKBeforeLastValue("X") and
    ''' DKCourse("X").
    ''' </summary>
    Public Function ReplaceInMacro(_macroText As String, cacheVarName As String) As String
        ReplaceInMacro = _macroText
        Try
            ReplaceInMacro = ReplaceInMacro.Replace("<<", String.Format("{0}.MacroWert(""", cacheVarName))
            ReplaceInMacro = ReplaceInMacro.Replace(">>(", """,")
            ReplaceInMacro = ReplaceInMacro.Replace(">>", """)")
            ReplaceInMacro = ReplaceInMacro.Replace("{{", String.Format("{0}.DKBeforeLastValue(""", cacheVarName))
            ReplaceInMacro = ReplaceInMacro.Replace("}}", """)")
            ReplaceInMacro = ReplaceInMacro.Replace("[[", String.Format("{0}.DKCourse(""", cacheVarName))
            ReplaceInMacro = ReplaceInMacro.Replace("]]", """)")
            ' $NAME$ is meant for use inside a string literal: "Hi $NAME$" becomes "Hi " & MyName
            ' & "". MyName must therefore be in scope, as it is when it is a parameter of the
            ' generated macro Subs.
            ReplaceInMacro = ReplaceInMacro.Replace("$NAME$", """ & MyName & """)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Maps the text type to the variable the code will see. Macro bodies get SI, the first
    ''' parameter of the generated Subs; general code gets Cache, the Shared field. unknown returns
    ''' the text unchanged.
    ''' </summary>
    Public Function ReplaceInMacro(_macroText As String, type As enumMacroTextType) As String
        ReplaceInMacro = _macroText
        Dim CacheVarName As String = ""

        Select Case type
            Case enumMacroTextType.macroCode
                CacheVarName = "SI"
            Case enumMacroTextType.allgemeinerMacroCode
                CacheVarName = "Cache"
            Case Else
                Exit Function
        End Select

        ReplaceInMacro = ReplaceInMacro(_macroText, CacheVarName)
    End Function

    ''' <summary>
    ''' A Nothing formula object throws at the first line, before the Try.
    ''' </summary>
    Public Function ReplaceInFormel(_formel As clsFormel) As String
        ReplaceInFormel = _formel.formel
        Try
            ReplaceInFormel = ReplaceInFormel(_formel.formel)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Formula markers map to SI.Wert and SI.DKBeforeLastValue. Unlike macros there is no
    ''' "&gt;&gt;(" form, so "&lt;&lt;X&gt;&gt;(1)" becomes SI.Wert("X")(1), and [[ ]] and $NAME$
    ''' are left as written.
    ''' </summary>
    Public Function ReplaceInFormel(_formelText As String) As String
        ReplaceInFormel = _formelText
        Try
            ReplaceInFormel = ReplaceInFormel.Replace("<<", "SI.Wert(""")
            ReplaceInFormel = ReplaceInFormel.Replace(">>", """)")
            ReplaceInFormel = ReplaceInFormel.Replace("{{", "SI.DKBeforeLastValue(""")
            ReplaceInFormel = ReplaceInFormel.Replace("}}", """)")
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Builds the body of a rule Sub as nested If blocks. The outer If tests the joined detail
    ''' conditions. Its True branch runs the results with ErgTyp True only when the stored rule
    ''' state, read with valuetyp 2, is not already 1; the Else branch runs the other results only
    ''' when the state is not already 0. Each inner block ends by storing the new state, so results
    ''' fire once per change unless TriggerAlways is true.
    ''' </summary>
    Public Function RegelToCode(Regel As clsRegel, Meldungen As ObservableCollection(Of clsMeldung)) As String
        RegelToCode = ""
        Try

            RegelToCode = "if "
            Dim CodeRegelDetails As String = ""
            For Each singleDetail As clsRegelDetail In Regel.RegelDetails

                Dim CodeRegelDetailTmp As String = ""
                ' Every detail compares the referenced data config value, read with valuetyp 4,
                ' against a right-hand side chosen by CTyp. Types not listed keep the literal 0.
                Dim DatakonfigWert As String = "Cache.RegelWert(""" & singleDetail.refDataKonfig & """, asTemp:=False, valuetyp:=4)"
                Dim CValue As String = "0"
                Select Case singleDetail.CTyp
                    Case clsRegel.RegelCTyp.DK
                        CValue = "Cache.RegelWert(""" & singleDetail.CValue & """, asTemp:=False, valuetyp:=4)"
                    Case clsRegel.RegelCTyp.formel
                        CValue = "Cache.GetFormelErgFromMain(""" & singleDetail.CValue & """)"
                    Case clsRegel.RegelCTyp.[String]
                        ' Double quotes in the value are doubled inside the literal.
                        CValue = """" & Replace(singleDetail.CValue, """", """""") & """"
                    Case clsRegel.RegelCTyp.TriggerState
                        ' TriggerState turns the detail into True = True, a term that is always
                        ' true. It also sets COperator on the passed detail object itself, so the
                        ' change remains in the caller's rule.
                        DatakonfigWert = "True"
                        CValue = DatakonfigWert
                        singleDetail.COperator = "="
                End Select


                ' An unknown operator skips the detail entirely. For example, refDataKonfig T1
                ' with String value 5 and ">" gives (Cache.RegelWert("T1", asTemp:=False,
                ' valuetyp:=4) > "5"). Only the two prefix and suffix tests lower-case both sides;
                ' enthaelt compares case-sensitively.
                Select Case singleDetail.COperator
                    Case "="
                        CodeRegelDetailTmp = DatakonfigWert & " = " & CValue
                    Case ">"
                        CodeRegelDetailTmp = DatakonfigWert & " > " & CValue
                    Case "<"
                        CodeRegelDetailTmp = DatakonfigWert & " < " & CValue
                    Case "<="
                        CodeRegelDetailTmp = DatakonfigWert & " <= " & CValue
                    Case ">="
                        CodeRegelDetailTmp = DatakonfigWert & " >= " & CValue
                    Case "<>"
                        CodeRegelDetailTmp = DatakonfigWert & " <> " & CValue
                    Case "enthaelt"
                        CodeRegelDetailTmp = DatakonfigWert & ".Contains(" & CValue & ") = True"
                    Case "enthaelt nicht"
                        CodeRegelDetailTmp = DatakonfigWert & ".Contains(" & CValue & ") = False"
                    Case "beginnt mit"
                        CodeRegelDetailTmp = DatakonfigWert & ".ToLower().StartsWith(" & CValue & ".ToLower()) = True"
                    Case "endet mit"
                        CodeRegelDetailTmp = DatakonfigWert & ".ToLower().EndsWith(" & CValue & ".ToLower()) = True"
                    Case Else
                        Continue For
                End Select


                ' BOperator is inserted verbatim between the parenthesised terms; for example, And
                ' gives (a) And (b).
                If Not String.IsNullOrEmpty(CodeRegelDetails) Then
                    CodeRegelDetails = CodeRegelDetails & " " & Regel.BOperator & " "
                End If
                CodeRegelDetails = CodeRegelDetails & "(" & CodeRegelDetailTmp & ")"
            Next

            CodeRegelDetails = CodeRegelDetails & " Then"


            Dim CodeRegelErgAktiv As String = ""
            Dim CodeRegelErgNichtAktiv As String = ""

            ' Regel.TriggerAlways is inlined as text, so its string form, such as True or False,
            ' becomes part of the condition.
            CodeRegelErgAktiv = CodeRegelErgAktiv & Environment.NewLine & "If (1 <> Cache.RegelWert(""" & Regel.sName & """, asTemp:=False, valuetyp:=2)) Or (" & Regel.TriggerAlways & " = True) Then"
            CodeRegelErgNichtAktiv = CodeRegelErgNichtAktiv & Environment.NewLine & "If (0 <> Cache.RegelWert(""" & Regel.sName & """, asTemp:=False, valuetyp:=2)) Or (" & Regel.TriggerAlways & " = True) Then"

            For Each RegelErg As clsRegelErg In Regel.RegelErg
                Select Case RegelErg.RegTyp

                    Case clsRegel.RegelCTyp.Export

                        Dim CodeRegelErgTmp As String = ""
                        ' The result's index in RegelErg makes variable names such as Export2
                        ' unique within the generated Sub, since both branches live in the same
                        ' method.
                        CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Dim Export" & Regel.RegelErg.IndexOf(RegelErg) & " = Cache.ReturnExportFirstOrDefault(""" & RegelErg.ErgValue & """)"
                        CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "If Not (Export" & Regel.RegelErg.IndexOf(RegelErg) & " is nothing) Then"
                        CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "    Cache.DoExport(Export" & Regel.RegelErg.IndexOf(RegelErg) & ")"
                        CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "End If"

                        If RegelErg.ErgTyp = True Then
                            CodeRegelErgAktiv = CodeRegelErgAktiv & CodeRegelErgTmp
                        Else
                            CodeRegelErgNichtAktiv = CodeRegelErgNichtAktiv & CodeRegelErgTmp
                        End If

                    Case clsRegel.RegelCTyp.Meldung

                        Dim CodeRegelErgTmp As String = ""

                        ' Looks up the message whose name equals TargetDataKonfig. If none exists,
                        ' this result emits no code.
                        Dim Meldung As clsMeldung = Meldungen.FirstOrDefault(Function(x) x.sName = RegelErg.TargetDataKonfig)

                        If Not PortingFromFramework.IsNothing(Meldung) Then

                            Select Case Meldung.Typ
                                Case clsMeldung.MeldungTyp.eMail
                                    ' The eMail case relies on a Calc type that can be resolved
                                    ' through the header's imports and the references.
                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Dim Mail" & Regel.RegelErg.IndexOf(RegelErg) & " As New Calc()"

                                    Dim TextL3 As String = Meldung.Text1
                                    ' Quotes are doubled so the text fits a VB literal, and each
                                    ' LF closes the literal and continues it on a new line. TextL3
                                    ' drops the LF itself, while the full-text argument re-inserts
                                    ' vbLf between the pieces.
                                    TextL3 = TextL3.Replace("""", """""").Replace(vbLf, """ &" & vbLf & """")

                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Mail" & Regel.RegelErg.IndexOf(RegelErg) & ".sendMail(Cache.MeldungTextReplace(""" & Meldung.getFullTextForEmail.Replace("""", """""").Replace(vbLf, """ & vbLf &" & vbLf & """") & """), Cache.MailZielReplace(""" & Replace(Meldung.Ziel, """", """""") & """), Cache.MeldungTextReplace(""" & TextL3 & """))"
                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Mail" & Regel.RegelErg.IndexOf(RegelErg) & " = Nothing"

                                Case clsMeldung.MeldungTyp.Log
                                    'ErrorMsg
                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "'Cache.MessageWCFInst.WriteMsg(""" & Meldung.Ziel & """, 1, """", 3, 0, """", Cache.MeldungTextReplace(""" & Meldung.Text1 & """), Cache.MeldungTextReplace(""" & Meldung.Text2 & """), Cache.MeldungTextReplace(""" & Meldung.Text3 & """), Cache.MeldungTextReplace(""" & Meldung.Text4 & """), Cache.MeldungTextReplace(""" & Meldung.Text5 & """))"

                                Case clsMeldung.MeldungTyp.Meldung
                                    'ErrorMsg
                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "'Cache.MessageWCFInst.WriteMsg(""" & Meldung.Ziel & """, 2, """", 0, 0, """", Cache.MeldungTextReplace(""" & Meldung.Text1 & """), Cache.MeldungTextReplace(""" & Meldung.Text2 & """), Cache.MeldungTextReplace(""" & Meldung.Text3 & """), Cache.MeldungTextReplace(""" & Meldung.Text4 & """), Cache.MeldungTextReplace(""" & Meldung.Text5 & """))"

                                Case clsMeldung.MeldungTyp.Notiz
                                    'ErrorMsg
                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "'Cache.MessageWCFInst.WriteMsg(-1, 4, """", 4, 0, """", Cache.MeldungTextReplace(""" & Meldung.Text1 & """), Cache.MeldungTextReplace(""" & Meldung.Text2 & """), Cache.MeldungTextReplace(""" & Meldung.Text3 & """), Cache.MeldungTextReplace(""" & Meldung.Text4 & """), Cache.MeldungTextReplace(""" & Meldung.Text5 & """))"

                                Case clsMeldung.MeldungTyp.InternalMessage
                                    'InternalMessage
                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Dim M" & Regel.RegelErg.IndexOf(RegelErg) & " = Cache.ReturnMeldungSingleForRegeln(""" & RegelErg.TargetDataKonfig & """)"
                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Cache.MeldungToFile(M" & Regel.RegelErg.IndexOf(RegelErg) & ")"

                                Case clsMeldung.MeldungTyp.SMS
                                    ' SMS joins Text1 to Text4 with Environment.NewLine into one
                                    ' body and passes Text5 and the message name separately.
                                    ' Unlike PUSH, it does not run the texts through
                                    ' MeldungTextReplace.
                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Cache.SendSMSForRegeln(""" & Replace(Meldung.Ziel, """", """""") & """, """ & Replace(Meldung.Text1, """", """""") & """ & Environment.NewLine & """ & Replace(Meldung.Text2, """", """""") & """ & Environment.NewLine & """ & Replace(Meldung.Text3, """", """""") & """ & Environment.NewLine & """ & Replace(Meldung.Text4, """", """""") & """, """ & Replace(Meldung.Text5, """", """""") & """, """ & Meldung.sName & """)"
                                Case clsMeldung.MeldungTyp.PUSH
                                    CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Cache.SendPUSHForRegeln(Cache.MeldungTextReplace(""" & Replace(Meldung.Text1, """", """""") & """), Cache.MeldungTextReplace(""" & Replace(Meldung.Text2, """", """""") & """), Cache.MeldungTextReplace(""" & Replace(Meldung.Text3, """", """""") & """))"

                            End Select


                            If RegelErg.ErgTyp = True Then
                                CodeRegelErgAktiv = CodeRegelErgAktiv & CodeRegelErgTmp
                            Else
                                CodeRegelErgNichtAktiv = CodeRegelErgNichtAktiv & CodeRegelErgTmp
                            End If

                        End If

                    Case clsRegel.RegelCTyp.Macro

                        Dim CodeRegelErgTmp As String = ""
                        ' Macro results name the macro by ErgValue and pass the rule name, leaving
                        ' execution to the cache at run time.
                        CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Cache.MacroAusfuehrenForRegel(""" & RegelErg.ErgValue & """,""" & Regel.sName & """)"

                        If RegelErg.ErgTyp = True Then
                            CodeRegelErgAktiv = CodeRegelErgAktiv & CodeRegelErgTmp
                        Else
                            CodeRegelErgNichtAktiv = CodeRegelErgNichtAktiv & CodeRegelErgTmp
                        End If


                    Case Else

                        Dim CodeRegelErgTmp As String = ""
                        Dim CodeRegelErgTmpErgValue As String = ""
                        Select Case RegelErg.RegTyp
                            Case clsRegel.RegelCTyp.TriggerState
                                ' Continue For skips this result entirely, so a TriggerState
                                ' result writes nothing.
                                Continue For
                            Case clsRegel.RegelCTyp.DK
                                CodeRegelErgTmpErgValue = "Cache.RegelWert(""" & RegelErg.ErgValue & """, asTemp:=False, valuetyp:=4)"
                            Case clsRegel.RegelCTyp.[String]
                                ' A numeric value is emitted as an invariant number literal so the
                                ' target receives a number; anything else becomes a string literal.
                                If PortingFromFramework.IsNumeric(RegelErg.ErgValue) Then
                                    CodeRegelErgTmpErgValue = CDbl(RegelErg.ErgValue).ToString(Globalization.CultureInfo.InvariantCulture)
                                Else
                                    CodeRegelErgTmpErgValue = """" & Replace(RegelErg.ErgValue, """", """""") & """"
                                End If
                            Case clsRegel.RegelCTyp.formel
                                ' Results read formulas through GetFormelErg, whereas the
                                ' conditions above use GetFormelErgFromMain.
                                CodeRegelErgTmpErgValue = "Cache.GetFormelErg(""" & RegelErg.ErgValue & """)"
                        End Select

                        ' The value is assigned to the target data config through RegelWert with
                        ' valuetyp 4.
                        CodeRegelErgTmp = CodeRegelErgTmp & Environment.NewLine & "Cache.RegelWert(""" & RegelErg.TargetDataKonfig & """, asTemp:=False, valuetyp:=4) = " & CodeRegelErgTmpErgValue

                        If RegelErg.ErgTyp = True Then
                            CodeRegelErgAktiv = CodeRegelErgAktiv & CodeRegelErgTmp
                        Else
                            CodeRegelErgNichtAktiv = CodeRegelErgNichtAktiv & CodeRegelErgTmp
                        End If
                End Select

            Next


            'Immer Aktiv setzen!

            CodeRegelErgAktiv = CodeRegelErgAktiv & Environment.NewLine & "Cache.RegelWert(""" & Regel.sName & """, asTemp:=False, valuetyp:=2) = 1"
            ' The state writes sit inside the inner If, so the stored state changes only when that
            ' branch actually runs.
            CodeRegelErgNichtAktiv = CodeRegelErgNichtAktiv & Environment.NewLine & "Cache.RegelWert(""" & Regel.sName & """, asTemp:=False, valuetyp:=2) = 0"


            ' Assembly order: "if " plus the conditions and " Then", the activating block, End if,
            ' else, the deactivating block, End if, and a final End if that closes the outer test.
            RegelToCode = RegelToCode & CodeRegelDetails & CodeRegelErgAktiv & Environment.NewLine & "End if" & Environment.NewLine & "else" & CodeRegelErgNichtAktiv & Environment.NewLine & "End if" & Environment.NewLine & "End if"
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Calls a member on the compiled type by name with the module's binding flags; for the Shared
    ''' members emitted here, MyClassObject is not needed as the target. Type.InvokeMember copies
    ''' values of ByRef parameters back into args. Any exception, including one wrapped from the
    ''' invoked code, is logged and gives Nothing.
    ''' </summary>
    Public Function InvokeMember(name As String, MyAssembly As Type, MyClassObject As Object, ByRef args() As Object) As Object
        InvokeMember = Nothing
        Try
            InvokeMember = MyAssembly.InvokeMember(name, _bindFlags, Nothing, MyClassObject, args)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    Public Function InvokeFormel(name As String, ByRef FormelAssembly As Type, ByRef FormelClassObject As Object, ByRef CacheRef As clsCacheBase) As Object
        InvokeFormel = Nothing
        Try
            Dim args(0) As Object
            args(0) = CacheRef
            ' Func plus the name matches ReturnSingleFormelFunction. For example, Avg calls
            ' FuncAvg with the cache as its single argument and returns the formula's value.
            InvokeFormel = InvokeMember(String.Format("Func{0}", name), FormelAssembly, FormelClassObject, args)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    Public Function InvokeRegel(name As String, ByRef RegelAssembly As Type, ByRef RegelClassObject As Object, ByRef CacheRef As clsCacheBase) As Object
        InvokeRegel = Nothing
        Try
            Dim args(0) As Object
            args(0) = CacheRef
            ' Sub plus the rule name matches GetRegelCode. Generated Subs return nothing, so the
            ' result is Nothing on success too.
            InvokeRegel = InvokeMember(String.Format("Sub{0}", name), RegelAssembly, RegelClassObject, args)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    Public Function InvokeMacro(id As Long, ByRef MacroAssembly As Type, ByRef MacroClassObject As Object, ByRef CacheRef As clsCacheBase, ByRef MacroRef As clsMacro, _TriggerName As String, ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object
        InvokeMacro = Nothing
        Try
            ' Seven arguments in the order of the generated macro Sub signature. MacroRef must not
            ' be Nothing, because its name and dictionaries are read here.
            Dim args(6) As Object
            args(0) = CacheRef
            args(1) = MacroRef
            args(2) = MacroRef.sName
            args(3) = _TriggerName
            args(4) = _Worker
            args(5) = MacroRef.InputDKDictionary
            args(6) = MacroRef.OutputDKDictionary
            ' SubSimple plus id targets the simple macros from GetMacroCode.
            InvokeMacro = InvokeMember(String.Format("SubSimple{0}", id), MacroAssembly, MacroClassObject, args)
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Function

    Public Function InvokeMacroVorlage(id As Long, ByRef MacroAssembly As Type, ByRef MacroClassObject As Object, ByRef CacheRef As clsCacheBase, ByRef MacroRef As clsMacro, _TriggerName As String, ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object
        InvokeMacroVorlage = Nothing
        Try
            Dim args(6) As Object
            args(0) = CacheRef
            args(1) = MacroRef
            args(2) = MacroRef.sName
            args(3) = _TriggerName
            args(4) = _Worker
            args(5) = MacroRef.InputDKDictionary
            args(6) = MacroRef.OutputDKDictionary
            ' Sub plus id targets template Subs; with the same id, InvokeMacro reaches SubSimple
            ' instead.
            InvokeMacroVorlage = InvokeMember(String.Format("Sub{0}", id), MacroAssembly, MacroClassObject, args)
        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Function


    ''' <summary>
    ''' Returns the imports plus an open Class1 with a Shared Cache field, a private parameterless
    ''' constructor and a public constructor taking RefCache. No End Class is emitted, so callers
    ''' must append it after the member code, as CompileCode does.
    ''' </summary>
    Public Function CodeStartupHeader() As String
        CodeStartupHeader = CodeStartupImports() & vbCrLf & "Public Class Class1" & vbCrLf & "shared Cache As clsCacheBase = nothing" & vbCrLf & "private sub new()" & vbCrLf & "end sub" & vbCrLf & "public sub new(ByRef RefCache)" & vbCrLf & "Cache = RefCache" & vbCrLf & "end sub"
    End Function

    ''' <summary>
    ''' Each namespace listed must be resolvable against the references collected in
    ''' VBAssemblyCreation before the generated code can use its types unqualified.
    ''' </summary>
    Public Function CodeStartupImports() As String
        CodeStartupImports = "Imports System.Math" & vbCrLf &
        "Imports SimonVis" & vbCrLf &
        "Imports SIMON" & vbCrLf &
        "Imports SiMon_Host_Core" & vbCrLf &
        "Imports SiMon_Config" & vbCrLf &
        "Imports System" & vbCrLf &
        "Imports Microsoft.VisualBasic" & vbCrLf &
        "Imports Microsoft.VisualBasic.CompilerServices" & vbCrLf &
        "Imports Microsoft.VisualBasic.CompilerServices.Operators" & vbCrLf &
        "Imports System.Runtime" & vbCrLf &
        "Imports System.Linq" & vbCrLf &
        "Imports System.Linq.Expressions" & vbCrLf &
        "Imports System.Diagnostics" & vbCrLf &
        "Imports SiMon_Classes" & vbCrLf &
        "Imports System.Data.Common" & vbCrLf &
        "Imports System.Net" & vbCrLf &
        "Imports Newtonsoft.Json" & vbCrLf &
        "Imports Newtonsoft.Json.Linq" & vbCrLf &
        "Imports System.Private.Uri" & vbCrLf &
        "Imports System.Collections" & vbCrLf &
        "Imports System.Collections.Generic" & vbCrLf &
        "Imports System.ValueTuple"
    End Function

    ''' <summary>
    ''' Selects the cache variable name in ReplaceInMacro. unknown, or any other value, leaves macro
    ''' text untranslated.
    ''' </summary>
    Public Enum enumMacroTextType As Integer
        unknown = 0
        macroCode = 1
        allgemeinerMacroCode = 2
    End Enum

End Module
