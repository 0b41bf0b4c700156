using System;
using System.Collections.Generic;
using MathFramework;
using GenGraphicEngine;
using OpenTK.Graphics.OpenGL;
using ExtensionEngine;

namespace OpenGLGenEngine {

    /// <summary>
    /// A set of ColorTriangles in a format optimized for use with OpenTK's drawing, and can be passed to the graphics device to draw it.
    /// </summary>
    public class VertexArrayBatch : IAppendList<ColorTriangle>
    {
        #region Static
        /// <summary>
        /// 24 bytes per vertex: 2 floats of position followed by 4 floats of color.
        /// </summary>
        private const int vertexSize = 24;
        #endregion
        #region Data

        public TriangleBuffer data;
        private unsafe ColorTriangle* WritePointer;
        private unsafe ColorTriangle* maxPointer;

        public int Count;

        /// <summary>
        /// resets the write position to the beginning
        /// </summary>
        public unsafe void Clear ()
        {
            // Resets the write position only. Old triangles are left in memory and are overwritten
            // by later Add calls.
            this.WritePointer = data.data;
            Count = 0;
        }

        public unsafe void Add ( ColorTriangle value )
        {
            // Count is increased even when the buffer is full, so callers can see how many
            // triangles were requested compared with how many were stored.
            Count++;
            if ( WritePointer < maxPointer ) {
                *WritePointer = value;
                WritePointer++;
            }
        }

        public int SizeInBytes
        {
            get
            {
                return data.Size;
            }
        }

        public int MaxTriangleCount
        {
            get
            {
                // Three vertices per triangle, so 72 bytes each. For example, 256 triangles take
                // 18432 bytes.
                return SizeInBytes / (vertexSize * 3);
            }
        }

        public unsafe void Resize(int maxTriangleCount)
        {
            // The old memory is freed and the contents are lost; the write position and count are
            // reset below.
            data.Resize(maxTriangleCount * 3 * vertexSize);
            this.WritePointer = data.data;
            Count = 0;
            this.maxPointer = data.data + MaxTriangleCount;

        }

        #endregion
        /// <summary>
        /// Creates a new VertexArrayBatch with the given capacity of triangles and allocates the memory for it
        /// </summary>
        /// <param name="TriangleCount"></param>
        public unsafe VertexArrayBatch ( int TriangleCount )
        {
            int Size = TriangleCount * 3 * vertexSize;
            this.data = new TriangleBuffer (Size);
            this.WritePointer = data.data;
            this.maxPointer = data.data + MaxTriangleCount;
        }

        ~VertexArrayBatch ()
        {
            data.Free ();
        }

        /// <summary>
        /// Specifies an array of triangles to be drawn if DrawArrays is called
        /// </summary>
        /// <param name="Triangles"></param>

        public unsafe void Write ( IEnumerable<ColorTriangle> Triangles )
        {
            ColorTriangle* ptr = this.data.data;
            foreach ( ColorTriangle T in Triangles ) {
                *( ptr ) = T;
                ptr++;
                if ( ptr >= maxPointer ) {
                    break;
                }
            }
        }

        /// <summary>
        /// Sends the array of triangles to the graphics device
        /// </summary>
        /// <param name="triangleCount"></param>
        public unsafe void Draw ( int triangleCount )
        {
            // Clamps to the capacity, because Count may exceed what was actually stored.
            triangleCount = Math.Min ( triangleCount, data.Size / ( 3 * vertexSize ) );

            GL.EnableClientState ( ArrayCap.VertexArray );
            GL.EnableClientState ( ArrayCap.ColorArray );
            // Stride 24 with positions at offset 0 and colors at byte offset 8; this assumes
            // ColorTriangle is laid out as position then color for each vertex.
            GL.VertexPointer ( 2, VertexPointerType.Float, vertexSize, new IntPtr(data.data) );
            IntPtr Ptr = new IntPtr ( (byte*)data.data + 8 );
            GL.ColorPointer ( 4, ColorPointerType.Float, vertexSize, Ptr );
            GL.DrawArrays ( OpenTK.Graphics.OpenGL.BeginMode.Triangles, 0, triangleCount * 3 );
            GL.DisableClientState ( ArrayCap.ColorArray );
            GL.DisableClientState ( ArrayCap.VertexArray );
        }

        public struct TriangleBuffer
        {
            public unsafe ColorTriangle* data;
            public int Size;

            public unsafe TriangleBuffer(int Size)
            {
                this.Size = Size;
                // The allocation is 64 bytes larger than requested, which gives slack past the
                // last whole triangle. Unmanaged memory is never released by the GC; it needs
                // Free.
                this.data = (ColorTriangle*)System.Runtime.InteropServices.Marshal.AllocHGlobal(Size + 64);
            }

            public unsafe void Resize(int Size)
            {
                this.Free();
                this.Size = Size;
                this.data = (ColorTriangle*)System.Runtime.InteropServices.Marshal.AllocHGlobal(Size + 64);
            }

            public unsafe void Free()
            {
                // Free can be called repeatedly because data is set to null afterwards.
                if (this.data != null)
                {
                    System.Runtime.InteropServices.Marshal.FreeHGlobal((IntPtr)this.data);
                }
                this.data = null;
            }
        }

    }
}
