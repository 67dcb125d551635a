' Stand-in for the host program's run-time cache clsCacheBase (SiMon_Classes.dll).
Public Class clsCacheBase
End Class
