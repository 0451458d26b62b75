using System;
using System.Runtime.InteropServices;


namespace ScannerMng
{
    public partial class SIScanner : IDisposable
    {
        private readonly Scanner m_scanner = default(Scanner);

        public SIScanner.ProgressCallbackDelegate m_progressCallback;

        public static SIScanner s_callbackInstance;

        private IntPtr m_pMem;

        private IntPtr[] m_pIntPtrMem;
        public void NoOp()
        {
        }
        /// <summary>
        /// Copies a native setting into the managed field for its type code: 1 whole number, 7
        /// flag, 8 decimal, 9 text. Any other code leaves mngVal unchanged.
        /// </summary>
        private unsafe void NativeValueToManaged(ushort nativeType, SINative.SIValue* nativeVal, ref SIScanner.SIValue mngVal)
        {
            int num = nativeType;
            if (num != 1)
            {
                switch (num)
                {
                    case 7:
                        mngVal.bVal = *(int*)nativeVal;
                        break;
                    case 8:
                        mngVal.fVal = *(float*)nativeVal;
                        break;
                    case 9:
                        // Reads a null-terminated ANSI string from native memory and copies it
                        // into a new managed string.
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
        /// <summary>
        /// Mirror of NativeValueToManaged, using the same type codes. Unknown codes write nothing.
        /// </summary>
        private unsafe void ManagedValueToNative(ushort nativeType, ref SIScanner.SIValue mngVal, SINative.SIValue* nativeVal)
        {
            int num = nativeType;
            if (num != 1)
            {
                switch (num)
                {
                    case 7:
                        *(int*)nativeVal = mngVal.bVal;
                        break;
                    case 8:
                        *(float*)nativeVal = mngVal.fVal;
                        break;
                    case 9:
                        // A null string leaves nativeVal's existing text pointer as it was.
                        if (mngVal.strVal != null)
                        {
                            // The ANSI copy sits in unmanaged memory held by m_pMem, so the native
                            // pointer stays valid after this method returns.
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
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool t)
        {
            // With false, nothing is released and the scanner is left alone.
            if (t)
            {
                try
                {
                }
                finally
                {
                    // Placed in finally so the scanner is released even if the try block throws.
                    this.m_scanner.Dispose();
                }
                return;
            }
        }
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}

[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct HINSTANCE__
{
    private int _value;
}

[StructLayout(LayoutKind.Sequential, Size = 16)]
internal struct _EXCEPTION_POINTERS
{
    private long _value;
}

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
    [StructLayout(LayoutKind.Sequential, Size = 8)]
    internal struct SIDiagReadPerfInfo
    {
        private int _value;
    }
    [StructLayout(LayoutKind.Sequential, Size = 28)]
    internal struct SIEventInfo
    {
        private int _value;
    }
    [StructLayout(LayoutKind.Sequential, Size = 48)]
    internal struct SIProperty
    {
        private long _value;
    }
}
