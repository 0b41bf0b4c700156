using System.Collections.Generic;
using OpenTK.Graphics.OpenGL;

namespace OpenGLGenEngine
{
    /// <summary>
    /// Contains a group of VertexBufferObjects that can be used to draw triangles
    /// </summary>
    public class VertexBufferPool
    {
        private VertexBufferObject NewBuffer()
        {
            // Every pooled buffer holds 200 triangles and is hinted for streaming, so it is
            // refilled each use.
            return new VertexBufferObject(BufferUsageHint.StreamDraw, 200);
        }

        public List<VertexBufferObject> Buffers = new List<VertexBufferObject>();

        public VertexBufferPool()
        {
            this.Buffers.Add(this.NewBuffer());
            this.Buffers.Add(this.NewBuffer());
            this.Buffers.Add(this.NewBuffer());
        }

        /// <summary>
        /// Releases all the buffers
        /// </summary>
        public void FreeAllBuffers()
        {
            foreach (VertexBufferObject B in this.Buffers)
            {
                B.BusyFlag = false;
            }
        }

        /// <summary>
        /// Returns a free VertexBuffer and sets its busy flag
        /// </summary>
        /// <returns></returns>
        public VertexBufferObject GetBuffer()
        {
            foreach (VertexBufferObject B in this.Buffers)
            {
                if (!B.BusyFlag)
                {
                    B.BusyFlag = true;
                    return B;
                }
            }
            // Returns null when all buffers are busy, so callers must check for it.
            return null;
        }
    }
}
