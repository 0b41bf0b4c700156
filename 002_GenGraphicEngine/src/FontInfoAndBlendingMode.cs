/*
 * Defines a font key made of a name plus a size, and the three blending modes a GraphicsState can
 * carry.
 */
using BufferType = System.Collections.Generic.IList<GenGraphicEngine.ColorTriangle>;
using System.Drawing;
using System.Collections.Generic;

using MathFramework;

// Monitor' s Defs
using BufferStack = System.Collections.Generic.Stack<System.Collections.Generic.IList<GenGraphicEngine.ColorTriangle>>;
using MonitorThread = System.Threading.Thread;
using ControlThread = System.Threading.Thread;
using System.Drawing.Text;
using ExtensionEngine;

namespace GenGraphicEngine
{	
    public struct FontInfo
    {
        public string Name;
        public float Size;

        public FontInfo( string Name, float Size )
        {
            this.Name = Name;
            this.Size = Size;
        }
        /// <summary>
        /// XORs the name and size hashes, so Name must not be null when the value is hashed.
        /// </summary>
        public override int GetHashCode()
        {
            return Name.GetHashCode() ^ Size.GetHashCode();
        }
    }

    public enum BlendingMode
    {
        Opaque,
        AlphaBlending,
        Additive,
    }
}
