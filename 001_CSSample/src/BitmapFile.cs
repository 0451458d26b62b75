/*
 * Writes an uncompressed device-independent bitmap to disk as a stream. The caller sets width,
 * height, bits per pixel and resolution, calls Open, pushes pixel bytes already padded to
 * four-byte rows through Write, and then calls Close. The first Write emits provisional headers,
 * plus a color table for 8-bit and 1-bit images, and records where pixel data begins. Each Write
 * appends bytes and adds to a running count. Close seeks back to the start and rewrites both
 * headers with the final file and image sizes, so the size fields are correct only after Close.
 */
using System.Runtime.InteropServices;
using System.IO;

namespace CSSample
{
	// This data structure contains information about the type, size, and 
	// layout of a file that contains a DIB
	// 14 Bytes
	struct BITMAPFILEHEADER
	{
		/// <summary>
		/// The constructor sets this to the bitmap signature 0x4D42, and BinaryWriter writes it
		/// little-endian as the first two bytes of the file.
		/// </summary>
		public ushort bfType;
		/// <summary>
		/// Total file size, filled in by Close as bfOffBits plus the pixel bytes written.
		/// </summary>
		public uint bfSize;
		public ushort bfReserved1;
		public ushort bfReserved2;
		/// <summary>
		/// Byte offset of the pixel data: 54 plus the color table size, computed in DoFirstWrite.
		/// </summary>
		public uint bfOffBits;
	}
	 
	// This structure contains information about the dimension and color
	// format of a DIB.
	// 40 Bytes
	struct BITMAPINFOHEADER
	{
		public uint biSize;
		public int biWidth;
		/// <summary>
		/// A negative value marks rows stored top-down; CSSample passes the negated line count.
		/// </summary>
		public int biHeight;
		public ushort biPlanes;
		public ushort biBitCount;
		public uint biCompression;
		/// <summary>
		/// Number of pixel bytes written, set only in Close.
		/// </summary>
		public uint biSizeImage;
		public int biXPelsPerMeter;
		public int biYPelsPerMeter;
		public uint biClrUsed;
		public uint biClrImportant;
	}

	// This structure describes an indexed color.
	struct RGBQUAD 
	{ 
		public byte rgbBlue;
		public byte rgbGreen;
		public byte rgbRed;
		public byte rgbReserved; 
	}


	
	/// <summary>
	/// One instance can write several files in turn: settings made through the Set methods carry
	/// over between files, while Open resets offsets and counts.
	/// </summary>
	public class BitmapFile
	{
        /// <summary>
        /// On-disk header sizes. The file header is 14 because WriteHeaders writes fields one by
        /// one, whereas a marshaled copy of that struct would include two padding bytes after
        /// bfType.
        /// </summary>
        private const int m_sizeOfBitmapFileHeader = 14;
        private const int m_sizeOfBitmapInfoHeader = 40;

        /// <summary>
        /// BMP compression codes; the constructor stores BI_RGB, meaning uncompressed pixels.
        /// </summary>
        private const uint BI_RGB = 0;
        private const uint BI_RLE8 = 1;
        private const uint BI_RLE4 = 2;
        private const uint BI_BITFIELDS = 3;
        private const uint BI_JPEG = 4;
        private const uint BI_PNG = 5;

        /// <summary>
        /// m_isOpen guards every write; m_dataWritten records whether the headers and color table
        /// of the current file are already on disk.
        /// </summary>
        bool m_isOpen;
        int m_currentFileOffset;
        /// <summary>
        /// Running count of pixel bytes, used by Close for bfSize and biSizeImage.
        /// </summary>
        int m_totalImageBytesWritten;
        bool m_dataWritten;

        private BITMAPFILEHEADER m_bmFileHeader;
        private BITMAPINFOHEADER m_bmInfoHeader;
        private RGBQUAD[] m_colorTable;


        private BinaryWriter m_binaryWriter;

