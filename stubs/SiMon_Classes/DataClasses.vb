' Stand-in for the host program's data classes (SiMon_Classes.dll): formulas, rules, messages
' and macros as plain properties, with only the members that SiMonCompileDLL calls.
Imports System.Collections.ObjectModel

Public Class clsFormel
    Public Property sName As String
    Public Property formel As String
End Class

Public Class clsRegel
    Public Enum RegelCTyp
        DK
        [String]
        formel
        TriggerState
        Export
        Meldung
        Macro
    End Enum

    Public Property sName As String
    Public Property IstAktiv As Integer
    Public Property BOperator As String
    Public Property TriggerAlways As Boolean
    Public Property RegelDetails As New ObservableCollection(Of clsRegelDetail)
    Public Property RegelErg As New ObservableCollection(Of clsRegelErg)
End Class

Public Class clsRegelDetail
    Public Property refDataKonfig As String
    Public Property CTyp As clsRegel.RegelCTyp
    Public Property CValue As String
    Public Property COperator As String
End Class

Public Class clsRegelErg
    Public Property RegTyp As clsRegel.RegelCTyp
    Public Property ErgTyp As Boolean
    Public Property ErgValue As String
    Public Property TargetDataKonfig As String
End Class

Public Class clsMeldung
    Public Enum MeldungTyp
        eMail
        Log
        Meldung
        Notiz
        InternalMessage
        SMS
        PUSH
    End Enum

    Public Property sName As String
    Public Property Typ As MeldungTyp
    Public Property Ziel As String
    Public Property Text1 As String
    Public Property Text2 As String
    Public Property Text3 As String
    Public Property Text4 As String
    Public Property Text5 As String

    Public Function getFullTextForEmail() As String
        Return String.Join(vbLf, {Text1, Text2, Text3, Text4, Text5}.Where(Function(x) Not String.IsNullOrEmpty(x)))
    End Function
End Class

Public Enum MetaMacroType
    NotSet
End Enum

Public Class clsMacroDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
End Class

Public Class clsDataKonfig
End Class

Public Class clsSiMonMFRBackgroundWorker
End Class

Public Class clsMacroVorlage
    Public Property ID As Long
    Public Property MacroText As String
End Class

Public Class clsMacro
    Public Property ID As Long
    Public Property sName As String
    Public Property MacroText As String
    Public Property refMacroVorlage As String
    Public Property MetaData As Object
    Public Property MacroTypeBasedOnMetaData As MetaMacroType
    Public Property InputDKDictionary As New clsMacroDictionary(Of String, clsDataKonfig)
    Public Property OutputDKDictionary As New clsMacroDictionary(Of String, clsDataKonfig)
End Class
