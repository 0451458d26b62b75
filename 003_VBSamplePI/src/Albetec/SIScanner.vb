' Declares the native scanner functions exported by DPORT487.DLL as shared P/Invoke members, so
' callers use SIScanner without creating an instance. Every declaration uses the Cdecl convention
' and Ansi strings, and reports its outcome as an SIResult code instead of throwing. The sample
' opens a session with SI_OpenInterface and closes it with SI_CloseInterface. Its scan runs
' SI_StartScan, then calls SI_ReadImageData until the result is no longer success, then
' SI_EndScan. After a failed call, SI_GetLastErrorText supplies the message to show.
Imports System.Runtime.InteropServices

Namespace Albetec
Public Class SIScanner

    ''' <summary>
    ''' pName is a model name sent as an ANSI string. An unrecognised name gives
    ''' SIR_UNKNOWN_MODEL_NAME, and a second open gives SIR_ALREADY_OPEN.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_OpenInterface", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_OpenInterface(ByVal pName As String) As SIResult
    End Function

    ''' <summary>
    ''' The sample calls this only while its ready flag is set, and clears the flag afterwards so it
    ''' does not close twice.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_CloseInterface", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_CloseInterface() As SIResult
    End Function

    ''' <summary>
    ''' The state is written through the ByRef argument, so check the SIResult before relying on it.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_IsCalibrated", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_IsCalibrated(ByRef pState As SICalibrationState) As SIResult
    End Function

    ''' <summary>
    ''' Calls progressCallback with the percentage completed. Returning CR_CANCEL from the callback
    ''' asks the scanner to stop, and SIR_USER_CANCELLED is the code for a cancelled operation.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_Calibrate", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_Calibrate(ByVal target As SICalibrationTarget, _
              ByVal progressCallback As ProgressCallbackDelegate) As SIResult
    End Function

    ''' <summary>
    ''' Fills the caller's SIScannerStatus through the ByRef argument.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_GetScannerStatus", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_GetScannerStatus(ByRef pScannerStatus As SIScannerStatus) As SIResult
    End Function

    ''' <summary>
    ''' Writes SI_PS_PAPER_OUT (0) or SI_PS_PAPER_IN (1) through the ByRef argument.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_GetPaperStatus", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_GetPaperStatus(ByRef pPaperStatus As SIPaperStatus) As SIResult
    End Function

    ''' <summary>
    ''' Writes SI_BS_UP (0) or SI_BS_DOWN (1) through the ByRef argument.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_GetButtonStatus", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_GetButtonStatus(ByRef pButtonStatus As SIButtonStatus) As SIResult
    End Function

    'SI_GetProperty() supports Marshaling
    <DllImport("DPORT487.DLL", EntryPoint:="SI_GetProperty", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_GetProperty(ByVal prop As SIProperty) As SIResult
    End Function

    'SI_SetProperty() supports Marshaling
    <DllImport("DPORT487.DLL", EntryPoint:="SI_SetProperty", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_SetProperty(ByVal prop As SIProperty) As SIResult
    End Function

    ''' <summary>
    ''' Calls that need an active scan report SIR_NOT_SCANNING without this. While a scan runs,
    ''' other operations may report SIR_SCANNER_BUSY.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_StartScan", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_StartScan() As SIResult
    End Function

    ''' <summary>
    ''' The native side fills the byte array in place, so it must hold numberOfLinesToRead full
    ''' lines. numberOfLinesReturned may be smaller than requested, and SIR_ENDOFDATA means no more
    ''' data is available now. For example, a 2550-byte line is padded to 2552, so the sample's
    ''' ten-line buffer is 25520 bytes.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_ReadImageData", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_ReadImageData(ByVal buffer() As Byte, ByVal numberOfLinesToRead As Integer, _
             ByVal pageNumber As Integer, ByRef numberOfLinesReturned As System.UInt32) As SIResult
    End Function

    ''' <summary>
    ''' The sample calls this after the read loop even when reading failed, so the scan is always
    ''' ended.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_EndScan", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_EndScan() As SIResult
    End Function

    <DllImport("DPORT487.DLL", EntryPoint:="SI_Feed", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_Feed() As SIResult
    End Function

    ''' <summary>
    ''' The sample calls this after SI_EndScan to move the scanned sheet out of the transport.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_FeedPaperOut", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_FeedPaperOut() As SIResult
    End Function

    ''' <summary>
    ''' Uses the same callback contract as SI_Calibrate: a percentage in, and CR_CONTINUE or
    ''' CR_CANCEL out.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_Clean", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_Clean(ByVal progressCallback As ProgressCallbackDelegate) As SIResult
    End Function

    <DllImport("DPORT487.DLL", EntryPoint:="SI_Reset", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_Reset() As SIResult
    End Function

    'SI_Diagnostic() does not support Marshaling
    <DllImport("DPORT487.DLL", EntryPoint:="SI_Diagnostic", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_Diagnostic(ByVal test As SIDiagTest, ByVal diagInfo As SIDiagInfo) As SIResult
    End Function

    <DllImport("DPORT487.DLL", EntryPoint:="SI_GetLastError", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_GetLastError() As SIResult
    End Function

    ''' <summary>
    ''' The text comes back through the ByRef string. The sample passes an empty string and displays
    ''' whatever is returned.
    ''' </summary>
    <DllImport("DPORT487.DLL", EntryPoint:="SI_GetLastErrorText", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_GetLastErrorText(ByRef ppErrorText As String) As SIResult
    End Function

    'SI_GetEvent() supports Marshaling
    <DllImport("DPORT487.DLL", EntryPoint:="SI_GetEvent", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function SI_GetEvent(ByRef eventInfo As SIEventInfo) As SIResult
    End Function

End Class
End Namespace