        public BitmapFile()
        {
            m_isOpen = false;
            m_totalImageBytesWritten = 0;
            m_dataWritten = false;
            m_currentFileOffset = 0;

            m_bmFileHeader.bfType = 0x4D42;
            m_bmFileHeader.bfReserved1 = 0;
            m_bmFileHeader.bfReserved2 = 0;

            // Marshal.SizeOf gives 40 here, because every field of this struct is already aligned
            // and no padding is added.
            m_bmInfoHeader.biSize = (uint)Marshal.SizeOf(m_bmInfoHeader);   //BITMAPINFOHEADER
            m_bmInfoHeader.biPlanes = 1;
            m_bmInfoHeader.biCompression = BI_RGB;
            m_bmInfoHeader.biXPelsPerMeter = 0;
            m_bmInfoHeader.biYPelsPerMeter = 0;
            m_bmInfoHeader.biClrUsed = 0;
            m_bmInfoHeader.biClrImportant = 0;

            // Initialize the color table for grayscale images.
            m_colorTable = new RGBQUAD[256];
            // Entry i holds gray level i in all three channels, so pixel value i in an 8-bit image
            // displays as that gray.
            for (int i = 0; i < 256; i++)
            {
                m_colorTable[i].rgbBlue = m_colorTable[i].rgbGreen = m_colorTable[i].rgbRed = (byte)i;
                m_colorTable[i].rgbReserved = 0;
            }
        }

        public void Open(string filepath)
        {
            if (m_isOpen)
            {  
                // Reopening finishes the file in progress first, headers and all.
                Close();
            }

            // FileMode.Create replaces an existing file. If the stream cannot be created, the
            // exception reaches the caller and m_isOpen stays false.
            m_binaryWriter = new BinaryWriter( new FileStream(filepath, FileMode.Create, FileAccess.Write));

			// Reset per file, so the next Write writes headers and the color table again and the
			// offset and byte count start from zero.
			m_dataWritten = false;
			m_bmFileHeader.bfOffBits = 0;
			m_currentFileOffset = 0;
			m_totalImageBytesWritten = 0;
            m_isOpen = true;
        }

        public bool IsOpen()
        {
            return m_isOpen;
        }

		public void Close()
		{
			// Closing a writer that is not open does nothing.
			if (m_isOpen)
			{
				// Write beginning headers
				m_bmFileHeader.bfSize = (uint)(m_bmFileHeader.bfOffBits + m_totalImageBytesWritten);
				// Example: for a 24-bit image of 10 rows of 1276 bytes, biSizeImage is 12760 and
				// bfSize is 54 + 12760 = 12814.
				m_bmInfoHeader.biSizeImage = (uint)m_totalImageBytesWritten;

				// The finally block closes the stream and clears m_isOpen even if the header
				// rewrite throws; the exception still reaches the caller.
				try
				{
					Seek(0);
					WriteHeaders();
				}
				finally
				{
					m_binaryWriter.Close();
					m_isOpen = false;
				}
			}
		}

        public bool SetWidth(int width)
        {
            m_bmInfoHeader.biWidth = width;

            return true;
        }

        public bool SetHeight(int height)
        {
            m_bmInfoHeader.biHeight = height;

            return true;
        }
		
        /// <summary>
        /// Only 1, 8 and 24 are accepted. Any other value returns false and leaves the previous bit
        /// count in place, which is 0 on a new instance.
        /// </summary>
        public bool SetBitsPerPixel(ushort bitsPerPixel)
        {

            // If bits/pixel and image resolution are not set correctly the bitmap header will not be correct.
            if ((bitsPerPixel == 1) || (bitsPerPixel == 8) || (bitsPerPixel == 24)) 
            {
                m_bmInfoHeader.biBitCount = bitsPerPixel;
            }
            else
            {
                return false;
            }
            return true;
        }

				public void SetResolution(int dpi)
		{
			// 39.37008 is inches per meter, and adding 0.5 before truncating rounds to the nearest
			// integer: 300 dpi gives 11811.024 + 0.5, which becomes 11811 pixels per meter.
			m_bmInfoHeader.biXPelsPerMeter = (int)(((float)dpi * 39.37008f) + 0.5f);
			m_bmInfoHeader.biYPelsPerMeter = m_bmInfoHeader.biXPelsPerMeter;
		}
        

