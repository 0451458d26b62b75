using System;
using System.Runtime.InteropServices;
using System.IO;

namespace CSSamplePI
{
    /// <summary>
    /// Writes an uncompressed Windows bitmap in one pass. The headers are written before the first
    /// pixel data, then rewritten on Close once the total size is known, so Close must be called or
    /// the file keeps sizes of zero.
    /// </summary>
    public class BitmapFile
    {
        #region constants
        /// Size of a Windows Bitmap FILE header in bytes  
        const int m_sizeOfBitmapFileHeader = 14;
        /// Size of a Windows Bitmap information header in bytes 
        const int m_sizeOfBitmapInfoHeader = 40;
        /// No compression (Uncompressed RGB data)
        const UInt32 BI_RGB = 0;
        /// Run-length encoded
        const UInt32 BI_RLE8 = 1;
        /// Run-length encoded
        const UInt32 BI_RLE4 = 2;
        /// Bit field masks
        const UInt32 BI_BITFIELDS = 3;
        /// JPEG image for printing
        const UInt32 BI_JPEG = 4;
        /// PNG image for printing
        const UInt32 BI_PNG = 5;
        #endregion

        #region non-public data
        bool m_isOpen;
        int m_currentFileOffset;
        int m_totalImageBytesWritten;
        bool m_dataWritten;
        BinaryWriter m_binaryWriter;
        BITMAPFILEHEADER m_bmFileHeader;
        BITMAPINFOHEADER m_bmInfoHeader;
        RGBQUAD[] m_colorTable;
        #endregion

