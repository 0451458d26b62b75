' Holds the scanner DLL file name as one shared constant.
Namespace Albetec
Public Class Defines

    Public Const ScannerDllFilename As String = "DPORT487.DLL"
End Class
End Namespace
