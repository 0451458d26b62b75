/*
 * Loads a native scanner driver library at run time and describes, as managed types, the property
 * and event records exchanged with it. NativeMethods declares the kernel32 calls that load,
 * resolve and free that library, and it passes progress percentages to a callback held by
 * ScannerMng.SIScanner. Scanner owns one module handle: the string constructor loads the library,
 * GetEntryPoint turns its exports into delegates, and Detach, ReleaseLibrary or Dispose free it
 * and clear the handle. The SI types model property values through explicit layouts whose fields
 * overlap in shared storage.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

internal class NativeMethods
{
    [DllImport("kernel32.dll", CallingConvention=CallingConvention.StdCall, SetLastError=true)]
    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void Sleep(uint milliseconds);

    [DllImport("kernel32.dll", CallingConvention=CallingConvention.StdCall, SetLastError=true)]
    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe int FreeLibrary(HINSTANCE__* module);

    [DllImport("kernel32.dll", CallingConvention=CallingConvention.StdCall, SetLastError=true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe HINSTANCE__* LoadLibraryA(sbyte* fileName);

    [DllImport("kernel32.dll", CallingConvention=CallingConvention.StdCall, SetLastError=true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* GetProcAddress(HINSTANCE__* module, sbyte* procName);

    /// <summary>
    /// Passes the percentage to the progress callback of the static SIScanner instance and returns
    /// the callback's result cast to int. When no instance is registered, the callback is not
    /// called and the result is 0, so a report of 50 then simply yields 0.
    /// </summary>
    internal static int ReportProgress(uint percentComplete)
    {
        int result = 0;
        if (ScannerMng.SIScanner.s_callbackInstance != null)
        {
            result = (int)ScannerMng.SIScanner.s_callbackInstance.m_progressCallback(percentComplete);
        }
        return result;
    }
}
internal class Scanner : IDisposable
{
    /// <summary>
    /// Null means no module is loaded, either after the parameterless constructor or after any of
    /// the three release paths.
    /// </summary>
    private unsafe HINSTANCE__* m_hScannerDLL;

    public unsafe Scanner()
    {
        m_hScannerDLL = null;
    }

    /// <summary>
    /// Loads the driver library by file name; an ApplicationException says when it cannot.
    /// </summary>
    public unsafe Scanner(string dllFilename)
    {
        // LoadLibraryA takes an ANSI string, so the name is copied to unmanaged memory first. The
        // finally block frees that copy whether or not the load succeeds.
        IntPtr fileName = Marshal.StringToHGlobalAnsi(dllFilename);
        try
        {
            m_hScannerDLL = NativeMethods.LoadLibraryA((sbyte*)fileName);
        }
        finally
        {
            Marshal.FreeHGlobal(fileName);
        }
        // LoadLibraryA returns null on failure. Throwing here means every Scanner built by this
        // constructor holds a loaded module.
        if (m_hScannerDLL == null)
        {
            throw new ApplicationException("Unable to load the scanner library " + dllFilename + ".");
        }
    }

    /// <summary>
    /// The driver's entry point of that name, as a delegate of type T.
    /// </summary>
    public unsafe T GetEntryPoint<T>(string name)
    {
        IntPtr procName = Marshal.StringToHGlobalAnsi(name);
        try
        {
            // GetProcAddress yields a raw function pointer, which is wrapped as T. T must
            // therefore be a delegate type whose signature matches the export. If no export has
            // that name, the pointer is zero and the marshaller throws instead of returning a
            // delegate.
            return Marshal.GetDelegateForFunctionPointer<T>((IntPtr)NativeMethods.GetProcAddress(m_hScannerDLL, (sbyte*)procName));
        }
        finally
        {
            // The name copy is needed only for the lookup, so it is freed whether the lookup
            // succeeds or throws.
            Marshal.FreeHGlobal(procName);
        }
    }

    private unsafe void ReleaseLibrary()
    {
        if (m_hScannerDLL != null)
        {
            // Clearing the handle after freeing makes a repeated call a no-op. Delegates from
            // GetEntryPoint point into this module, so they must not be called after it is freed.
            NativeMethods.FreeLibrary(m_hScannerDLL);
            m_hScannerDLL = null;
        }
    }

    public unsafe void Detach()
    {
        if (m_hScannerDLL != null)
        {
            // Same release as ReleaseLibrary: the module is freed once, and later calls, including
            // Dispose, find a null handle and do nothing.
            NativeMethods.FreeLibrary(m_hScannerDLL);
            m_hScannerDLL = null;
        }
    }

    /// <summary>
    /// With disposing false, nothing is released, so only the explicit paths free the module.
    /// </summary>
    protected virtual unsafe void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
        if (disposing)
        {
            if (m_hScannerDLL != null)
            {
                NativeMethods.FreeLibrary(m_hScannerDLL);
                m_hScannerDLL = null;
            }
        }
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
}
namespace ScannerMng
{
    /// <summary>
    /// Fields at offset 0 share the same four bytes, so storing fVal = 1.0f and then reading iVal
    /// gives that float's bit pattern rather than 1. The references at offset 8 share one slot, so
    /// at most one array or string is held. SIValue itself does not record which field is in use;
    /// the owning SIProperty carries itemType.
    /// </summary>
    [StructLayout(LayoutKind.Explicit, Pack = 16)]
    public class SIValue
    {
        [FieldOffset(0)]
        public int iVal;

        [FieldOffset(0)]
        public float fVal;

        [FieldOffset(0)]
        public int bVal;

        [FieldOffset(8)]
        public string strVal;

        [FieldOffset(8)]
        public int[] piVal;

        [FieldOffset(8)]
        public short[] psVal;

        [FieldOffset(8)]
        public sbyte[] pcVal;

        [FieldOffset(8)]
        public uint[] puiVal;

        [FieldOffset(8)]
        public ushort[] pusVal;

        [FieldOffset(8)]
        public byte[] pucVal;

        [FieldOffset(8)]
        public string[] pstrVal;

        [FieldOffset(8)]
        public bool[] pbVal;

        [FieldOffset(8)]
        public float[] pfVal;

        public SIValue()
        {
        }
    }

    /// <summary>
    /// Holds a current and a default value, both allocated so neither starts null.
    /// </summary>
    public class SISingle
    {
        public SIValue current;

        public SIValue def;

        public SISingle()
        {
            current = new SIValue();
            def = new SIValue();
        }
    }

    /// <summary>
    /// All five values are allocated in the constructor, so callers can fill them in directly.
    /// </summary>
    public class SIRange
    {
        public SIValue minimum;

        public SIValue maximum;

        public SIValue stepSize;

        public SIValue def;

        public SIValue current;

        public SIRange()
        {
            current = new SIValue();
            def = new SIValue();
            stepSize = new SIValue();
            minimum = new SIValue();
            maximum = new SIValue();
        }
    }

    /// <summary>
    /// numItems starts at 0. The item array lives in one of the offset-8 fields of items, and
    /// numItems is not checked against that array's length.
    /// </summary>
    public class SIList
    {
        public int numItems;

        public SIValue current;

        public SIValue def;

        public SIValue items;

        public SIList()
        {
            numItems = 0;
            current = new SIValue();
            def = new SIValue();
            items = new SIValue();
        }
    }

    /// <summary>
    /// Like SIList but without current or default values; numItems is likewise independent of the
    /// array actually stored.
    /// </summary>
    public class SIArray
    {
        public int numItems;

        public SIValue items;

        public SIArray()
        {
            numItems = 0;
            items = new SIValue();
        }
    }

    /// <summary>
    /// Four ushort header fields fill offsets 0 to 7, and the four container views overlap at
    /// offset 8. containerType, compared with the SICON codes, tells which view applies. The
    /// parameterless constructor allocates none of them, so all four stay null until one is
    /// assigned.
    /// </summary>
    [StructLayout(LayoutKind.Explicit, Pack = 16)]
    public class SIProperty
    {
        [FieldOffset(0)]
        public ushort propertyID;

        [FieldOffset(2)]
        public ushort containerType;

        [FieldOffset(4)]
        public ushort itemType;

        [FieldOffset(6)]
        public ushort access;

        [FieldOffset(8)]
        public SISingle single;

        [FieldOffset(8)]
        public SIRange range;

        [FieldOffset(8)]
        public SIList list;

        [FieldOffset(8)]
        public SIArray array;

        /// <summary>
        /// These codes are public static fields without readonly, so any code can reassign them.
        /// They are not contiguous or ordered: SIP_USB_RATE at 220 is declared among values in the
        /// forties.
        /// </summary>
        public static ushort SIP_INVALID = 0;

        public static ushort SIP_OPTICAL_RESOLUTION = 2;

        public static ushort SIP_OPTICAL_WIDTH_IN_PIXELS = 3;

        public static ushort SIP_XRESOLUTION = 4;

        public static ushort SIP_YRESOLUTION = 5;

        public static ushort SIP_BITS_PER_CHANNEL = 6;

        public static ushort SIP_BITS_PER_PIXEL = 7;

        public static ushort SIP_SCAN_MODE = 8;

        public static ushort SIP_BRIGHTNESS = 9;

        public static ushort SIP_CONTRAST = 10;

        public static ushort SIP_PHOTOMETRIC_INTERPRETATION = 11;

        public static ushort SIP_YOFFSET = 12;

        public static ushort SIP_XOFFSET = 13;

        public static ushort SIP_SCAN_WIDTH_IN_PIXELS = 14;

        public static ushort SIP_SCAN_LENGTH_IN_LINES = 15;

        public static ushort SIP_PLANARCHUNKY = 16;

        public static ushort SIP_CHANNEL_ORDER = 17;

        public static ushort SIP_MAX_SCAN_TIME_IN_SEC = 18;

        public static ushort SIP_LINE_WIDTH_IN_BYTES = 19;

        public static ushort SIP_DUPLEX_ENABLED = 21;

        public static ushort SIP_SPOOLER_ENABLED = 22;

        public static ushort SIP_FEED_DIRECTION = 23;

        public static ushort SIP_OPTICAL_LENGTH_IN_PIXELS = 24;

        public static ushort SIP_GAMMA = 25;

        public static ushort SIP_HIGHLIGHT = 26;

        public static ushort SIP_SHADOW = 27;

        public static ushort SIP_LUT_GRAY = 28;

        public static ushort SIP_LUT_RED = 29;

        public static ushort SIP_LUT_GREEN = 30;

        public static ushort SIP_LUT_BLUE = 31;

        public static ushort SIP_THRESHOLD = 32;

        public static ushort SIP_EOP_DETECT_ENABLED = 33;

        public static ushort SIP_DESCREEN_ENABLED = 34;

        public static ushort SIP_DROPOUT_COLOR = 35;

        public static ushort SIP_USB_RATE = 220;

        public static ushort SIP_LED_INDICATOR1 = 40;

        public static ushort SIP_LED_INDICATOR2 = 41;

        public static ushort SIP_FEED_RATE = 1004;

        public static ushort SIP_SCAN_RATE = 1006;

        public static ushort SIP_DIRECTORY_PATH = 200;

        /// <summary>
        /// The four container codes, 0 to 3, match the overlapping views single, range, list and
        /// array by name.
        /// </summary>
        public static ushort SICON_SINGLE = 0;

        public static ushort SICON_RANGE = 1;

        public static ushort SICON_LIST = 2;

        public static ushort SICON_ARRAY = 3;

        /// <summary>
        /// Item type codes, stored in itemType, tell which SIValue field holds the data.
        /// </summary>
        public static ushort SI_INT32 = 1;

        public static ushort SI_UINT32 = 2;

        public static ushort SI_INT16 = 3;

        public static ushort SI_UINT16 = 4;

        public static ushort SI_INT8 = 5;

        public static ushort SI_UINT8 = 6;

        public static ushort SI_BOOL = 7;

        public static ushort SI_FLOAT32 = 8;

        public static ushort SI_STR = 9;

        /// <summary>
        /// Values for the access header field.
        /// </summary>
        public static ushort SIACC_READONLY = 0;

        public static ushort SIACC_READWRITE = 1;

        public static int SI_SCANMODE_BW = 0;

        public static int SI_SCANMODE_GRAY = 1;

        public static int SI_SCANMODE_RGB = 2;

        public static int SI_PI_BLACKZERO = 0;

        public static int SI_PI_WHITEZERO = 1;

        public static int SI_PC_PLANAR = 0;

        public static int SI_PC_CHUNKY = 1;

        public static int SI_CO_RGB = 0;

        public static int SI_CO_BGR = 1;

        public static int SI_DO_NONE = 0;

        public static int SI_DO_RED = 1;

        public static int SI_DO_GREEN = 2;

        public static int SI_DO_BLUE = 3;

        /// <summary>
        /// These flags are uint, while SIValue.bVal is int, so comparisons against bVal need a
        /// cast.
        /// </summary>
        public static uint SI_FALSE = 0u;

        public static uint SI_TRUE = 1u;

        public static int SI_FORWARD = 0;

        public static int SI_REVERSE = 1;

        public static int SI_USB_FULL = 1;

        public static int SI_USB_HIGH = 2;

        static SIProperty()
        {
        }

        public SIProperty()
        {
        }
    }

    /// <summary>
    /// Has no members, so it serves only as a common base type.
    /// </summary>
    public abstract class SIDiagInfo
    {
        public SIDiagInfo()
        {
        }
    }

    /// <summary>
    /// eventDataSize is a byte, so it can express at most 255. Nothing ties it to eventData.Length,
    /// and eventData starts null.
    /// </summary>
    public class SIEventInfo
    {
        public byte eventDataSize;

        public byte[] eventData;

        public uint eventFlags;

        public SIEventInfo()
        {
        }
    }
}