        #region public functions
        /**
         * @brief 
         * This is a constructor, initializes several status variables
         * @param 
         * None
         * @retval 
         * None
        */
        public BitmapFile()
        {
            m_isOpen = false;
            m_totalImageBytesWritten = 0;
            m_dataWritten = false;
            m_currentFileOffset = 0;
            // 0x4D42 written little-endian gives the two bytes 'B','M' that open every bitmap
            // file.
            m_bmFileHeader.bfType = 0x4D42;
            m_bmFileHeader.bfReserved1 = 0;
            m_bmFileHeader.bfReserved2 = 0;
            m_bmInfoHeader.biSize = (UInt32)m_sizeOfBitmapInfoHeader;
            m_bmInfoHeader.biPlanes = 1;
            m_bmInfoHeader.biCompression = BI_RGB;
            m_bmInfoHeader.biXPelsPerMeter = 0;
            m_bmInfoHeader.biYPelsPerMeter = 0;
            m_bmInfoHeader.biClrUsed = 0;
            m_bmInfoHeader.biClrImportant = 0;
            // Gray ramp where entry i holds (i,i,i), so 8-bit scanner values map straight to their
            // own gray level.
            m_colorTable = new RGBQUAD[256];
            for (int i = 0; i < 256; ++i)
            {
                m_colorTable[i].rgbBlue = 
                    m_colorTable[i].rgbGreen = 
                    m_colorTable[i].rgbRed = (byte)i;
                m_colorTable[i].rgbReserved = 0;
            }
        }
        /**
         * @brief 
         * This method opens the specified file for writing and sets up class internals appropriately  
         * @param 
         * filepath     -  the location for the bitmap file
         * @retval 
         * None
        */
        public void Open(string filepath)
        {
            // Reopening finishes the old file first, with its header fix-up.
            if (m_isOpen)
            {
                Close();
            }
            // FileMode.Create truncates an existing file. Exceptions from the path reach the
            // caller, and the scan handler catches them.
            m_binaryWriter = new BinaryWriter(new FileStream(filepath, FileMode.Create, FileAccess.Write));
            // Resetting this makes the next Write emit headers and color table again for the new
            // file.
            m_dataWritten = false;
            m_bmFileHeader.bfOffBits = 0;
            m_currentFileOffset = 0;
            m_totalImageBytesWritten = 0;
            m_isOpen = true;
        }
        /**
         * @brief 
         * This method indicates whether the file is open for writing or not 
         * @param 
         * None
         * @retval 
         * True         -  file open
         * false        -  file not open
        */
        public bool IsOpen()
        {
            return m_isOpen;
        }
        /**
         * @brief 
         * This method closes and cleans up the bitmap file 
         * @param 
         * None
         * @retval 
         * None
        */
        public void Close()
        {
            //  only do this if the file is open for writing
            if (!m_isOpen)
            {
                return;
            }
            //  fix up headers
            m_bmFileHeader.bfSize = m_bmFileHeader.bfOffBits + (UInt32)m_totalImageBytesWritten;
            m_bmInfoHeader.biSizeImage = (UInt32)m_totalImageBytesWritten;
            // Headers are rewritten in place over the ones DoFirstWrite put at offset 0. Their
            // length is fixed, so the color table and pixel data after them stay intact.
            try
            {
                Seek(0);
                WriteHeaders();
            }
            finally
            {
                //  clean up
                m_binaryWriter.Close();
                m_isOpen = false;
            }
        }
        /**
         * @brief 
         * This method sets the width of the image to be decoded and written to the file
         * @param 
         * width        -  desired width for the image
         * @retval 
         * True         -  successful
         * False        -  not successful
        */
        public bool SetWidth(int width)
        {
            // Width and height reach the file only on the first Write and again on Close, so set
            // them before writing starts.
            m_bmInfoHeader.biWidth = width;
            return true;
        }
        /**
         * @brief 
         * This method sets the height of the image to be decoded and written to the file
         * @param 
         * height       -  desired height for the image
         * @retval 
         * True         -  successful
         * False        -  not successful
        */
        public bool SetHeight(int height)
        {
            // A negative height marks a top-down bitmap, so rows are stored in the order they are
            // scanned.
            m_bmInfoHeader.biHeight = height;
            return true;
        }
        /**
         * @brief 
         * This method sets image bit depth
         * @param 
         * bitsPerPixel     -  desired bit depth for the image
         * @retval 
         * True             -  successful
         * False            -  not successful
        */
        public bool SetBitsPerPixel(ushort bitsPerPixel)
        {
            // Only depths the color table and padding logic handle are accepted. Any other value
            // is rejected and the previous bit count stays.
            if ((bitsPerPixel == 1) ||
                (bitsPerPixel == 8) ||
                (bitsPerPixel == 24))
            {
                m_bmInfoHeader.biBitCount = bitsPerPixel;
                return true;
            }
            return false;
        }
        /**
         * @brief 
         * This method sets image resolution in dpi 
         * @param 
         * dpi          -  desired resolution
         * @retval 
         * None
        */
        public void SetResolution(int dpi)
        {
            // 39.37008 is inches per meter, and +0.5 rounds. For example 300 dpi * 39.37008 =
            // 11811.02, stored as 11811 pixels per meter.
            m_bmInfoHeader.biXPelsPerMeter = (Int32)((float)dpi * 39.37008f + 0.5f);
            m_bmInfoHeader.biYPelsPerMeter = m_bmInfoHeader.biXPelsPerMeter;
        }
        /**
         * @brief 
         * This method seeks to the specified file location 
         * @param 
         * filePosition     -  byte offset to advance to from beginning of file
         * @retval 
         * True             -  successful
         * False            -  not successful
        */
        public bool Seek(int filePosition)
        {
            if (m_isOpen)
            {
                try
                {
                    // Exceptions are swallowed and reported only as false, so a caller that
                    // ignores the result keeps writing at the old position.
                    m_binaryWriter.Seek(filePosition, SeekOrigin.Begin);
                }
                catch
                {
                    return false;
                }
            }
            else
            {
                return false;
            }
            return true;
        }
        #endregion

