/*
 * Wraps a scanner driver library loaded through Scanner. Each public SI_ method looks up the
 * driver export of the same name as a Cdecl delegate and calls it, converting arguments and
 * results between managed types and native memory. Strings are copied to unmanaged ANSI memory,
 * and refs and arrays are pinned with fixed. Properties are packed into and unpacked from a
 * 48-byte native block by the private value converters. During SI_Calibrate the static
 * s_callbackInstance points at the calling object, so native progress reports can reach its
 * m_progressCallback.
 */
using System;
using System.Runtime.InteropServices;


namespace ScannerMng
{
    public partial class SIScanner : IDisposable
    {
        /// <summary>
        /// Owns the loaded driver library. Every entry point is resolved through it on each call,
        /// and Dispose(true) disposes it.
        /// </summary>
        private readonly Scanner m_scanner;

        /// <summary>
        /// Set by SI_Calibrate to the caller's progress handler. It is not cleared afterwards, so
        /// it keeps the last handler given.
        /// </summary>
        public ProgressCallbackDelegate m_progressCallback;

        /// <summary>
        /// Non-null only while SI_Calibrate runs. Because the field is static, it names one
        /// instance at a time for the native progress path.
        /// </summary>
        public static SIScanner s_callbackInstance;

        /// <summary>
        /// Holds the unmanaged ANSI copy of the last string written by ManagedValueToNative. Each
        /// new string replaces the value held here.
        /// </summary>
        private IntPtr m_pMem;

        private IntPtr[] m_pIntPtrMem;

        /// <summary>
        /// Signature for exports that take no arguments, such as SI_StartScan. Cdecl makes the call
        /// use the C calling convention.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate SIResult NoArgumentCall();

        /// <summary>
        /// Shared signature for every export taking a single pointer; callers cast their argument
        /// to void*.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private unsafe delegate SIResult PointerCall(void* p0);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate SIResult CalibrateCall(SICalibrationTarget target, NativeProgressCallback progressCallback);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private unsafe delegate SIResult ReadImageDataCall(byte* buffer, int numberOfLinesToRead, int pageNumber, uint* numberOfLinesReturned);

        /// <summary>
        /// Shape of the progress function handed to the driver: it receives a percentage and
        /// returns an int to the driver.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate int NativeProgressCallback(uint percentComplete);

        // Held in a static field so the driver's pointer to it stays valid.
        private static readonly NativeProgressCallback s_nativeProgress = NativeMethods.ReportProgress;

        /// <summary>
        /// Loads the driver library; throws ApplicationException when it cannot be loaded.
        /// </summary>
        public SIScanner(string dllFilename)
        {
            this.m_scanner = new Scanner(dllFilename);
        }

        public void NoOp()
        {
        }

        public unsafe SIResult SI_OpenInterface(string name)
        {
            // The copy lives only until the finally block frees it, so the driver may read the
            // name only during this call.
            IntPtr pName = Marshal.StringToHGlobalAnsi(name);
            try
            {
                return this.m_scanner.GetEntryPoint<PointerCall>("SI_OpenInterface")((void*)pName);
            }
            finally
            {
                Marshal.FreeHGlobal(pName);
            }
        }

        /// <summary>
        /// Closes the interface, then frees the driver library.
        /// </summary>
        public SIResult SI_CloseInterface()
        {
            // The close export is resolved and called before Detach, while the library is still
            // loaded.
            SIResult result = this.m_scanner.GetEntryPoint<NoArgumentCall>("SI_CloseInterface")();
            this.m_scanner.Detach();
            return result;
        }

        /// <summary>
        /// The driver allocates the text; it is copied into errorText and freed here.
        /// </summary>
        public unsafe SIResult SI_GetLastErrorText(ref string errorText)
        {
            sbyte* pText = null;
            // Passing &pText lets the driver write its own pointer. When it leaves the pointer
            // null, errorText keeps its previous value.
            SIResult result = this.m_scanner.GetEntryPoint<PointerCall>("SI_GetLastErrorText")(&pText);
            if (pText != null)
            {
                errorText = new string(pText);
                Marshal.FreeCoTaskMem((IntPtr)pText);
            }
            return result;
        }

