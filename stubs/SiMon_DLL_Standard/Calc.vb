' Stand-in for the host program's mail sender Calc (SiMon_DLL_Standard.dll): prints the mail
' instead of sending it.
Public Class Calc
    Public Sub sendMail(text As String, ziel As String, betreff As String)
        Console.WriteLine("sendMail to {0}, subject {1}: {2}", ziel, betreff, text)
    End Sub
End Class
