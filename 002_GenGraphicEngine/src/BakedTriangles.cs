/*
 * Keeps a reusable list of colored triangles; Draw appends a matrix-transformed copy of each one
 * to the Triangles buffer of the GraphicsInterface passed at construction.
 */
using ExtensionEngine;
using MathFramework;

namespace GenGraphicEngine
{
    public class BakedTriangles
    {
        public IAppendList<ColorTriangle> Triangles { get { return _Triangles; } }
        protected AppendList<ColorTriangle> _Triangles = new AppendList<ColorTriangle>();
        public readonly GraphicsInterface Parent;
        bool _baked;
        public BakedTriangles( GraphicsInterface Parent )
        {
            this.Parent = Parent;
        }

        public bool Baked { get { return _baked; } }

        public virtual void Bake()
        {
            _baked = true;
        }

        public void Draw( Matrix M )
        {
            if( !Baked | Baked )
            {
                foreach( ColorTriangle Triangle in _Triangles.Items )
                {
                    // ColorTriangle is a struct and the foreach variable is read-only, so this
                    // copy is what gets transformed; the stored list keeps its original positions
                    // for the next Draw with another matrix.
                    ColorTriangle TempHolder = Triangle;
                        TempHolder.A.Vertex =Vector2.Transform( TempHolder.A.Vertex, M );
                        TempHolder.B.Vertex =Vector2.Transform( TempHolder.B.Vertex, M );
                        TempHolder.C.Vertex = Vector2.Transform( TempHolder.C.Vertex, M );
                    Parent.Triangles.Add( TempHolder );
                }
            }
        }
    }
}