        public bool Seek(int filePosition)
        { 
            // Returns false if no file is open or the stream rejects the position, so no exception
            // leaves this method.
            if (m_isOpen)
            { 
                try
                {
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

        private byte[] StructureToByteArray(object aStruct)
        {
            byte[] buffer = new byte[Marshal.SizeOf(aStruct.GetType())];
            GCHandle pinnedBuffer = GCHandle.Alloc(buffer, GCHandleType.Pinned);
            Marshal.StructureToPtr(aStruct, pinnedBuffer.AddrOfPinnedObject(), false);
            pinnedBuffer.Free();
            return buffer;
        }		
        
        private void WriteHeaders()
        {
            // Fields are written one at a time in little-endian order, giving exactly 14 + 40 = 54
            // bytes with nothing between them.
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
        

        /// <summary>
        /// Runs once per file, on its first Write. It writes headers whose size fields are still
        /// provisional, then the color table, so the pixel data that follows lands exactly at
        /// bfOffBits.
        /// </summary>
        private bool DoFirstWrite()
        {           
            int numTableElements = 0;
            int colorTableSize = 0;

            // Must write a color table for grayscale and binary images.
            if (m_bmInfoHeader.biBitCount == 8)
			{
				// Restores entry 1 to its gray level 1, since an earlier 1-bit file on this
				// instance sets it to 255.
				m_colorTable[1].rgbBlue = m_colorTable[1].rgbGreen = m_colorTable[1].rgbRed = 1;
                // 256 entries of 4 bytes make 1024 bytes, so pixel data starts at 14 + 40 + 1024 =
                // 1078.
                colorTableSize = 256*4;
                numTableElements = 256;
            }
            else if (m_bmInfoHeader.biBitCount == 1)
			{
				// Two-entry palette: entry 0 keeps black from the constructor, and entry 1 becomes
				// white.
				m_colorTable[1].rgbBlue = m_colorTable[1].rgbGreen = m_colorTable[1].rgbRed = 255;
                // 2 entries of 4 bytes give 8 bytes and an offset of 62. For 24-bit images no
                // table is written and the offset is 54.
                colorTableSize = 2*4;
                numTableElements = 2;
            }
  
            // Update the offset
            m_bmFileHeader.bfOffBits = (uint)(m_sizeOfBitmapInfoHeader + m_sizeOfBitmapFileHeader + colorTableSize);

            // Make sure we are at the beginning of the file.
            Seek(0);

            // Write the headers
            try
            {
                WriteHeaders();
            }
            catch
            {
                // The caller writes no pixel data and tries the headers again on its next Write.
                return false;
            }

            // Do this here to stop problems with changing the color table
            // in the second pass in  8 BPP images.
            for (int i = 0; i < numTableElements; i++)
            {
                // Each entry goes out as blue, green, red, reserved: four bytes in all.
                m_binaryWriter.Write(m_colorTable[i].rgbBlue);
                m_binaryWriter.Write(m_colorTable[i].rgbGreen);
                m_binaryWriter.Write(m_colorTable[i].rgbRed);
                m_binaryWriter.Write(m_colorTable[i].rgbReserved);
            }

            // Set the current file pos
            m_currentFileOffset = (int)m_bmFileHeader.bfOffBits;
            return true;
        }
        
        /// <summary>
        /// lengthInBytes bytes of buffer are appended as pixel data. Returns false when no file is
        /// open, when the first-write headers fail, or when the stream write throws; the byte count
        /// grows only on success.
        /// </summary>
        public bool Write(byte[] buffer, uint lengthInBytes)
        {
            bool retVal = false;

            if (!m_isOpen)
            {
                return retVal;
            }

            if (!m_dataWritten)
            {                
                if (!DoFirstWrite())
                {
                    return retVal;
                }
                m_dataWritten = true;
            }

            try
            {
                m_binaryWriter.BaseStream.Write(buffer, 0, (int)lengthInBytes);
            }
            catch
            {
                return false; 
            }

            m_totalImageBytesWritten += (int)lengthInBytes;
            retVal = true;
            return retVal;
        }
    }
}
