Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports SiMon_Compile_DLL

' Plays the host's part: builds formulas, rules and macros into code, compiles it once, runs it.
Module Program

    ''' <summary>
    ''' Main follows the order the compiler calls need: each GetXCode call adds to one code string,
    ''' one CompileCode call turns that string into a type and an instance, and only then can the
    ''' InvokeX calls run. Every result is read back from the same cache that the generated code
    ''' wrote into.
    ''' </summary>
    Sub Main()
        Dim cache As New clsCacheBase()
        ' Two writes give Temperatur a course of 20 then 23. Placeholders in double angle brackets
        ' read the last value (23), and ones in double braces read the value before it (20). So
        ' Doppelt gives 46 and Differenz gives 3.
        cache.RegelWert("Temperatur") = 20
        cache.RegelWert("Temperatur") = 23

        Dim formeln As New ObservableCollection(Of clsFormel) From {New clsFormel With {.sName = "Doppelt", .formel = "<<Temperatur>> * 2"}}

        Dim mail As New clsMeldung With {.sName = "MailWarnung", .Typ = clsMeldung.MeldungTyp.eMail, .Ziel = "leitstand@example.org", .Text1 = "Temperatur zu hoch", .Text2 = "Bitte pruefen"}
        Dim meldungen As New ObservableCollection(Of clsMeldung) From {mail}
        Dim regel As New clsRegel With {.sName = "Warnung", .IstAktiv = 1, .BOperator = "And"}
        ' With Temperatur at 23, the check 23 > 21 holds, so the rule fires. On that change the
        ' rule runs its True actions, and the rule's own state under "Warnung" becomes 1.
        regel.RegelDetails.Add(New clsRegelDetail With {.refDataKonfig = "Temperatur", .CTyp = clsRegel.RegelCTyp.String, .COperator = ">", .CValue = "21"})
        regel.RegelErg.Add(New clsRegelErg With {.RegTyp = clsRegel.RegelCTyp.String, .ErgTyp = True, .ErgValue = "warm", .TargetDataKonfig = "Status"})
        regel.RegelErg.Add(New clsRegelErg With {.RegTyp = clsRegel.RegelCTyp.Meldung, .ErgTyp = True, .TargetDataKonfig = "MailWarnung"})

        Dim allgemein As String = "Public Shared Function Summe(werte As List(Of Object)) As Double" & vbCrLf & "Return werte.Sum(Function(x) CDbl(x))" & vbCrLf & "End Function"
        ' The macro Trend names this template by its ID as the string "1". InvokeMacroVorlage
        ' below selects the template by the number 1.
        Dim vorlage As New clsMacroVorlage With {.ID = 1, .MacroText = "<<Differenz>> = <<Temperatur>> - {{Temperatur}}"}
        Dim trend As New clsMacro With {.ID = 1, .sName = "Trend", .refMacroVorlage = "1"}
        ' [[Temperatur]] gives the whole course (20, 23), so Summe adds up to 43. $NAME$ is
        ' replaced by the macro's name, which makes Meldung "Summe fertig".
        Dim summe As New clsMacro With {.ID = 2, .sName = "Summe", .MacroText = "<<Summe>> = Summe([[Temperatur]])" & vbCrLf & "<<Meldung>> = ""$NAME$ fertig"""}

        ' The string starts empty because each GetXCode call adds its code to what is already
        ' there instead of replacing it.
        Dim code As String = ""
        modSimonCompiler.GetFormelCode(formeln, code)
        modSimonCompiler.GetRegelCode({regel}, meldungen, code)
        modSimonCompiler.GetMacroCode(allgemein, {vorlage}, {trend, summe}, code)

        Dim asm As Type = Nothing, obj As Object = Nothing
        Dim messages As ObservableCollection(Of String) = Nothing
        ' messages goes in as Nothing and is filled by CompileCode. On success it holds the single
        ' entry "Keine Fehler!".
        Console.WriteLine("CompileCode: {0}, {1}", modSimonCompiler.CompileCode(code, "Beispiel", asm, obj, messages, cache), String.Join("; ", messages))

        Console.WriteLine("Formel Doppelt = {0}", modSimonCompiler.InvokeFormel("Doppelt", asm, obj, cache))
        modSimonCompiler.InvokeRegel("Warnung", asm, obj, cache)
        Console.WriteLine("Regel Warnung: Status = {0}, Zustand = {1}", cache.RegelWert("Status"), cache.RegelWert("Warnung"))
        ' "Beispiel" is the trigger text that macro code sees as Trigger. No background worker is
        ' passed here.
        modSimonCompiler.InvokeMacroVorlage(1, asm, obj, cache, trend, "Beispiel", Nothing)
        modSimonCompiler.InvokeMacro(2, asm, obj, cache, summe, "Beispiel", Nothing)
        Console.WriteLine("Macros: Differenz = {0}, Summe = {1}, Meldung = {2}", cache.MacroWert("Differenz"), cache.MacroWert("Summe"), cache.MacroWert("Meldung"))

        Dim compileError As clsCodeCompileError = Nothing
        modSimonCompiler.CompileCode("Public Shared Function Fehler() As Integer" & vbCrLf & "Return Unbekannt * 2" & vbCrLf & "End Function", "Fehlerbeispiel", asm, obj, cache, compileError, Sub(m) Console.WriteLine("Callback: {0}", m))
        ' The error's line number is zero-based and counts the code as it was compiled, so it
        ' indexes GetCompiledCodeLines directly. The output adds 1 only to show a line number that
        ' starts at 1.
        Dim fehlerZeile As Integer = compileError.Errors(0).Location.GetLineSpan().StartLinePosition.Line
        Console.WriteLine("Zeile {0}: {1}", fehlerZeile + 1, compileError.GetCompiledCodeLines()(fehlerZeile))
    End Sub

End Module
