/*
 * Overlay structs that each place a value and a fixed byte array at offset zero. The array
 * therefore shows the value's raw in-memory bytes in the machine's byte order, and writing either
 * field changes the other.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace UDP.Data
{
    [StructLayout(LayoutKind.Explicit)]
    public struct IntByte
    {
        [FieldOffset(000)] public int Value;
        /// <summary>
        /// Four bytes, matching sizeof(int); the short, long and float variants size their arrays
        /// to their value in the same way.
        /// </summary>
        [FieldOffset(000)] public unsafe fixed byte Bytes[4];

        public IntByte(int Value)
        {
            this.Value = Value;
        }
    }
    [StructLayout(LayoutKind.Explicit)]
    public struct ShortByte
    {
        [FieldOffset(000)] public short Value;
        [FieldOffset(000)] public unsafe fixed byte Bytes[2];

        public ShortByte(short Value)
        {
            this.Value = Value;
        }
    }
    [StructLayout(LayoutKind.Explicit)]
    public struct LongByte
    {
        [FieldOffset(000)] public long Value;
        [FieldOffset(000)] public unsafe fixed byte Bytes[8];

        public LongByte(long Value)
        {
            this.Value = Value;
        }
    }
    [StructLayout(LayoutKind.Explicit)]
    public struct FloatByte
    {
        [FieldOffset(000)] public float Value;
        [FieldOffset(000)] public unsafe fixed byte Bytes[4];

        public FloatByte(float Value)
        {
            this.Value = Value;
        }
    }
}
