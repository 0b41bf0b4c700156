/*
 * Pairs a 2D position with a Vector4 color. Addition and scaling act on position and color
 * together, so (P + Q) * 0.5 gives both the midpoint and the averaged color, which is how
 * FancyLines builds its midpoints.
 */
using System;
using MathFramework;

namespace GenGraphicEngine
{
    [Serializable]
    public struct VertexColor
    {
        public Vector2 Vertex;
        public Vector4 Color;

        public VertexColor( Vector2 Vertex, Vector4 Color )
        {
            this.Vertex = Vertex;
            this.Color = Color;
        }

        public VertexColor( float X, float Y, Vector4 Color )
        {
            this.Vertex.X = X;
            this.Vertex.Y = Y;
            this.Color = Color;
        }

        public static VertexColor operator +( VertexColor A, VertexColor B )
        {
            return new VertexColor( A.Vertex + B.Vertex, A.Color + B.Color );
        }

        public static VertexColor operator *( VertexColor A, float B )
        {
            return new VertexColor( A.Vertex * B, A.Color * B );
        }
        
        /// <summary>
        /// Only the position goes through the matrix; the color is kept as it is.
        /// </summary>
        public static VertexColor TransformPosition( VertexColor Input, Matrix M )
        {
            return new VertexColor( Vector2.Transform( Input.Vertex, M ), Input.Color );
        }
    }
}
