using System;
using System.Runtime.InteropServices;

namespace Scanner
{
    /// <summary>
    /// The driver's value union, IntPtr-sized: iVal for INT32 items, piVal for a pointer to
    /// INT32 items that callers copy out with Marshal.Copy.
    /// </summary>
    [StructLayout(LayoutKind.Explicit)]
    public struct SIValue
    {
        [FieldOffset(0)]
        public int iVal;
        [FieldOffset(0)]
        public IntPtr piVal;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 8)]
    public struct SISingle
    {
        public SIValue current;
        public SIValue def;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 8)]
    public struct SIRange
    {
        public SIValue minimum;
        public SIValue maximum;
        public SIValue stepSize;
        public SIValue def;
        public SIValue current;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 8)]
    public struct SIList
    {
        public Int32 numItems;
        public SIValue current;
        public SIValue def;
        public SIValue items;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 8)]
    public struct SIArray
    {
        public Int32 numItems;
        public SIValue items;
    }
}
