using System;
using MathFramework;

namespace GenGraphicEngine
{
    /// <summary>
    /// Three colored vertices; winding is kept in the order given and no shape is checked.
    /// </summary>
    [Serializable]
    public struct ColorTriangle
    {
        // The Triangle Data
        public VertexColor A, B, C;

        /// <summary> Instantiates a Triangle </summary>
        public ColorTriangle( VertexColor A, VertexColor B, VertexColor C )
        {
            this.A = A;
            this.B = B;
            this.C = C;
        }

        /// <summary> Instantiates a Triangle </summary>
        public ColorTriangle( Vector2 A, Vector2 B, Vector2 C, Vector4 Color )
        {
            this.A = new VertexColor( A, Color );
            this.B = new VertexColor( B, Color );
            this.C = new VertexColor( C, Color );
        }

        /// <summary> Instantiates a Triangle </summary>
        public ColorTriangle( Triangle T, Vector4 Color )
        {
            this.A = new VertexColor( T.A, Color );
            this.B = new VertexColor( T.B, Color );
            this.C = new VertexColor( T.C, Color );
        }

        /// <summary> Transforms The Given Triangle With The Given Matrix </summary>
        public static ColorTriangle TransformPosition( ColorTriangle T, Matrix M )
        {
            ColorTriangle NewTriangle;
            NewTriangle.A = VertexColor.TransformPosition( T.A, M );
            NewTriangle.B = VertexColor.TransformPosition( T.B, M );
            NewTriangle.C = VertexColor.TransformPosition( T.C, M );
            return NewTriangle;
        }
    }
}
