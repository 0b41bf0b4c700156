/*
 * Fixed-size 128-byte packet made of one command byte, a four-byte Tail and a 123-byte payload.
 * Tail is one cursor shared by writes and reads. Each Write appends at Tail and advances it, and
 * each Read takes bytes from Tail and advances it, so a received chunk must have Tail set to 0
 * before its fields are read back in the order they were written. GetArray serializes the three
 * parts into a byte array, and the byte-array constructor parses them back, carrying Tail along.
 * Numbers are copied in the machine's native byte order.
 */
using System;
using System.Runtime.CompilerServices;
using System.Text;

namespace UDP.Data
{
    public struct DataChunk
    {

        public const int DataChunkSize = 128;

        public DataCommand Command;
        public int Tail;
        /// <summary>
        /// Payload size is DataChunkSize minus the command byte and the four Tail bytes: 128 - 5 =
        /// 123.
        /// </summary>
        public unsafe fixed byte Data [DataChunkSize-5];

        public DataChunk(DataCommand Command)
        {
            this.Command = Command;
            this.Tail = 0;
        }

        public unsafe DataChunk(byte[] Data)
        {
            this.Command = (DataCommand) Data[0];
            // Bytes 1 to 4 hold the sender's Tail, decoded by BitConverter in the machine's byte
            // order; the receive path in NetManager resets it to 0 before any read.
            this.Tail = BitConverter.ToInt32(Data,1);
            fixed (byte* DataPtr = this.Data)
            {
                var DataPtrC = DataPtr;
                // Copies input bytes from index 5 onward, stopping at the end of the input or at
                // byte 128, so at most 123 bytes reach the payload.
                for (var I = sizeof (int) + sizeof (DataCommand); I < Data.Length && I < DataChunk.DataChunkSize; I++)
                {
                    *DataPtrC = Data[I];
                    DataPtrC++;
                }
            }
        }

        public unsafe void GetArray(byte[] Ret)
        {
            // Tail is written into the header, so a value beyond the 123-byte payload is refused
            // before anything is copied.
            if (Tail > (DataChunk.DataChunkSize-(sizeof(int)+sizeof(DataCommand)))) throw new ApplicationException("Tail overflow");
            Ret[0] = (byte) this.Command;
            Array.Copy(BitConverter.GetBytes(this.Tail), 0, Ret, 1, sizeof(int));
            fixed (byte* DataPtr = this.Data)
            {
                // Copies Ret.Length - 5 payload bytes after the header; with a DataChunkSize array
                // that is exactly 123.
                for(var I = 0; I < Ret.Length-(sizeof(int) + sizeof(DataCommand)); I++)
                {
                    Ret[I + (sizeof (int) + sizeof(DataCommand))] = DataPtr[I];
                }
            }
        }

        private void CheckBounds(int Size)
        {
            // Allows Size more bytes only if Tail + Size stays within 123. For example, Tail 120
            // with a 4-byte int fails because 120 > 123 - 4 = 119, while Tail 119 passes and ends
            // exactly at 123.
            if (Tail < 0 || Size < 0 || Tail > (DataChunkSize - 5) - Size) throw new IndexOutOfRangeException("Data chunk bounds exceeded");
        }

        public void Write(bool value)
        {
            Write((byte) (value ? 1 : 0));
        }

        public unsafe void Write(long Value)
        {
            CheckBounds(sizeof(long));
            fixed (byte* DataPtr = this.Data)
            {
                *((long*)(DataPtr + Tail)) = Value;
            }
            this.Tail += sizeof(long);
        }

        public unsafe void Write(float Value)
        {
            CheckBounds(sizeof(float));
            fixed (byte* DataPtr = this.Data)
            {
                *((float*)(DataPtr + Tail)) = Value;
            }
            this.Tail += sizeof(float);
        }

        public unsafe void Write(int Value)
        {
            CheckBounds(sizeof(int));
            fixed (byte* DataPtr = this.Data)
            {
                *((int*)(DataPtr + Tail)) = Value;
            }
            this.Tail += sizeof(int);
        }

        public unsafe void Write(byte Value)
        {
            CheckBounds(sizeof(byte));
            fixed (byte* DataPtr = this.Data)
            {
                DataPtr[Tail] = Value;
            }
            this.Tail++;
        }

        public unsafe void Write(string Value)
        {
            // Length is stored in a single prefix byte, hence the 255 cap; the bounds check covers
            // the prefix plus every character before anything is written.
            if(Value.Length > 255) throw new ArgumentException("Only 255 len strings");
            CheckBounds(1 + Value.Length);
            this.Write((byte) Value.Length);
            fixed (byte* DataPtr = this.Data)
            {
                foreach (var C in Value)
                {
                    // Each char is cut to its low byte, so only characters up to code 255 survive
                    // the round trip through ReadString.
                    DataPtr[Tail] = (byte)C;
                    Tail++;
                }
            }
        }

        public bool ReadBool()
        {
            return ReadByte() != 0;
        }

        public string ReadString()
        {
            // Reads the length prefix, then that many bytes, each turned back into a char; a
            // length that runs past the payload throws IndexOutOfRangeException from ReadByte's
            // bounds check.
            var len = ReadByte();
            var C = new char[len];
            for (var K = 0; K < len; K++)
            {
                C[K] = (char) ReadByte();
            }
            return new string(C);
        }

        public unsafe long ReadLong()
        {
            CheckBounds(sizeof(long));
            long Ret;
            fixed (byte* DataPtr = this.Data)
            {
                Ret = *((long*)(DataPtr + Tail));
            }
            this.Tail += sizeof(long);
            return Ret;
        }

        public unsafe int ReadInt()
        {
            CheckBounds(sizeof(int));
            int Ret;
            fixed (byte* DataPtr = this.Data)
            {
                Ret = *((int*)(DataPtr + Tail));
            
            }
            this.Tail += sizeof(int);
            return Ret;
        }

        public unsafe float ReadFloat()
        {
            CheckBounds(sizeof(float));
            float Ret;
            fixed (byte* DataPtr = this.Data)
            {
                Ret = *((float*)(DataPtr + this.Tail));
            }
            this.Tail += sizeof(float);
            return Ret;
        }

        public unsafe byte ReadByte()
        {
            CheckBounds(sizeof(byte));
            byte Ret;
            fixed (byte* DataPtr = this.Data)
            {
                Ret = DataPtr[Tail];
            }
            this.Tail++;
            return Ret;
        }
    }
}