        /// <summary>
        /// Fills prop from the driver's 48-byte property: four 16-bit fields, then the container
        /// at byte 8, converted into a new SISingle, SIRange, SIList or SIArray.
        /// </summary>
        public unsafe SIResult SI_GetProperty(SIProperty prop)
        {
            // The header is four ushorts in bytes 0–7 and values starts at byte 8, so five 8-byte
            // SIValue slots fill the remaining 40 bytes. Only propertyID is set before the call.
            SINative.SIProperty native = default(SINative.SIProperty);
            ushort* header = (ushort*)&native;
            SINative.SIValue* values = (SINative.SIValue*)(header + 4);
            header[0] = prop.propertyID;
            SIResult result = this.m_scanner.GetEntryPoint<PointerCall>("SI_GetProperty")(&native);
            // On failure prop keeps its earlier containerType, itemType and access.
            if (result != SIResult.SIR_SUCCESS)
            {
                return result;
            }
            prop.containerType = header[1];
            prop.itemType = header[2];
            prop.access = header[3];
            // An unknown containerType leaves prop's container fields untouched while still
            // returning success.
            switch (prop.containerType)
            {
                case 0:
                    SISingle single = new SISingle();
                    this.NativeValueToManaged(prop.itemType, values, ref single.current);
                    this.NativeValueToManaged(prop.itemType, values + 1, ref single.def);
                    prop.single = single;
                    break;
                // A range uses all five value slots: minimum, maximum, stepSize, default and
                // current, in that order. For example, values + 4 is at byte 8 + 32 = 40.
                case 1:
                    SIRange range = new SIRange();
                    this.NativeValueToManaged(prop.itemType, values, ref range.minimum);
                    this.NativeValueToManaged(prop.itemType, values + 1, ref range.maximum);
                    this.NativeValueToManaged(prop.itemType, values + 2, ref range.stepSize);
                    this.NativeValueToManaged(prop.itemType, values + 3, ref range.def);
                    this.NativeValueToManaged(prop.itemType, values + 4, ref range.current);
                    prop.range = range;
                    break;
                // List layout: slot 0 holds the count in its low 4 bytes, slots 1 and 2 hold
                // current and default, and slot 3 holds a pointer to the items.
                case 2:
                    SIList list = new SIList();
                    list.numItems = *(int*)values;
                    this.NativeValueToManaged(prop.itemType, values + 1, ref list.current);
                    this.NativeValueToManaged(prop.itemType, values + 2, ref list.def);
                    this.NativeItemsToManaged(prop.itemType, list.numItems, values + 3, list.items);
                    prop.list = list;
                    break;
                // Array layout: the count is in slot 0 and the item pointer is in slot 1.
                case 3:
                    SIArray array = new SIArray();
                    array.numItems = *(int*)values;
                    this.NativeItemsToManaged(prop.itemType, array.numItems, values + 1, array.items);
                    prop.array = array;
                    break;
            }
            return result;
        }

        /// <summary>
        /// Sends prop to the driver as its 48-byte property, the container converted by
        /// containerType.
        /// </summary>
        public unsafe SIResult SI_SetProperty(SIProperty prop)
        {
            // The block starts zeroed, so any slot a container type does not use reaches the
            // driver as zero.
            SINative.SIProperty native = default(SINative.SIProperty);
            ushort* header = (ushort*)&native;
            SINative.SIValue* values = (SINative.SIValue*)(header + 4);
            header[0] = prop.propertyID;
            header[1] = prop.containerType;
            header[2] = prop.itemType;
            header[3] = prop.access;
            switch (prop.containerType)
            {
                case 0:
                    this.ManagedValueToNative(prop.itemType, ref prop.single.current, values);
                    this.ManagedValueToNative(prop.itemType, ref prop.single.def, values + 1);
                    break;
                case 1:
                    this.ManagedValueToNative(prop.itemType, ref prop.range.minimum, values);
                    this.ManagedValueToNative(prop.itemType, ref prop.range.maximum, values + 1);
                    this.ManagedValueToNative(prop.itemType, ref prop.range.stepSize, values + 2);
                    this.ManagedValueToNative(prop.itemType, ref prop.range.def, values + 3);
                    this.ManagedValueToNative(prop.itemType, ref prop.range.current, values + 4);
                    break;
                // For lists the count goes in the low 4 bytes of slot 0, with current and default
                // in slots 1 and 2.
                case 2:
                    *(int*)values = prop.list.numItems;
                    this.ManagedValueToNative(prop.itemType, ref prop.list.current, values + 1);
                    this.ManagedValueToNative(prop.itemType, ref prop.list.def, values + 2);
                    break;
                case 3:
                    *(int*)values = prop.array.numItems;
                    break;
            }
            return this.m_scanner.GetEntryPoint<PointerCall>("SI_SetProperty")(&native);
        }

