Imports System.Runtime.InteropServices

Namespace Albetec
''' <summary>
''' The layout must match the native struct. With Pack 8 the byte sits at offset 0, the array at
''' offsets 1 to 20, then 3 padding bytes, and eventFlags at offset 24, 28 bytes in all.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=8, Size:=0, Charset:=CharSet.Ansi)> Public Structure SIEventInfo
Public eventDataSize As Byte
''' <summary>
''' ByValArray embeds exactly 20 bytes inline rather than a pointer.
''' </summary>
<MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> Public eventData() As Byte
Public eventFlags As System.UInt32
End Structure


''' <summary>
''' The values are the driver's return codes and must match it. SIR_ENDOFDATA is the normal end of a
''' read loop, not a failure.
''' </summary>
Public Enum SIResult As UInt32
SIR_SUCCESS = &H0&				'The API call completed successfully.
SIR_UNKNOWN_MODEL_NAME = &HA&	'The specified name was not recognized as a supported device model.
SIR_SCANNER_NOT_READY = &HB& 	'A communications error occurred or the scanner is set incorrectly.
SIR_BAD_PARAMETER = &HE&	 	'One or more input parameters (such as pointers or enumerations) is incorrect.
SIR_ALREADY_OPEN = &HF& 		'The interface has already been opened by this application.
SIR_INTERFACE_NOT_OPEN = &H11& 	'The specified operation could not be performed because Interface Open() was not called.
SIR_FILESYSTEM_ACCESS_DENIED = &H12& 'The API was unable to complete an internal operation due to a system error.
SIR_SCANNER_BUSY = &H13& 		'The scanner cannot currently perform the requested operation because a scan is in progress.
SIR_ENDOFDATA = &H14& 			'During a scan, there are no more data to acquire at this time.
SIR_NOT_SCANNING = &H15& 		'The API call performed an action that requires an active scan but no scan is in progress.

SIR_DEVICE_COMMUNICATION_ERROR = &H100&	 'Communications with the scanner have been lost. The scanner has either been disconnected, encountered a fatal hardware error, or entered some state wherein it is no longer responding.
SIR_UNKNOWN_ERROR = &H800&				'Unknown hardware error. This error should never need be returned in practice, but is included for completeness.
SIR_NOT_CALIBRATED = &H802&				'The API has returned this error because the scanner has not yet been calibrated and the current operation would be affected if calibration had been performed.
SIR_INITIALIZATION_FAILURE = &H803&		'The hardware is not initialized and is not responding as expected.
SIR_USER_CANCELLED = &H804&				'The user cancelled the current operation.
SIR_CALIB_WHITE_TARGET = &H840&			'The calibration operation cannot proceed because the white target is obscured or brightness is not within designated range.

SIR_PROPERTY_UNSUPPORTED = &H900&		'The specified property operation is not supported.
SIR_PROPERTY_INVALID_VALUE = &H901&		'The value is invalid for this property.
SIR_PROPERTY_READONLY = &H902&			'You attempted to set a value on a read-only property.
End Enum


Public Enum SIDiagTest As UInt32
SI_DIAG_HW_PRESENCE = 0
SI_DIAG_READ_PERFORMANCE = 16
End Enum

Public Enum SIDiagResult As UInt32
SI_DIAG_FAIL = 0
SI_DIAG_PASS = 1
End Enum

'Allows the user to cancel out of a particular operation. 
'The function that takes this type is passed a delegate to a method that periodically notifies the scanner that you wish to cancel the current operation.
Public Enum SICallbackResult As UInt32
''' <summary>
''' The progress callback returns one of these after each update; CR_CANCEL asks the driver to stop
''' the operation.
''' </summary>
CR_CANCEL = 0
CR_CONTINUE = 1
End Enum

Public Enum SICalibrationState As UInt32
NOT_CALIBRATED = 0
CALIBRATED = 1
End Enum

'calibration types
Public Enum SICalibrationTarget As UInt32
SI_CT_DEFAULT	    = 0
SI_CT_WHITEONLY	    = 1
End Enum

''' <summary>
''' Window properties are read through range. Callers copy def into current to request the hardware
''' default.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=8, Size:=0, Charset:=CharSet.Ansi)> Public Structure SIRange
Public minimum As SIValue
Public maximum As SIValue
Public stepSize As SIValue
Public def As SIValue
Public current As SIValue
End Structure

<StructLayout(LayoutKind.Sequential, Pack:=8, Size:=0, Charset:=CharSet.Ansi)> Public Structure SIArray
Public numItems As Int32
Public items As SIValue
End Structure


''' <summary>
''' items.piVal points to numItems Int32 values that callers copy out with Marshal.Copy. current
''' holds the selected entry and def the default one.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=8, Size:=0, Charset:=CharSet.Ansi)> Public Structure SIList
Public numItems As Int32
Public current As SIValue
Public def As SIValue
Public items As SIValue
End Structure

'Passed to SI_GetButtonStatus() to indicate the state of the hardware button.
Public Enum SIButtonStatus As System.UInt32
SI_BS_UP = 0
SI_BS_DOWN = 1
End Enum

'Passed to SI_GetPaperStatus() to return whether paper is detected.
Public Enum SIPaperStatus As UInt32
SI_PS_PAPER_OUT = 0
SI_PS_PAPER_IN = 1
End Enum

'calibration and cleaning progress
<UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
Public Delegate Function ProgressCallbackDelegate(ByVal percentCompleted As UInt32) As SICallbackResult
End Namespace
