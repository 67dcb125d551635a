Imports System.Collections.ObjectModel
Imports System.Globalization
Imports SiMon_Classes
Imports SiMon_Compile_DLL
Imports Xunit

' Formulas, rules and macros through GetXCode, CompileCode and InvokeX, as the host joins them.
Public Class JobTests

    ''' <summary>
    ''' xUnit creates a new JobTests instance for each test. So each test starts with an empty cache
    ''' and no compiled type.
    ''' </summary>
    Private ReadOnly _Cache As New clsCacheBase()
    Private _Asm As Type
    Private _Obj As Object

    ''' <summary>
    ''' If compilation fails, the assertion message carries both the compiler messages and the full
    ''' generated code.
    ''' </summary>
    Private Sub Compile(code As String)
        Dim messages As ObservableCollection(Of String) = Nothing
        Dim ok As Boolean = modSimonCompiler.CompileCode(code, "test", _Asm, _Obj, messages, _Cache)
        Assert.True(ok, String.Join(vbLf, messages) & vbLf & code)
    End Sub

    ''' <summary>
    ''' A rule's actions write through the cache and the console, so the captured text is returned
    ''' for the tests to search.
    ''' </summary>
    Private Function RunRule(name As String) As String
        Return CompileTests.CaptureConsole(Sub() modSimonCompiler.InvokeRegel(name, _Asm, _Obj, _Cache))
    End Function

    Private Shared Function Detail(refDataKonfig As String, cOperator As String, cValue As String, Optional cTyp As clsRegel.RegelCTyp = clsRegel.RegelCTyp.String) As clsRegelDetail
        Return New clsRegelDetail With {.refDataKonfig = refDataKonfig, .COperator = cOperator, .CValue = cValue, .CTyp = cTyp}
    End Function

    Private Shared Function Erg(regTyp As clsRegel.RegelCTyp, ergTyp As Boolean, ergValue As String, Optional target As String = Nothing) As clsRegelErg
        Return New clsRegelErg With {.RegTyp = regTyp, .ErgTyp = ergTyp, .ErgValue = ergValue, .TargetDataKonfig = target}
    End Function

    Private Shared Function Regel(name As String, details As IEnumerable(Of clsRegelDetail), ergs As IEnumerable(Of clsRegelErg), Optional bOperator As String = "And") As clsRegel
        Return New clsRegel With {.sName = name, .IstAktiv = 1, .BOperator = bOperator,
            .RegelDetails = New ObservableCollection(Of clsRegelDetail)(details),
            .RegelErg = New ObservableCollection(Of clsRegelErg)(ergs)}
    End Function

    ''' <summary>
    ''' Nothing for meldungen becomes an empty collection, so rules without message actions need no
    ''' list.
    ''' </summary>
    Private Sub CompileRules(regeln As IEnumerable(Of clsRegel), Optional meldungen As IEnumerable(Of clsMeldung) = Nothing)
        Dim code As String = ""
        Assert.True(modSimonCompiler.GetRegelCode(regeln, New ObservableCollection(Of clsMeldung)(If(meldungen, {})), code))
        Compile(code)
    End Sub

    <Fact>
    Public Sub Formel_BothOverloads_InvokeFormelGivesValue()
        Dim code As String = ""
        ' Both overloads, one for ObservableCollection and one for List, add to the same code
        ' string. Both formulas then live in one compiled class.
        Assert.True(modSimonCompiler.GetFormelCode(New ObservableCollection(Of clsFormel) From {New clsFormel With {.sName = "Double", .formel = "<<T1>> * 2"}}, code))
        ' A formula may begin with a comment line. {{T1}} reads the value before the last one.
        Assert.True(modSimonCompiler.GetFormelCode(New List(Of clsFormel) From {New clsFormel With {.sName = "Before", .formel = "' the value before the last" & vbCrLf & "{{T1}}"}}, code))
        Compile(code)
        _Cache.RegelWert("T1") = 20
        ' With the course 20 then 21, Double gives 21 * 2 = 42 and Before gives 20.
        _Cache.RegelWert("T1") = 21

        Assert.Equal(42, modSimonCompiler.InvokeFormel("Double", _Asm, _Obj, _Cache))
        Assert.Equal(20, modSimonCompiler.InvokeFormel("Before", _Asm, _Obj, _Cache))
    End Sub

    <Fact>
    Public Sub Regel_RunsActionsOnceAWayAndSetsState_UnlessTriggerAlways()
        ' Once has a True action writing "on" and a False action writing "off" to Out. Always has
        ' only a True action.
        Dim once = Regel("Once", {Detail("A", ">", "5")}, {Erg(clsRegel.RegelCTyp.String, True, "on", "Out"), Erg(clsRegel.RegelCTyp.String, False, "off", "Out")})
        Dim always = Regel("Always", {Detail("A", ">", "5")}, {Erg(clsRegel.RegelCTyp.String, True, "on", "OutAlways")})
        always.TriggerAlways = True
        CompileRules({once, always})

        _Cache.RegelWert("A") = 6
        ' The second run with A still at 6 adds nothing to Out. Actions run only when the rule's
        ' state changes, and the state is stored as 1.
        RunRule("Once") : RunRule("Once")
        Assert.Equal({"on"}, _Cache.DKCourse("Out"))
        Assert.Equal(1, _Cache.RegelWert("Once"))

        _Cache.RegelWert("A") = 1
        ' A drop to 1 flips the state to 0 and runs the False action once, so the course becomes
        ' "on", "off".
        RunRule("Once") : RunRule("Once")
        Assert.Equal({"on", "off"}, _Cache.DKCourse("Out"))
        Assert.Equal(0, _Cache.RegelWert("Once"))

        _Cache.RegelWert("A") = 6
        ' TriggerAlways makes the True action run on every true evaluation, so two runs give two
        ' "on" entries.
        RunRule("Always") : RunRule("Always")
        Assert.Equal({"on", "on"}, _Cache.DKCourse("OutAlways"))
    End Sub

    <Fact>
    Public Sub Regel_Operators()
        ' Each tuple holds the operator, the value to store, the comparand and the expected
        ' result. CObj(6) makes the value column Object, so integers and strings fit in one array.
        ' "beginnt mit" matching "ALARM" against "Alarm an" shows that the text operators ignore
        ' case.
        Dim cases = {("=", CObj(6), "6", True), (">", 6, "5", True), ("<", 6, "5", False), ("<=", 5, "5", True),
                     (">=", 5, "5", True), ("<>", 6, "6", False), ("enthaelt", "Alarm an", "arm", True),
                     ("enthaelt nicht", "Alarm an", "arm", False), ("beginnt mit", "Alarm an", "ALARM", True),
                     ("endet mit", "Alarm an", "aus", False)}
        ' The index from Select gives each case its own rule Op0…Op9, reading its own value V0…V9.
        ' The rules have no actions, so only their state shows the outcome.
        CompileRules(cases.Select(Function(c, i) Regel("Op" & i, {Detail("V" & i, c.Item1, c.Item3)}, {})))

        For i As Integer = 0 To cases.Length - 1
            _Cache.RegelWert("V" & i) = cases(i).Item2
            RunRule("Op" & i)
            ' A false first evaluation leaves the state unset (Nothing). A true one stores a
            ' value, so "fired" is tested as IsNot Nothing.
            Assert.True(cases(i).Item4 = (_Cache.RegelWert("Op" & i) IsNot Nothing), cases(i).Item1)
        Next
    End Sub

    <Fact>
    Public Sub Regel_Comparands_AndBOperator()
        Dim triggerState = Detail(Nothing, Nothing, Nothing, clsRegel.RegelCTyp.TriggerState)
        ' The DK comparand reads B's value (3 = 3), and the formel comparand reads F (3 < 10).
        ' ByQuote needs the quote inside the comparand escaped in the generated code. OrTrue holds
        ' through its third detail, and its unknown operator must still compile. AndFalse cannot
        ' hold, because A cannot be both 3 and 4.
        CompileRules({
            Regel("ByDK", {Detail("A", "=", "B", clsRegel.RegelCTyp.DK)}, {}),
            Regel("ByString", {Detail("A", "=", "3")}, {}),
            Regel("ByQuote", {Detail("Q", "=", "12"" Rohr")}, {}),
            Regel("ByFormel", {Detail("A", "<", "F", clsRegel.RegelCTyp.formel)}, {}),
            Regel("ByTriggerState", {triggerState}, {}),
            Regel("AndFalse", {Detail("A", "=", "3"), Detail("A", "=", "4")}, {}, "And"),
            Regel("OrTrue", {Detail("A", "=", "4"), Detail("A", "unknown", "4"), Detail("A", "=", "3")}, {}, "Or")})
        _Cache.RegelWert("A") = 3
        _Cache.RegelWert("B") = 3
        _Cache.RegelWert("F") = 10
        _Cache.RegelWert("Q") = "12"" Rohr"

        For Each name In {"ByDK", "ByString", "ByQuote", "ByFormel", "ByTriggerState", "OrTrue"}
            RunRule(name)
            ' The stored state is compared with 1 as an Object, so any numeric 1 passes.
            Assert.True(1 = _Cache.RegelWert(name), name)
        Next
        RunRule("AndFalse")
        Assert.Null(_Cache.RegelWert("AndFalse"))
        Assert.Equal("=", triggerState.COperator)
    End Sub

    <Fact>
    Public Sub Regel_Actions()
        ' Quotes in the target and the texts check that message fields are escaped when put into
        ' generated code.
        Dim meldungen = {
            New clsMeldung With {.sName = "Mail", .Typ = clsMeldung.MeldungTyp.eMail, .Ziel = """Ops"" <ops@example.org>", .Text1 = "Alarm", .Text3 = "Halle ""2"""},
            New clsMeldung With {.sName = "Sms", .Typ = clsMeldung.MeldungTyp.SMS, .Ziel = "0123", .Text1 = "a ""1""", .Text2 = "b", .Text3 = "c", .Text4 = "d", .Text5 = "e"},
            New clsMeldung With {.sName = "Push", .Typ = clsMeldung.MeldungTyp.PUSH, .Text1 = "p""1""", .Text2 = "p2", .Text3 = "p3"},
            New clsMeldung With {.sName = "Internal", .Typ = clsMeldung.MeldungTyp.InternalMessage}}
        ' Messages and exports are added to the cache as well, because that is where the run looks
        ' them up by name. ExportUnknown is left out so the test can check that it is skipped.
        _Cache.Meldungen.AddRange(meldungen)
        _Cache.Exports.Add("ExportKnown")
        ' A German decimal comma passes the numeric check under de-DE.
        Dim culture As CultureInfo = CultureInfo.CurrentCulture
        ' The culture is set only while the code is generated and compiled, and it is restored in
        ' Finally. The run happens later under the old culture, so the stored 0.5 shows that "0,5"
        ' was turned into a number at generation.
        CultureInfo.CurrentCulture = New CultureInfo("de-DE")
        Try
            CompileRules({Regel("Act", {Detail("A", "=", "1")}, {
                Erg(clsRegel.RegelCTyp.DK, True, "Source", "FromDK"),
                Erg(clsRegel.RegelCTyp.String, True, "7", "FromNumber"),
                Erg(clsRegel.RegelCTyp.String, True, "0,5", "FromDecimal"),
                Erg(clsRegel.RegelCTyp.String, True, "say ""hi""", "FromText"),
                Erg(clsRegel.RegelCTyp.formel, True, "F", "FromFormel"),
                Erg(clsRegel.RegelCTyp.TriggerState, True, "x", "Never"),
                Erg(clsRegel.RegelCTyp.Export, True, "ExportKnown"),
                Erg(clsRegel.RegelCTyp.Export, True, "ExportUnknown"),
                Erg(clsRegel.RegelCTyp.Meldung, True, Nothing, "Mail"),
                Erg(clsRegel.RegelCTyp.Meldung, True, Nothing, "Sms"),
                Erg(clsRegel.RegelCTyp.Meldung, True, Nothing, "Push"),
                Erg(clsRegel.RegelCTyp.Meldung, True, Nothing, "Internal"),
                Erg(clsRegel.RegelCTyp.Macro, True, "M1")})}, meldungen)
        Finally
            CultureInfo.CurrentCulture = culture
        End Try
        _Cache.RegelWert("A") = 1
        _Cache.RegelWert("Source") = "from source"
        _Cache.RegelWert("F") = 2.5

        Dim output As String = RunRule("Act")

        ' DK copies the value of Source. "7" and "0,5" are stored as numbers (7 and 0.5), and
        ' quoted text comes back unchanged. The formel action takes F's 2.5, and a TriggerState
        ' action writes nothing.
        Assert.Equal(Of Object)("from source", _Cache.RegelWert("FromDK"))
        Assert.Equal(7, _Cache.RegelWert("FromNumber"))
        Assert.Equal(0.5, _Cache.RegelWert("FromDecimal"))
        Assert.Equal(Of Object)("say ""hi""", _Cache.RegelWert("FromText"))
        Assert.Equal(2.5, _Cache.RegelWert("FromFormel"))
        Assert.Null(_Cache.RegelWert("Never"))
        Assert.Contains("DoExport ExportKnown", output)
        Assert.DoesNotContain("ExportUnknown", output)
        ' The mail subject is Text1. The body joins the non-empty Text1 and Text3 with vbLf, and
        ' the target keeps its quotes.
        Assert.Contains("sendMail to ""Ops"" <ops@example.org>, subject Alarm: Alarm" & vbLf & "Halle ""2""", output)
        ' For SMS, Text1 to Text4 are joined with Environment.NewLine. Text5 and the message name
        ' are passed separately.
        Assert.Contains("SendSMSForRegeln 0123, a ""1""" & Environment.NewLine & "b" & Environment.NewLine & "c" & Environment.NewLine & "d, e, Sms", output)
        Assert.Contains("SendPUSHForRegeln p""1"", p2, p3", output)
        Assert.Contains("MeldungToFile Internal", output)
        Assert.Contains("MacroAusfuehrenForRegel M1, Act", output)
        ' No LogErrorForRegeln line shows that none of the thirteen actions threw.
        Assert.DoesNotContain("LogErrorForRegeln", output)
    End Sub

    <Fact>
    Public Sub Regel_InactiveOrWithoutDetails_GetsNoSub()
        Dim inactive = Regel("Inactive", {Detail("A", "=", "1")}, {})
        inactive.IstAktiv = 0
        Dim code As String = ""

        ' An inactive rule (IstAktiv 0) and a rule without details produce no code at all.
        ' GetRegelCode still returns True.
        Assert.True(modSimonCompiler.GetRegelCode({inactive, Regel("Empty", {}, {})}, New ObservableCollection(Of clsMeldung), code))

        Assert.Equal("", code)
    End Sub

    <Fact>
    Public Sub Macro_GeneralCodeTemplateAndSimpleMacro_ReachCacheNameAndDictionaries()
        ' $NAME$ becomes the macro's name and Trigger the trigger argument. Helper comes from the
        ' general code. The expected Sum traces Helper as 1 * 100, <<X>>(2) as the current 20,
        ' {{X}} as the earlier 10 and [[X]].Count as 2.
        Dim vorlage As New clsMacroVorlage With {.ID = 7, .MacroText = "<<Greeting>> = ""Hi $NAME$ from "" & Trigger" & vbCrLf & "<<Sum>> = Helper() + <<X>>(2) + {{X}} + [[X]].Count"}
        Dim templated As New clsMacro With {.ID = 1, .sName = "Templated", .refMacroVorlage = "7"}
        ' InputDKs and OutputDKs expose the keys of the macro's InputDKDictionary and
        ' OutputDKDictionary, giving "In1|Out1".
        Dim simple As New clsMacro With {.ID = 2, .sName = "Simple", .MacroText = "<<Keys>> = String.Join("","", InputDKs.Keys) & ""|"" & String.Join("","", OutputDKs.Keys)"}
        simple.InputDKDictionary.Add("In1", New clsDataKonfig())
        simple.OutputDKDictionary.Add("Out1", New clsDataKonfig())
        Dim code As String = ""
        ' The general code uses <<G>>, so placeholders are replaced there as well, not only in
        ' macros.
        Assert.True(modSimonCompiler.GetMacroCode("Public Shared Function Helper() As Integer" & vbCrLf & "Return <<G>> * 100" & vbCrLf & "End Function", {vorlage}, {templated, simple}, code))
        Compile(code)
        _Cache.RegelWert("G") = 1
        _Cache.RegelWert("X") = 10
        _Cache.RegelWert("X") = 20

        ' The template is invoked by its ID 7 together with the macro that refers to it. The
        ' simple macro is invoked by its own ID 2.
        modSimonCompiler.InvokeMacroVorlage(7, _Asm, _Obj, _Cache, templated, "timer", New clsSiMonMFRBackgroundWorker())
        modSimonCompiler.InvokeMacro(2, _Asm, _Obj, _Cache, simple, "timer", Nothing)

        Assert.Equal(Of Object)("Hi Templated from timer", _Cache.MacroWert("Greeting"))
        Assert.Equal(100 + 20 + 10 + 2, _Cache.MacroWert("Sum"))
        Assert.Equal(Of Object)("In1|Out1", _Cache.MacroWert("Keys"))
    End Sub

    <Fact>
    Public Sub Macro_ExceptionInBody_GoesToErrorLogForMacros()
        ' The throw comes before <<After>> is set. So After must stay unset if the exception stops
        ' the body.
        Dim failing As New clsMacro With {.ID = 3, .sName = "Failing", .MacroText = "Throw New InvalidOperationException(""broken macro"")" & vbCrLf & "<<After>> = 1"}
        Dim code As String = ""
        ' The general code may be Nothing and the template list empty.
        Assert.True(modSimonCompiler.GetMacroCode(Nothing, {}, {failing}, code))
        Compile(code)

        ' The exception does not escape InvokeMacro. The call returns Nothing, and the message
        ' goes to ErrorLogForMacros.
        Dim output As String = CompileTests.CaptureConsole(Sub() Assert.Null(modSimonCompiler.InvokeMacro(3, _Asm, _Obj, _Cache, failing, "timer", Nothing)))

        Assert.Contains("ErrorLogForMacros broken macro", output)
        Assert.Null(_Cache.MacroWert("After"))
    End Sub

End Class