        /// <summary>
        /// The driver's NOT_CALIBRATED is 0 and CALIBRATED 1; state gets ScannerMng's value of the
        /// same meaning.
        /// </summary>
        public unsafe SIResult SI_IsCalibrated(ref SICalibrationState state)
        {
            // The incoming state is passed as the initial value, 1 for CALIBRATED and 0 otherwise;
            // the driver can overwrite it.
            uint nativeState = state == SICalibrationState.CALIBRATED ? 1u : 0u;
            SIResult result = this.m_scanner.GetEntryPoint<PointerCall>("SI_IsCalibrated")(&nativeState);
            // Any nonzero value the driver leaves, not only 1, maps to CALIBRATED.
            state = nativeState == 0 ? SICalibrationState.NOT_CALIBRATED : SICalibrationState.CALIBRATED;
            return result;
        }

        /// <summary>
        /// The driver reports progress through NativeMethods.ReportProgress, which hands it to
        /// progressCallback.
        /// </summary>
        public SIResult SI_Calibrate(SICalibrationTarget target, ProgressCallbackDelegate progressCallback)
        {
            // Both the handler and the static instance are set before the driver runs, because
            // progress can arrive during the call.
            this.m_progressCallback = progressCallback;
            SIScanner.s_callbackInstance = this;
            try
            {
                return this.m_scanner.GetEntryPoint<CalibrateCall>("SI_Calibrate")(target, s_nativeProgress);
            }
            finally
            {
                // Cleared even if the call throws, so no later progress is routed to this
                // instance.
                SIScanner.s_callbackInstance = null;
            }
        }

        public unsafe SIResult SI_GetPaperStatus(ref SIPaperStatus paperStatus)
        {
            // Pinning the referenced struct lets the driver write the status directly into the
            // caller's variable.
            fixed (SIPaperStatus* pStatus = &paperStatus)
            {
                return this.m_scanner.GetEntryPoint<PointerCall>("SI_GetPaperStatus")(pStatus);
            }
        }

        public SIResult SI_StartScan()
        {
            return this.m_scanner.GetEntryPoint<NoArgumentCall>("SI_StartScan")();
        }

        /// <summary>
        /// The driver writes up to numberOfLinesToRead lines, packed, into buffer.
        /// </summary>
        public unsafe SIResult SI_ReadImageData(byte[] buffer, int numberOfLinesToRead, int pageNumber, ref uint numberOfLinesReturned)
        {
            // Both the array and the line count stay pinned for the call. The buffer must be large
            // enough for numberOfLinesToRead lines, and a null buffer is passed as a null pointer.
            fixed (byte* pBuffer = buffer)
            fixed (uint* pLines = &numberOfLinesReturned)
            {
                return this.m_scanner.GetEntryPoint<ReadImageDataCall>("SI_ReadImageData")(pBuffer, numberOfLinesToRead, pageNumber, pLines);
            }
        }

        public SIResult SI_EndScan()
        {
            return this.m_scanner.GetEntryPoint<NoArgumentCall>("SI_EndScan")();
        }

        public SIResult SI_FeedPaperOut()
        {
            return this.m_scanner.GetEntryPoint<NoArgumentCall>("SI_FeedPaperOut")();
        }

