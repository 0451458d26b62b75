' Extends SIDiagInfo with two unsigned 32-bit results: a read length and an elapsed time.
Imports VBSamplePI.Albetec

Namespace Albetec
Public Class SIDiagReadPerfInfo
    Inherits SIDiagInfo
    Public readLengthInKB As System.UInt32
    Public timeInMicroSec As System.UInt32
End Class
End Namespace
