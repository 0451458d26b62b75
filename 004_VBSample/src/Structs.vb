' Declares byte-exact layouts for the bitmap file header, the bitmap info header and a palette
' entry, so each can be marshaled to or from a .bmp file's bytes.
Imports System.Runtime.InteropServices

''' <summary>
''' Pack:=1 prevents padding, so this header takes exactly 14 bytes (2+4+2+2+4).
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)> _
Friend Structure BITMAPFILEHEADER
    Public bfType As UInt16
    Public bfSize As UInt32
    Public bfReserved1 As UInt16
    Public bfReserved2 As UInt16
    Public bfOffBits As UInt32
End Structure

<StructLayout(LayoutKind.Sequential, Pack:=1)> _
Friend Structure BITMAPINFOHEADER
    Public biSize As UInt32
    Public biWidth As Int32
    ''' <summary>
    ''' In the bmp format, a negative height means rows are stored top to bottom.
    ''' </summary>
    Public biHeight As Int32
    Public biPlanes As UInt16
    Public biBitCount As UInt16
    Public biCompression As UInt32
    Public biSizeImage As UInt32
    Public biXPelsPerMeter As Int32
    Public biYPelsPerMeter As Int32
    Public biClrUsed As UInt32
    Public biClrImportant As UInt32
End Structure

<StructLayout(LayoutKind.Sequential, Pack:=1)> _
Friend Structure RGBQUAD
    Public rgbBlue As Byte
    Public rgbGreen As Byte
    Public rgbRed As Byte
    Public rgbReserved As Byte
End Structure