        /// <summary>
        /// Copies numItems native items into the managed array for the type code: piVal for 1.
        /// Any other code leaves items empty.
        /// </summary>
        private unsafe void NativeItemsToManaged(ushort nativeType, int numItems, SINative.SIValue* nativeItems, SIValue items)
        {
            // The native slot holds a pointer to the first int. For example, numItems 3 copies 12
            // bytes into a new int[3]. A count of zero or less also leaves items unset.
            if (nativeType == SIProperty.SI_INT32 && numItems > 0)
            {
                items.piVal = new int[numItems];
                Marshal.Copy((IntPtr)nativeItems->m_strVal, items.piVal, 0, numItems);
            }
        }
        private unsafe void NativeValueToManaged(ushort nativeType, SINative.SIValue* nativeVal, ref SIValue mngVal)
        {
            // Codes SI_INT32 and 7 both read the slot's low 4 bytes as an int, 8 reads them as a
            // float, and 9 copies the NUL-terminated ANSI text the slot points to. Any other code
            // leaves mngVal unchanged.
            if (nativeType != SIProperty.SI_INT32)
            {
                switch (nativeType)
                {
                    case 7:
                        mngVal.bVal = *(int*)nativeVal;
                        break;
                    case 8:
                        mngVal.fVal = *(float*)nativeVal;
                        break;
                    case 9:
                        mngVal.strVal = new string((sbyte*)nativeVal->m_strVal);
                        break;
                    default:
                        break;
                }
            }
            else
            {
                mngVal.iVal = *(int*)nativeVal;
            }
        }
        private unsafe void ManagedValueToNative(ushort nativeType, ref SIValue mngVal, SINative.SIValue* nativeVal)
        {
            // Mirror of NativeValueToManaged, writing into the slot instead of reading from it,
            // with the same type codes.
            if (nativeType != SIProperty.SI_INT32)
            {
                switch (nativeType)
                {
                    case 7:
                        *(int*)nativeVal = mngVal.bVal;
                        break;
                    case 8:
                        *(float*)nativeVal = mngVal.fVal;
                        break;
                    case 9:
                        // A null string writes nothing, so the slot keeps the zero it started with
                        // in SI_SetProperty.
                        if (mngVal.strVal != null)
                        {
                            this.m_pMem = Marshal.StringToHGlobalAnsi(mngVal.strVal);
                            nativeVal->m_strVal = (void*)this.m_pMem.ToPointer();
                        }
                        break;
                    default:
                        break;
                }
            }
            else
            {
                *(int*)nativeVal = mngVal.iVal;
            }
        }
        /// <summary>
        /// With disposing false nothing is released.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.m_scanner.Dispose();
            }
        }
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}

/// <summary>
/// Size fixes the struct at 4 bytes; its private field is never accessed.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct HINSTANCE__
{
    private int _value;
}

/// <summary>
/// Size = 16 makes this 16 bytes although its one field is 8, so the rest is padding.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 16)]
internal struct _EXCEPTION_POINTERS
{
    private long _value;
}

/// <summary>
/// An 8-byte block whose private field is never accessed.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
internal struct NativeHandle
{
    private long _value;
}

namespace SINative
{
    [StructLayout(LayoutKind.Sequential, Size = 4)]
    internal struct SIDiagHwPresenceInfo
    {
        private int _value;
    }
    /// <summary>
    /// Size = 8 pads the 4-byte field out to 8 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 8)]
    internal struct SIDiagReadPerfInfo
    {
        private int _value;
    }
    /// <summary>
    /// Size = 28 pads the single int out to 28 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 28)]
    internal struct SIEventInfo
    {
        private int _value;
    }
    /// <summary>
    /// The driver's 8-byte value union; m_strVal is its pointer member.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 8)]
    internal unsafe struct SIValue
    {
        /// <summary>
        /// The same 8 bytes are also read and written as an int or a float through pointer casts,
        /// so the union's members share this storage.
        /// </summary>
        public void* m_strVal;
    }
    /// <summary>
    /// The 48 bytes hold the four ushort header fields in bytes 0–7, then five SIValue slots, as
    /// SI_GetProperty and SI_SetProperty lay them out.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 48)]
    internal struct SIProperty
    {
        private long _value;
    }
}
