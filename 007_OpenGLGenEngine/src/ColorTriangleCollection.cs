using System;
using MathFramework;

using GenGraphicEngine;
using ExtensionEngine;

namespace OpenGLGenEngine
{
    public unsafe struct ColorTriangleCollection : IAppendList<ColorTriangle>
    {
        /// <summary>
        /// A pointer to the buffer
        /// </summary>
        public ColorTriangle* OriginalPointer;

        /// <summary>
        /// The current write position in the buffer
        /// </summary>
        private ColorTriangle* WritePointer;

        /// <summary>
        /// The end of the buffer, used to prevent overflowing
        /// </summary>
        private ColorTriangle* maxPointer;

        public bool OverflowFlag;

        public unsafe ColorTriangleCollection(IntPtr OriginalPointer, int sizeInBytes)
            : this((ColorTriangle*)OriginalPointer, sizeInBytes)
        {
        }

        /// <summary>
        /// Sets the buffer to write to, and makes a new one.
        /// Also specifies the size to prevent overflowing
        /// </summary>
        /// <param name="OriginalPointer"></param>
        /// <param name="sizeInBytes"></param>
        public unsafe ColorTriangleCollection(ColorTriangle* OriginalPointer, int sizeInBytes)
        {
            this.OriginalPointer = OriginalPointer;
            this.WritePointer = OriginalPointer;
            // maxPointer points at the first triangle past the whole-triangle capacity; trailing
            // bytes that cannot hold a whole triangle are ignored.
            this.maxPointer = OriginalPointer + (sizeInBytes / sizeof(ColorTriangle));
            this.OverflowFlag = false;
        }

        /// <summary>
        /// Appends the value to the buffer
        /// </summary>
        /// <param name="value"></param>
        public unsafe void Add(ColorTriangle value)
        {
            // Once the flag is set, every later Add is ignored.
            if (!this.OverflowFlag)
            {
                *this.WritePointer = value;
                this.WritePointer++;

                //Checks for overflowing and sets overflow flag once the buffer is full
                if (WritePointer >= maxPointer)
                {
                    OverflowFlag = true;
                }
            }
        }
    }
}
