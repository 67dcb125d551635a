' Stand-in for the host program's PortingFromFramework (SiMon_Classes.dll): hands on to the
' Visual Basic run-time library.
Public Class PortingFromFramework
    Public Shared Function IsNothing(value As Object) As Boolean
        Return Information.IsNothing(value)
    End Function

    Public Shared Function IsNumeric(value As Object) As Boolean
        Return Information.IsNumeric(value)
    End Function
End Class
