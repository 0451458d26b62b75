Option Strict On
Option Explicit On ' No implicit type for variables

Imports System
Imports System.Runtime.InteropServices

Namespace Albetec
''' <summary>
''' Explicit layout mirrors the driver's property record: four 16-bit fields in bytes 0 to 7, then a
''' shared value area from byte 8.
''' </summary>
<StructLayout(LayoutKind.Explicit)> _
Public Class SIProperty

    Public Const SIP_INVALID As UInt16 = 0  ' INVALID Property!

    ' Physical Properties       Name:                         Acc:   Cntr:   Item Type:  
    Public Const SIP_OPTICAL_RESOLUTION As UInt16 = 2   'SET/GET   SINGLE  INT32
    Public Const SIP_OPTICAL_WIDTH_IN_PIXELS As UInt16 = 3   'GET   SINGLE  INT32
    Public Const SIP_XRESOLUTION As UInt16 = 4   'SET/GET   RANGE INT32
    Public Const SIP_YRESOLUTION As UInt16 = 5   'SET/GET   RANGE INT32

    ' Image Data Properties       Name:                         Acc:   Cntr:   Item Type:  
    Public Const SIP_BITS_PER_CHANNEL As UInt16 = 6   'SET/GET   LIST  INT32 (1,8,16)
    ''' <summary>
    ''' The 1, 8 and 24 listed here are the depths BitmapFile.SetBitsPerPixel accepts.
    ''' </summary>
    Public Const SIP_BITS_PER_PIXEL As UInt16 = 7   'GET   LIST  INT32 (1,8,24)
    ''' <summary>
    ''' Values are SI_SCANMODE_BW, SI_SCANMODE_GRAY and SI_SCANMODE_RGB.
    ''' </summary>
    Public Const SIP_SCAN_MODE As UInt16 = 8   'SET/GET   LIST  INT32 (0,1,2)
    Public Const SIP_BRIGHTNESS As UInt16 = 9   'SET/GET RANGE INT32
    Public Const SIP_CONTRAST As UInt16 = 10  'SET/GET RANGE INT32
    ''' <summary>
    ''' Values are SI_PI_BLACKZERO and SI_PI_WHITEZERO.
    ''' </summary>
    Public Const SIP_PHOTOMETRIC_INTERPRETATION As UInt16 = 11  'SET/GET   LIST INT32    (0,1)
    Public Const SIP_YOFFSET As UInt16 = 12  '      INT32 
    Public Const SIP_XOFFSET As UInt16 = 13  '      INT32
    Public Const SIP_SCAN_WIDTH_IN_PIXELS As UInt16 = 14  '      INT32
    Public Const SIP_SCAN_LENGTH_IN_LINES As UInt16 = 15  '      INT32
    ''' <summary>
    ''' Values are SI_PC_PLANAR and SI_PC_CHUNKY.
    ''' </summary>
    Public Const SIP_PLANARCHUNKY As UInt16 = 16  ' GET SINGLE INT32    (0,1)
    ''' <summary>
    ''' Values are SI_CO_RGB and SI_CO_BGR.
    ''' </summary>
    Public Const SIP_CHANNEL_ORDER As UInt16 = 17  ' GET SINGLE INT32    (0,1)
    Public Const SIP_MAX_SCAN_TIME_IN_SEC As UInt16 = 18  'SET/GET   SINGLE  INT32
    Public Const SIP_LINE_WIDTH_IN_BYTES As UInt16 = 19  ' GET   SINGLE  INT32    ???

    ' Scanner Property                                             Explaination
    Public Const SIP_DUPLEX_ENABLED As UInt16 = 21  ' SET/GET   SINGLE  INT32    (0,1)    0 = Normal, 1 = Reverse
    Public Const SIP_SPOOLER_ENABLED As UInt16 = 22  ' SET/GET   SINGLE  INT32    (0,1)
    Public Const SIP_FEED_DIRECTION As UInt16 = 23  ' SET/GET   SINGLE  INT32    (0,1)    0 = Forward, 1 = Reverse
    Public Const SIP_OPTICAL_LENGTH_IN_PIXELS As UInt16 = 24  ' SET/GET   SINGLE  INT32
    Public Const SIP_GAMMA As UInt16 = 25  ' SET/GET   SINGLE  FLOAT32  (0.1 - 4.0)
    Public Const SIP_HIGHLIGHT As UInt16 = 26  'SET/GET   SINGLE  INT32    (0-255)
    Public Const SIP_SHADOW As UInt16 = 27  'SET/GET   SINGLE  INT32    (0-255)
    Public Const SIP_LUT_GRAY As UInt16 = 28  'SET       ARRAY   STR
    Public Const SIP_LUT_RED As UInt16 = 29  'SET       ARRAY   STR
    Public Const SIP_LUT_GREEN As UInt16 = 30  'SET       ARRAY   STR
    Public Const SIP_LUT_BLUE As UInt16 = 31  'SET       ARRAY   STR
    Public Const SIP_THRESHOLD As UInt16 = 32  'SET/GET   SINGLE  INT32    (0-255)
    Public Const SIP_EOP_DETECT_ENABLED As UInt16 = 33  'SET/GET   SINGLE  INT32    (0,1)
    Public Const SIP_DESCREEN_ENABLED As UInt16 = 34  'SET/GET   SINGLE  INT32    (0,1)
    ''' <summary>
    ''' Values are SI_DO_NONE through SI_DO_BLUE.
    ''' </summary>
    Public Const SIP_DROPOUT_COLOR As UInt16 = 35  'SET/GET   SINGLE  INT32    (0-3)
    Public Const SIP_LED_INDICATOR1 As UInt16 = 40  'SET       SINGLE  INT32    (0,1)
    Public Const SIP_LED_INDICATOR2 As UInt16 = 41  'SET       SINGLE  INT32    (0,1)
    ''' <summary>
    ''' Values are SI_USB_FULL and SI_USB_HIGH.
    ''' </summary>
    Public Const SIP_USB_RATE As UInt16 = 220 'GET       SINGLE  INT32    (1,2)
    Public Const SIP_FEED_RATE As UInt16 = 1004  ' GET   SINGLE  INT32
    Public Const SIP_SCAN_RATE As UInt16 = 1006  ' GET   SINGLE  INT32


    Public Const SICON_SINGLE As UInt16 = 0  ' This is the type of cotainer that DirectPort Controls use
    Public Const SICON_RANGE As UInt16 = 1
    Public Const SICON_LIST As UInt16 = 2
    Public Const SICON_ARRAY As UInt16 = 3

    Public Const SI_INT32 As UInt16 = 1
    Public Const SI_UINT32 As UInt16 = 2
    Public Const SI_INT16 As UInt16 = 3
    Public Const SI_UINT16 As UInt16 = 4
    Public Const SI_INT8 As UInt16 = 5
    Public Const SI_UINT8 As UInt16 = 6
    Public Const SI_BOOL As UInt16 = 7
    Public Const SI_FLOAT32 As UInt16 = 8
    Public Const SI_STR As UInt16 = 9

    Public Const SIACC_READONLY As UInt16 = 0  ' 'GET'
    Public Const SIACC_READWRITE As UInt16 = 1  ' 'SET/GET'

    ''' <summary>
    ''' Property values for INT32 items, typed Integer, unlike the UInt16 IDs and type codes above.
    ''' </summary>
    Public Const SI_SCANMODE_BW As Integer = 0
    Public Const SI_SCANMODE_GRAY As Integer = 1
    Public Const SI_SCANMODE_RGB As Integer = 2
    Public Const SI_PI_BLACKZERO As Integer = 0
    Public Const SI_PI_WHITEZERO As Integer = 1
    Public Const SI_PC_PLANAR As Integer = 0
    Public Const SI_PC_CHUNKY As Integer = 1
    Public Const SI_CO_RGB As Integer = 0
    Public Const SI_CO_BGR As Integer = 1
    Public Const SI_DO_NONE As Integer = 0
    Public Const SI_DO_RED As Integer = 1
    Public Const SI_DO_GREEN As Integer = 2
    Public Const SI_DO_BLUE As Integer = 3
    Public Const SI_FALSE As Integer = 0
    Public Const SI_TRUE As Integer = 1
    Public Const SI_FORWARD As Integer = 0
    Public Const SI_REVERSE As Integer = 1
    Public Const SI_USB_FULL As Integer = 1
    Public Const SI_USB_HIGH As Integer = 2

    <FieldOffset(0)> Public propertyID As UInt16
    <FieldOffset(2)> Public containerType As UInt16
    <FieldOffset(4)> Public itemType As UInt16
    <FieldOffset(6)> Public access As UInt16
    ''' <summary>
    ''' The four members overlap, so writing one overwrites the others; read only the one matching
    ''' containerType.
    ''' </summary>
    <FieldOffset(8)> Public sngle As SISingle  ' These are all unions so they all start at the same point.
    <FieldOffset(8)> Public range As SIRange
    <FieldOffset(8)> Public list As SIList
    <FieldOffset(8)> Public array As SIArray
End Class

Public MustInherit Class SIDiagInfo   ' Not sure if we need something like this.
End Class

Public Class SIDiagHwPresenceInfo
    Inherits SIDiagInfo
    Public result As SIDiagResult
End Class

End Namespace
