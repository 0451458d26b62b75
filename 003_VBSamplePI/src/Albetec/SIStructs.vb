' Declares interop layouts for a scanner interface: an unsigned 32-bit status enum and a setting
' record that pairs a current and a default value, each held in one overlapping union.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Namespace Albetec
    ' This enumerates the possible status values of a SISI scanner.
    Public Enum SIScannerStatus As UInteger
        SI_SS_OFFLINE = 0
        SI_SS_ONLINE_READY = 1
        SI_SS_ONLINE_BUSY = 2
    End Enum

    ' This structure stores the definition of a single compound setting.
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=8)> _
    Public Structure SISingle
        ''' <summary>
        ''' Sequential layout keeps current before def, matching the native field order.
        ''' </summary>
        Dim current As SIValue
        Dim def     As SIValue
    End Structure

	''' <summary>
	''' Every field overlays offset 0, so the struct is IntPtr-sized (8 bytes in a 64-bit process),
	''' and writing iVal changes how the pointer fields read.
	''' </summary>
	<StructLayout(LayoutKind.Explicit)> _
	Public Structure SIValue
		<FieldOffset(0)> Public iVal As Integer
		<FieldOffset(0)> Public fVal As Single
		<FieldOffset(0)> Public strVal As IntPtr
		<FieldOffset(0)> Public bVal As Integer
		<FieldOffset(0)> Public piVal As IntPtr
		<FieldOffset(0)> Public psVal As IntPtr
		<FieldOffset(0)> Public pcVal As IntPtr
		<FieldOffset(0)> Public puiVal As IntPtr
		<FieldOffset(0)> Public pusVal As IntPtr
		<FieldOffset(0)> Public pucVal As IntPtr
		<FieldOffset(0)> Public pstrVal As IntPtr
		<FieldOffset(0)> Public pbVal As IntPtr
		<FieldOffset(0)> Public pfVal As IntPtr
	End Structure

End Namespace
