using System;
using OpenTK;
using OpenTK.Graphics.OpenGL;
using MathFramework;
using GenGraphicEngine;

namespace OpenGLGenEngine
{
    /// <summary>
    /// Wrapper around an OpenGL vertex buffer capable of writing ColorTriangles and drawing them
    /// </summary>
    public   class VertexBufferObject
    {
        #region Static
        /// <summary>
        /// Six floats of 4 bytes each: a 2D position and an RGBA color.
        /// </summary>
        private const int vertexSize = 6 * 4;
        #endregion

        #region Data

        private int _sizeInBytes;

        public int SizeInBytes {
            get {
                return this._sizeInBytes;
            }
        }

        #endregion
        #region Info
        public bool BusyFlag = false;
        #endregion

        BufferUsageHint UsageHint;

        /// <summary>
        /// The OpenGL Index of the vertex buffer
        /// </summary>
        private int vertexIndex;

        /// <summary>
        /// Creates a new VertexBuffer capable of drawing the maximum number of primitives specified
        /// </summary>
        /// <param name="UsageHint"></param>
        /// <param name="maxPrimitiveCount"></param>
        public VertexBufferObject ( BufferUsageHint UsageHint, int maxPrimitiveCount )
        {
            this._sizeInBytes = vertexSize * maxPrimitiveCount * 3;
            this.UsageHint = UsageHint;

            GL.GenBuffers ( 1, out vertexIndex );
            GL.BindBuffer ( BufferTarget.ArrayBuffer, vertexIndex );
            GL.BufferData ( BufferTarget.ArrayBuffer, (IntPtr)(this.SizeInBytes + 3 * vertexIndex), IntPtr.Zero, this.UsageHint );
        }

        /// <summary>
        /// Returns the mapped pointer to the vertex buffer
        /// </summary>
        /// <returns></returns>
        unsafe public OpenGLGenEngine.ColorTriangleCollection Map ()
        {
            GL.BindBuffer ( BufferTarget.ArrayBuffer, vertexIndex );
            // Reallocating before mapping lets GL drop the old contents instead of waiting for
            // pending draws that use them.
            GL.BufferData ( BufferTarget.ArrayBuffer, (IntPtr)this.SizeInBytes, IntPtr.Zero, this.UsageHint );

            IntPtr Start = GL.MapBuffer ( BufferTarget.ArrayBuffer, BufferAccess.WriteOnly );

            return new ColorTriangleCollection ( Start, SizeInBytes );
        }

        public void Unmap ()
        {
            GL.UnmapBuffer ( BufferTarget.ArrayBuffer );
        }

        public unsafe int Write ( GenGraphicEngine.ColorTriangle* Triangles, int count )
        {

            ColorTriangleCollection VC = this.Map ();

            int Written = 0;
            for ( int i = 0; i < count; i++ ) {
                VC.Add ( Triangles[i] );
                Written++;
                // The triangle that set the flag filled the buffer and is counted; later ones
                // would not fit.
                if ( VC.OverflowFlag ) {
                    break;
                }
            }

            this.Unmap ();

            return Written;
        }

        public void Draw ( int primitiveCount )
        {
            // Clamps to the buffer's capacity in triangles.
            primitiveCount = Math.Min ( primitiveCount, SizeInBytes / ( 3 * vertexSize ) );

            GL.BindBuffer ( BufferTarget.ArrayBuffer, vertexIndex );
            GL.EnableClientState ( ArrayCap.VertexArray );
            GL.EnableClientState ( ArrayCap.ColorArray );
            // With a buffer bound, the pointer arguments are byte offsets into it rather than
            // memory addresses.
            GL.VertexPointer ( 2, VertexPointerType.Float, vertexSize, 0 );
            GL.ColorPointer ( 4, ColorPointerType.Float, vertexSize, (IntPtr)8 );
            GL.DrawArrays ( BeginMode.Triangles, 0, primitiveCount * 3 );
            GL.DisableClientState ( ArrayCap.ColorArray );
            GL.DisableClientState ( ArrayCap.VertexArray );
        }
    }
}
