/*
 * Bundles the render settings of texturing, current texture and blending mode. It compares them
 * field by field and streams them through the ExtensionEngine named-property helpers, which
 * receive the three Streamable properties.
 */
using System;
using System.IO;
using ExtensionEngine;

namespace GenGraphicEngine
{
    public class GraphicsState : IEquatable<GraphicsState>, IStreamable
    {
        /// <summary>
        /// The two constructors without a texture leave texturing off and CurrentTexture at its
        /// default; only the texture constructor enables texturing. The parameterless default mode
        /// is AlphaBlending.
        /// </summary>
        public GraphicsState()
        {
            EnableTexture = false;
            BlendingMode = BlendingMode.AlphaBlending;
        }

        public GraphicsState( BlendingMode BlendingMode )
        {
            EnableTexture = false;
            this.BlendingMode = BlendingMode;
        }

        public GraphicsState( BlendingMode BlendingMode, Texture2D CurrentTexture )
        {
            EnableTexture = true;
            this.CurrentTexture = CurrentTexture;
            this.BlendingMode = BlendingMode;
        }

        [Streamable]
        public bool EnableTexture { get; set; }

        [Streamable]
        public Texture2D CurrentTexture { get; set; }

        [Streamable]
        public BlendingMode BlendingMode { get; set; }

        public bool Equals( GraphicsState other )
        {
            // A null argument gives false, and the texture is compared with ==.
            return ( other != null &&
                     EnableTexture == other.EnableTexture &&
                     CurrentTexture == other.CurrentTexture &&
                     BlendingMode == other.BlendingMode );
        }

        public void Load( Stream S )
        {
            S.ReadNamedProperties( this );
        }

        public void Save( Stream S )
        {
            S.WriteNamedProperties( this );
        }
    }
}
