/*
 * Describes a 2D texture by its width, height and texture index. Two textures are equal when all
 * three values match. Persistence goes through stream extension methods that get the whole
 * instance, and each of the three properties carries the Streamable attribute.
 */
using System;
using System.IO;
using ExtensionEngine;
using System.Runtime.InteropServices;

namespace GenGraphicEngine
{
    [Guid("0c03abb6-39a9-4364-9b59-db0c905e3f83")]
    public class Texture2D : IEquatable<Texture2D>,
        IStreamable {
        public Texture2D() {
            
        }

        /// <summary>
        /// Values are stored as given with no range check, so zero or negative sizes are kept.
        /// </summary>
        public Texture2D(int Width, int Height, int textureIndex) {
            this.Width = Width;
            this.Height = Height;
            TextureIndex = textureIndex;
        
        }

        [Streamable]
        public int Width {
            get;
            set;
        
        }
        [Streamable]
        public int Height {
            get;
            set;
        
        }
        [Streamable]
        public int TextureIndex {
            get;
            set;
        }

        #region IEquatable implementation
        /// <summary>
        /// Compares values, not references: two separate instances with the same width, height and
        /// index are equal, and null is never equal.
        /// </summary>
        public bool Equals(Texture2D other) {
            if (Object.ReferenceEquals(other, null))
                return false;

            return Width == other.Width
                    &&
                   Height == other.Height
                   && TextureIndex == other.TextureIndex;
        }

        public static bool operator ==(Texture2D A, Texture2D B) {
            // Null cases are settled first so a null left operand never reaches A.Equals; two
            // nulls are equal.
            if (Object.ReferenceEquals(A, null) && Object.ReferenceEquals(B, null))
                return true;
            else if (Object.ReferenceEquals(A, null) && !Object.ReferenceEquals(B, null))
                return false;
            else if (!Object.ReferenceEquals(A, null) && Object.ReferenceEquals(B, null))
                return false;
            return A.Equals(B);
        }
        public static bool operator !=(Texture2D A, Texture2D B) {
            // Built on == so both operators treat null the same way.
            return !(A == B);
        }

        #endregion

        #region IStreamable implementation

        public void Load(Stream S)
        {
            // Fills this existing instance in place rather than returning a new one.
            S.ReadNamedProperties(this);
        }

        public void Save(Stream S)
        {
            S.WriteNamedProperties(this);
        }
        #endregion
    }
}
