' Stand-in for the host program's run-time cache clsCacheBase (SiMon_Classes.dll): keeps values
' in memory, and prints the host's actions (exports, messages, macro runs, error logs) to the
' console instead of doing them.
Public Class clsCacheBase
    Private ReadOnly _Courses As New Dictionary(Of String, List(Of Object))

    ''' <summary>The host's messages, filled by the host part.</summary>
    Public Property Meldungen As New List(Of clsMeldung)
    ''' <summary>The names of the host's exports, filled by the host part.</summary>
    Public Property Exports As New List(Of String)

    ''' <summary>asTemp and valuetyp are taken and don't split the store.</summary>
    Public Property RegelWert(name As String, Optional asTemp As Boolean = False, Optional valuetyp As Integer = 0) As Object
        Get
            Return Wert(name)
        End Get
        Set(value As Object)
            If Not _Courses.ContainsKey(name) Then _Courses(name) = New List(Of Object)
            _Courses(name).Add(value)
        End Set
    End Property

    Public Property MacroWert(name As String, Optional valuetyp As Integer = 0) As Object
        Get
            Return Wert(name)
        End Get
        Set(value As Object)
            RegelWert(name) = value
        End Set
    End Property

    Public Function Wert(name As String) As Object
        Dim course As List(Of Object) = DKCourse(name)
        Return If(course.Count > 0, course(course.Count - 1), Nothing)
    End Function

    Public Function DKBeforeLastValue(name As String) As Object
        Dim course As List(Of Object) = DKCourse(name)
        Return If(course.Count > 1, course(course.Count - 2), Nothing)
    End Function

    ''' <summary>All values written to name, oldest first.</summary>
    Public Function DKCourse(name As String) As List(Of Object)
        Dim course As List(Of Object) = Nothing
        If _Courses.TryGetValue(name, course) Then Return New List(Of Object)(course)
        Return New List(Of Object)
    End Function

    ''' <summary>The host keeps each formula's result under the formula's name.</summary>
    Public Function GetFormelErg(name As String) As Object
        Return Wert(name)
    End Function

    Public Function GetFormelErgFromMain(name As String) As Object
        Return Wert(name)
    End Function

    Public Function ReturnMeldungSingleForRegeln(name As String) As clsMeldung
        Return Meldungen.FirstOrDefault(Function(x) x.sName = name)
    End Function

    Public Function ReturnExportFirstOrDefault(name As String) As Object
        Return Exports.FirstOrDefault(Function(x) x = name)
    End Function

    ''' <summary>The stand-in has no placeholders to fill.</summary>
    Public Function MeldungTextReplace(text As String) As String
        Return text
    End Function

    Public Function MailZielReplace(ziel As String) As String
        Return ziel
    End Function

    Public Sub DoExport(export As Object)
        Console.WriteLine("DoExport {0}", export)
    End Sub

    Public Sub MeldungToFile(meldung As clsMeldung)
        Console.WriteLine("MeldungToFile {0}", meldung?.sName)
    End Sub

    Public Sub SendSMSForRegeln(ziel As String, text As String, text5 As String, name As String)
        Console.WriteLine("SendSMSForRegeln {0}, {1}, {2}, {3}", ziel, text, text5, name)
    End Sub

    Public Sub SendPUSHForRegeln(text1 As String, text2 As String, text3 As String)
        Console.WriteLine("SendPUSHForRegeln {0}, {1}, {2}", text1, text2, text3)
    End Sub

    Public Sub MacroAusfuehrenForRegel(macroName As String, regelName As String)
        Console.WriteLine("MacroAusfuehrenForRegel {0}, {1}", macroName, regelName)
    End Sub

    Public Sub LogErrorForRegeln(ex As Exception)
        Console.WriteLine("LogErrorForRegeln {0}", ex.Message)
    End Sub

    Public Sub ErrorLogForMacros(ex As Exception)
        Console.WriteLine("ErrorLogForMacros {0}", ex.Message)
    End Sub
End Class