        #region non-public functions
        /// <summary>
        /// Copies a struct's marshalled layout into a byte array by pinning the array while the
        /// marshaller writes into it.
        /// </summary>
        private byte[] StructureToByteArray(object aStruct)
        {
            byte[] result = new byte[Marshal.SizeOf(aStruct.GetType())];
            GCHandle h = GCHandle.Alloc(result, GCHandleType.Pinned);
            Marshal.StructureToPtr(aStruct, h.AddrOfPinnedObject(), false);
            h.Free();
            return result;
        }
        /// <summary>
        /// Fields are written one by one in file order, so the struct layout in memory does not
        /// affect the 14+40 byte header.
        /// </summary>
        private void WriteHeaders()
        {
            m_binaryWriter.Write(m_bmFileHeader.bfType);
            m_binaryWriter.Write(m_bmFileHeader.bfSize);
            m_binaryWriter.Write(m_bmFileHeader.bfReserved1);
            m_binaryWriter.Write(m_bmFileHeader.bfReserved2);
            m_binaryWriter.Write(m_bmFileHeader.bfOffBits);
            m_binaryWriter.Write(m_bmInfoHeader.biSize);
            m_binaryWriter.Write(m_bmInfoHeader.biWidth);
            m_binaryWriter.Write(m_bmInfoHeader.biHeight);
            m_binaryWriter.Write(m_bmInfoHeader.biPlanes);
            m_binaryWriter.Write(m_bmInfoHeader.biBitCount);
            m_binaryWriter.Write(m_bmInfoHeader.biCompression);
            m_binaryWriter.Write(m_bmInfoHeader.biSizeImage);
            m_binaryWriter.Write(m_bmInfoHeader.biXPelsPerMeter);
            m_binaryWriter.Write(m_bmInfoHeader.biYPelsPerMeter);
            m_binaryWriter.Write(m_bmInfoHeader.biClrUsed);
            m_binaryWriter.Write(m_bmInfoHeader.biClrImportant);
        }
        private bool DoFirstWrite()
        {
            int numberOfColors = 0;
            int colorTableSize = 0;
            // Entry 1 is overwritten here. For 8-bit it is put back to the gray value 1, because a
            // 1-bit write sets it to white and the same instance may be reused.
            if (m_bmInfoHeader.biBitCount == 8)
            {
                m_colorTable[1].rgbBlue =
                    m_colorTable[1].rgbGreen =
                    m_colorTable[1].rgbRed = 0x01;
                // 256 entries of 4 bytes each make 1024.
                colorTableSize = 1024;
                numberOfColors = 256;
            }
            else if (m_bmInfoHeader.biBitCount == 1)
            {
                // A 1-bit image uses entry 0 as black and entry 1 as white. That is 2 entries of 4
                // bytes, 8 bytes in all.
                m_colorTable[1].rgbBlue =
                    m_colorTable[1].rgbGreen =
                    m_colorTable[1].rgbRed = 0xFF;
                colorTableSize = 8;
                numberOfColors = 2;
            }
            // For 24-bit there is no color table, so pixels start at 14+40=54. For 8-bit they
            // start at 54+1024=1078.
            m_bmFileHeader.bfOffBits = (UInt32)(m_sizeOfBitmapFileHeader + m_sizeOfBitmapInfoHeader + colorTableSize);

            Seek(0);
            try
            {
                WriteHeaders();
            }
            catch
            {
                // The caller writes no pixels and tries the headers again on its next Write.
                return false;
            }

            for (int i = 0; i < numberOfColors; ++i)
            {
                // Color table entries are stored in blue, green, red, reserved byte order, as the
                // bitmap format requires.
                m_binaryWriter.Write(m_colorTable[i].rgbBlue);
                m_binaryWriter.Write(m_colorTable[i].rgbGreen);
                m_binaryWriter.Write(m_colorTable[i].rgbRed);
                m_binaryWriter.Write(m_colorTable[i].rgbReserved);
            }
            m_currentFileOffset = (int)m_bmFileHeader.bfOffBits;
            return true;
        }
        #endregion
        #region public functions
        /**
         * @brief 
         * This method handles writing the bitmap data to the file
         * @param 
         * buffer       -  user buffer object which holds data to be appended to the Bitmap file
         * lengthInBytes -  number of bytes to write
         * @retval 
         * True         -  success
         * False        -  failure
        */
        public bool Write(byte[] buffer, uint lengthInBytes)
        {
            bool result = false;                    // return value
            
            //  nothing to do here, so just go back
            if (!m_isOpen)
            {
                return result;
            }
            //  first time writing, we need to write the headers and the color table
            if (!m_dataWritten)
            {
                if (!DoFirstWrite())
                {
                    return result;
                }
                m_dataWritten = true;
            }
            //  now write the image data 
            try
            {
                // Writes to the base stream directly, so the caller's buffer must already hold
                // rows padded to 4-byte multiples.
                m_binaryWriter.BaseStream.Write(buffer, 0, (int)lengthInBytes);
            }
            catch
            {
                return false;
            }

            // The running total becomes biSizeImage and part of bfSize when Close runs.
            m_totalImageBytesWritten += (int)lengthInBytes;
            result = true;
            return result;
        }
        #endregion
    }
}
