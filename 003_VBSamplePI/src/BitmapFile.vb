Option Strict On
Option Explicit On
''' <summary>
''' Writes one uncompressed Windows bitmap per Open/Close pair. Set width, height and bit depth
''' before the first Write, because that call writes the headers and palette. Close then rewrites
''' the headers with the final sizes.
''' </summary>
Public Class BitmapFile

    Public Sub New()
        ' This Class Can Save Bitmap Files. Windows Bitmaps are the only intended use for this class.
        ' Create a default color table.
        ' This color table will be used when the bitdepth is 1 or 8 bit.

        Dim i As Integer
        ' Written little-endian, this gives the bytes "BM" at the start of the file.
        m_bmFileHeader.bfType = &H4D42       ' Always, as microsoft defines Bitmap
        m_bmFileHeader.bfReserved1 = 0
        m_bmFileHeader.bfReserved2 = 0
        m_bmInfoHeader.biSize = m_sizeOfBitmapInfoHeader
        m_bmInfoHeader.biPlanes = 1
        m_bmInfoHeader.biCompression = BI_RGB   ' 0 Means uncompressed bitmap data.
        m_bmInfoHeader.biXPelsPerMeter = 0
        m_bmInfoHeader.biYPelsPerMeter = 0
        m_bmInfoHeader.biClrUsed = 0     ' Only Used for 8 and 4 1 bit bitmaps, so will be set during write
        m_bmInfoHeader.biClrImportant = 0

        ' Fill Color Table with grayscale values:
        ReDim m_colorTable(255)
        ' Entry i is gray level i, so 8-bit pixel values index gray directly; 1-bit files use
        ' entries 0 and 1 only.
        For i = 0 To 255
            m_colorTable(i).rgbBlue = CByte(i)
            m_colorTable(i).rgbGreen = CByte(i)
            m_colorTable(i).rgbRed = CByte(i)
            m_colorTable(i).rgbReserved = 0
        Next
    End Sub

    Public Sub Open(ByVal filepath As String)
        ' Call to Open or Create the desired file. If it exists, it will be overwritten.
        If m_isOpen Then
            ' Switching files this way first closes the previous file, with its final sizes.
            Close()
        End If

        m_binaryWriter = New System.IO.BinaryWriter(New System.IO.FileStream(filepath, IO.FileMode.Create, IO.FileAccess.Write))
        ' Reset so the next Write emits headers and palette again for the new file; width, height
        ' and bit depth carry over.
        m_dataWritten = False
        m_bmFileHeader.bfOffBits = 0
        m_currentFileOffset = 0
        m_totalImageBytesWritten = 0
        m_isOpen = True
    End Sub

    Public Function IsOpen() As Boolean
        IsOpen = m_isOpen
    End Function

    Public Sub Close()
        If m_isOpen = False Then Exit Sub       ' If closed, just exit
        ' Example: 8 bits with 1000 image bytes gives 1078 + 1000 = 2078 bytes.
        m_bmFileHeader.bfSize = CUInt(m_bmFileHeader.bfOffBits + m_totalImageBytesWritten)  ' File Size is the Offset to Image Data Plus Image Data.
        m_bmInfoHeader.biSizeImage = CUInt(m_totalImageBytesWritten)
        ' Headers are a fixed 54 bytes, so rewriting them at offset 0 leaves the palette and image
        ' data untouched.
        Try
            Seek(0)
            WriteHeaders()
        Finally
            m_binaryWriter.Close()
            m_isOpen = False
        End Try

    End Sub


    Public Function SetWidth(ByVal width As Integer) As Boolean
        ' The width of the image must be determined before any data is written.
        m_bmInfoHeader.biWidth = width
        SetWidth = True     ' Prepare for possible invalid widths in future implementation.
    End Function

    Public Function SetHeight(ByVal height As Integer) As Object
        ' The height of the image must be determined before any data is written.
        m_bmInfoHeader.biHeight = height
        SetHeight = True    ' Prepare for possible invalid heights in future implementation.
    End Function

    ''' <summary>
    ''' Other depths return False and leave the previous depth in place.
    ''' </summary>
    Public Function SetBitsPerPixel(ByVal bitsPerPixel As UInt16) As Boolean
        ' Bits Per Pixel must be determined before any data is written.
        If bitsPerPixel = 1 Or bitsPerPixel = 8 Or bitsPerPixel = 24 Then
            m_bmInfoHeader.biBitCount = bitsPerPixel
            SetBitsPerPixel = True
        Else
            SetBitsPerPixel = False
        End If
    End Function

    ''' <summary>
    ''' Failures return False instead of throwing, including when no file is open.
    ''' </summary>
    Public Function Seek(ByVal filePosition As Integer) As Boolean
        'Move to a new place in the file, this is mostly used to update MetaData.

        If m_isOpen = False Then
            Seek = False
            Exit Function
        End If

        Try
            m_binaryWriter.Seek(filePosition, IO.SeekOrigin.Begin)
        Catch
            Seek = False
            Exit Function
        End Try

        Seek = True
    End Function

    Private Function StructureToByteArray(ByVal aStruct As Object) As Byte()
        Dim output() As Byte = New Byte(System.Runtime.InteropServices.Marshal.SizeOf(aStruct.GetType)) {}
        Dim Handle As System.Runtime.InteropServices.GCHandle

        ' Pinning keeps the array from moving while StructureToPtr copies into it; the handle is
        ' freed right after.
        Handle = System.Runtime.InteropServices.GCHandle.Alloc(output, System.Runtime.InteropServices.GCHandleType.Pinned)

        System.Runtime.InteropServices.Marshal.StructureToPtr(aStruct, Handle.AddrOfPinnedObject, False)

        Handle.Free()

        Return output
    End Function

    ''' <summary>
    ''' Emits 54 bytes, 14 of file header then 40 of info header, in BMP field order, each value
    ''' little-endian. Writes at the current position, so callers seek first.
    ''' </summary>
    Public Sub WriteHeaders()
        ' Writes the metadata before any data is added, when the file is first created this function is called automatically.
        ' It is neccessary to call this function to update the metadata if additional scans are written to a single bitmap.

        ' Write the bitmap header
        m_binaryWriter.Write(m_bmFileHeader.bfType)         ' Header field, 2 bytes
        m_binaryWriter.Write(m_bmFileHeader.bfSize)         ' Header Field, 4 bytes
        m_binaryWriter.Write(m_bmFileHeader.bfReserved1)    ' Header Field, 2 bytes
        m_binaryWriter.Write(m_bmFileHeader.bfReserved2)    ' Header Field, 2 bytes
        m_binaryWriter.Write(m_bmFileHeader.bfOffBits)      ' Header Field, 4 bytes


        m_binaryWriter.Write(m_bmInfoHeader.biSize)             ' Header Field, 4 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biWidth)            ' Header Field, 4 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biHeight)           ' Header Field, 4 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biPlanes)           ' Header Field, 2 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biBitCount)         ' Header Field, 2 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biCompression)      ' Header Field, 4 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biSizeImage)        ' Header Field, 4 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biXPelsPerMeter)    ' Header Field, 4 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biYPelsPerMeter)    ' Header Field, 4 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biClrUsed)          ' Header Field, 4 bytes
        m_binaryWriter.Write(m_bmInfoHeader.biClrImportant)     ' Header Field, 4 bytes
    End Sub


    Private Function DoFirstWrite() As Boolean
        ' The next function works much like a constructor, it handles the initialization of the metadata
        ' and writes the blank information to file.
        ' This only needs to be called once, no support is provided for creating a set of bitmap files of different
        ' sizes in a single BitmapFile

        Dim numColors As Integer = 0    ' Total color values
        Dim colorTableSize As Integer = 0   ' Total size in bytes of the color table.
        Dim i As Integer
        If m_bmInfoHeader.biBitCount = 8 Then
            ' Entry 1 may still hold white from a 1-bit file written earlier by this object;
            ' setting it back to 1 restores the gray ramp.
            m_colorTable(1).rgbBlue = &H1
            m_colorTable(1).rgbGreen = &H1
            m_colorTable(1).rgbRed = &H1
            ' Offset becomes 14 + 40 + 1024 = 1078.
            colorTableSize = 256 * 4    ' Only 256 actual colors in the table, but each value takes 4 bytes
            numColors = 256             ' There are still 256 possible values for the grayscale.
        ElseIf m_bmInfoHeader.biBitCount = 1 Then
            m_colorTable(1).rgbBlue = &HFF
            m_colorTable(1).rgbGreen = &HFF
            m_colorTable(1).rgbRed = &HFF
            ' Offset becomes 14 + 40 + 8 = 62; entry 0 stays black.
            colorTableSize = 2 * 4    ' Only 2 actual colors, but each takes 4 bytes
            numColors = 2              ' 2 Possible colors, black and white.
        End If

        ' The offset is just 14 + 40 + however much the color table is (0 for 24 bit)
        m_bmFileHeader.bfOffBits = CUInt(m_sizeOfBitmapFileHeader + m_sizeOfBitmapInfoHeader + colorTableSize)

        Seek(0)
        Try
            WriteHeaders()
        Catch
            ' Write then writes no data and tries the headers again next time.
            Return False
        End Try

        ' For 24 bits numColors is 0, so no palette is written and data starts at byte 54.
        For i = 0 To numColors - 1      ' Write the color table to the file.
            m_binaryWriter.Write(m_colorTable(i).rgbBlue)
            m_binaryWriter.Write(m_colorTable(i).rgbGreen)
            m_binaryWriter.Write(m_colorTable(i).rgbRed)
            m_binaryWriter.Write(m_colorTable(i).rgbReserved)
        Next

        m_currentFileOffset = CInt(m_bmFileHeader.bfOffBits)
        Return True

    End Function

    ''' <summary>
    ''' Bytes go out exactly as given, so rows must already be padded to a multiple of 4 bytes, e.g.
    ''' 101 pixels at 8 bits take 104 bytes, and ordered bottom-up for a positive height.
    ''' </summary>
    Public Function Write(ByVal buffer() As Byte, ByVal lengthInBytes As UInt32) As Boolean
        Dim success As Boolean = False

        If m_isOpen = False Then
            Write = success
            Exit Function
        End If

        ' The header written here carries sizes that only Close corrects.
        If m_dataWritten = False Then
            If Not DoFirstWrite() Then  ' Write Bitmap Header
                Write = success
                Exit Function
            End If
            m_dataWritten = True
        End If

        Try
            ' A length above Int32.MaxValue or beyond the buffer throws inside the Try, so Write
            ' returns False.
            m_binaryWriter.BaseStream.Write(buffer, 0, CInt(lengthInBytes))
        Catch
            Write = False
            Exit Function
        End Try

        ' A running total past Int32.MaxValue raises OverflowException here, outside the Try.
        m_totalImageBytesWritten = CInt(m_totalImageBytesWritten + lengthInBytes)
        success = True
        Write = success
    End Function

    'Private variables for the class.

    Private m_isOpen As Boolean = False     ' True if the file has been opened, will be false On creation and after Close is called.
    Private m_currentFileOffset As Integer = 0   ' Holds the file offset in bytes of the last Write made.
    Private m_totalImageBytesWritten As Integer = 0   ' Holds the total number of bytes, this will be used to update the metadata after the scan has been written.
    Private m_dataWritten As Boolean = False        ' Indicates if data has been written yet.
    Private m_binaryWriter As System.IO.BinaryWriter    ' this is the actual stream.
    Private m_bmFileHeader As BITMAPFILEHEADER      ' Structure that defines the file header for the bmp file.
    Private m_bmInfoHeader As BITMAPINFOHEADER      ' Structure that defines the image info header for the bmp file.
    Private m_colorTable() As RGBQUAD               ' These structures hold the pallete, used when bitdepth is 1 or 8 bits
    Private Const m_sizeOfBitmapFileHeader As Integer = 14      ' Always 14 bytes long
    Private Const m_sizeOfBitmapInfoHeader As Integer = 40      ' For this implementation this is always 40 bytes

    Private Const BI_RGB As UInt32 = 0          'Compression methods. This class will ONLY support uncompressed one.
    Private Const BI_RLE8 As UInt32 = 1         'Rest should not be used.
    Private Const BI_RLE4 As UInt32 = 2
    Private Const BI_BITFIELDS As UInt32 = 3
    Private Const BI_JPEG As UInt32 = 4
    Private Const BI_PNG As UInt32 = 5

End Class
