/*
 * Builds 2D shapes as colored triangles and appends them to a caller-supplied
 * IAppendList<ColorTriangle>; nothing here clears that list, so several calls accumulate into one
 * batch. Lines become quads through Line and Quad, outlines and strips chain Line calls over
 * consecutive points, and circles, polygons and pies are triangle fans around a center vertex. The
 * few overloads without any color fall back to the static DefaultColor, and overloads taking a
 * Matrix transform points before triangulating. A centered-text extension for GraphicsInterface
 * and a barycentric-coordinate helper complete the set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MathFramework;
using ExtensionEngine;

namespace GenGraphicEngine
{
    public static class TriangleFactory
    {
        #region FromVector2
        /// <summary> The Default For Colors, Black </summary>
        public static Vector4 DefaultColor = new Vector4( 0, 0, 0 ,1);

        /// <summary>
        /// Color-less overloads read DefaultColor at call time, so reassigning that public static
        /// changes the color of later results.
        /// </summary>
        public static VertexColor GetVertex( Vector2 Vertex )
        {
            return new VertexColor( Vertex, TriangleFactory.DefaultColor );
        }

        public static VertexColor GetVertex( Vector2 Vertex, Vector4 Color )
        {
            return new VertexColor( Vertex, Color );
        }

        public static VertexColor GetVertex( float X, float Y )
        {
            return new VertexColor( X, Y, TriangleFactory.DefaultColor );
        }

        public static VertexColor GetVertex( float X, float Y, Vector4 Color )
        {
            return new VertexColor( X, Y, Color );
        }
        #endregion

        #region BasicShapes
        /// <summary>
        /// Uses DefaultColor and a 1-unit line width.
        /// </summary>
        public static void Cross( Vector2 A, float Size, IAppendList<ColorTriangle> Ret )
        {
            Cross( DefaultColor, A, Size, Ret );
        }

        /// <summary>
        /// Two lines of length 2*Size through A, one horizontal and one vertical, each 1 unit wide.
        /// </summary>
        public static void Cross( Vector4 Color, Vector2 A, float Size, IAppendList<ColorTriangle> Ret )
        {
            Line( GetVertex( A.X - Size, A.Y, Color ), GetVertex( A.X + Size, A.Y, Color ), 1f, Ret );
            Line( GetVertex( A.X, A.Y - Size, Color ), GetVertex( A.X, A.Y + Size, Color ), 1f, Ret );
        }

        public static void Cross( Vector4 Color, Vector2 A, float Size, float Width, IAppendList<ColorTriangle> Ret )
        {
            Line( GetVertex( A.X - Size, A.Y, Color ), GetVertex( A.X + Size, A.Y, Color ), Width, Ret );
            Line( GetVertex( A.X, A.Y - Size, Color ), GetVertex( A.X, A.Y + Size, Color ), Width, Ret );
        }

        /// <summary>
        /// Each arm stays Size long along the diagonal: Size 10 gives offsets of 7.071 on both
        /// axes, which puts the endpoint 10 from A.
        /// </summary>
        public static void CrossDiag( Vector4 Color, Vector2 A, float Size, float Width, IAppendList<ColorTriangle> Ret )
        {
            Size *= 0.7071f/*sqrt(2)/2*/; // Rotated Cross, Advance!

            Line( GetVertex( A.X - Size, A.Y - Size, Color ), GetVertex( A.X + Size, A.Y + Size, Color ), Width, Ret );
            Line( GetVertex( A.X + Size, A.Y - Size, Color ), GetVertex( A.X - Size, A.Y + Size, Color ), Width, Ret );
        }

        /// <summary> Cretes A Quad With Colored Vertices A,B,C,D </summary>
        public static void Quad( VertexColor A, VertexColor B, VertexColor C, VertexColor D, IAppendList<ColorTriangle> Ret )
        {
            // Splits along the B-D diagonal into A-B-D and B-C-D, so A, B, C, D must go around the
            // quad in order for the two triangles to tile it.
            Ret.Add( new ColorTriangle( A, B, D ) );
            Ret.Add( new ColorTriangle( B, C, D ) );
        }

        /// <summary> Cretes A Quad With Colored Vertices A,B,C,D </summary>
        public static void Quad( Vector2 A, Vector2 B, Vector2 C, Vector2 D, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            Ret.Add( new ColorTriangle( A, B, D, Color ) );
            Ret.Add( new ColorTriangle( B, C, D, Color ) );
        }

        /// <summary> Draws A Quad With Color Interpolation On It's Vertices</summary>
        public static void Line( VertexColor A, VertexColor B, Vector2 NormalA, Vector2 NormalB, float Width, IAppendList<ColorTriangle> Ret )
        {
            // Each side gets half the width, scaled by each end's normal length. For example,
            // A=(0,0), B=(10,0), normals (0,1) and Width 4 give corners (0,-2), (0,2), (10,2),
            // (10,-2), which reach Quad in that order around the rectangle.
            Width *= 0.5f;
            NormalA *= Width; NormalB *= Width;

            VertexColor VertexC = new VertexColor( A.Vertex + NormalA, A.Color );
            VertexColor VertexD = new VertexColor( B.Vertex + NormalB, B.Color );

            VertexColor VertexA = new VertexColor( A.Vertex - NormalA, A.Color );
            VertexColor VertexB = new VertexColor( B.Vertex - NormalB, B.Color );

            Quad( VertexA, VertexC, VertexD, VertexB, Ret );
        }

        /// <summary>
        /// Uses one normal for both ends, the unit direction A→B rotated a quarter turn, so the
        /// line ends square at A and B.
        /// </summary>
        public static void Line( VertexColor A, VertexColor B, float Width, IAppendList<ColorTriangle> Ret )
        {
            Vector2 CustomNormal = Vector2.Normalize( B.Vertex - A.Vertex );
            CustomNormal = new Vector2( -CustomNormal.Y, CustomNormal.X );

            Line( A, B, CustomNormal, CustomNormal, Width, Ret );
        }

        public static void Line( Vector2 A, Vector2 B, float Width, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            Line( new VertexColor( A, Color ), new VertexColor( B, Color ), Width, Ret );		
        }

        /// <summary> Creates A Rectangle Area With Color Interpolation On It's Vertices </summary>
        public static void Rectangle( Box2 Box, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            Rectangle( Box.LowerBound, Box.UpperBound, Color, Ret );
        }

        /// <summary> Creates A Rectangle Area With Color Interpolation On It's Vertices </summary>
        public static void Rectangle( Vector2 Min, Vector2 Max, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            // Corners go Min, (Max.X, Min.Y), Max, (Min.X, Max.Y), the order around the box that
            // Quad needs.
            Quad(   new VertexColor( Min, Color ), 
                    new VertexColor( Max.X, Min.Y, Color ), 
                    new VertexColor( Max ,Color ), 
                    new VertexColor( Min.X, Max.Y, Color ), 
                    Ret 
                );
        }

        public static void RectangleOutline( Box2 Box, float Width, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            RectangleOutline( Box.LowerBound, Box.UpperBound, Width, Color, Ret );
        }

        /// <summary>
        /// PolygonOutline closes the loop, so all four edges are drawn; each edge is a separate
        /// quad centered on it that ends exactly at the corner points.
        /// </summary>
        public static void RectangleOutline( Vector2 Min, Vector2 Max, float Width, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            PolygonOutline( Ret, Width, Color, Min, new Vector2( Max.X, Min.Y ), Max, new Vector2( Min.X, Max.Y ) );
        }

        public static void RectangleOutline( Vector2 Min, Vector2 Max, float Width, Vector4 Color, Matrix Transform, IAppendList<ColorTriangle> Ret )
        {
            PolygonOutline( Ret, Width, Color, Transform, Min, new Vector2( Max.X, Min.Y ), Max, new Vector2( Min.X, Max.Y ) );
        }

        /// <summary>
        /// Fans from Points[0]: n points give n - 2 triangles (Points[0], Points[i-1], Points[i]),
        /// which cover the polygon only when it is convex. Fewer than three points add nothing.
        /// </summary>
        public static void ConvexPolygon( Vector2[] Points, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            if( Points.Length >= 3 )
            {
                VertexColor Center = new VertexColor( Points[ 0 ], Color );
                for( int i = 2; i < Points.Length; i++ )
                {
                    VertexColor A = new VertexColor( Points[ i - 1 ], Color );
                    VertexColor B = new VertexColor( Points[ i ], Color );
                    Ret.Add( new ColorTriangle( Center, A, B ) );
                }
            }
        }

        public static void ConvexPolygon( Vector2[] Points, Vector4 Color, Matrix Transform, IAppendList<ColorTriangle> Ret )
        {
            if( Points.Length >= 3 )
            {
                // Same fan as above, with each point transformed before it becomes a vertex.
                VertexColor Center = new VertexColor( Vector2.Transform( Points[ 0 ], Transform ), Color );
                for( int i = 2; i < Points.Length; i++ )
                {
                    VertexColor A = new VertexColor( Vector2.Transform( Points[ i - 1 ], Transform ), Color );
                    VertexColor B = new VertexColor( Vector2.Transform( Points[ i ], Transform ), Color );
                    Ret.Add( new ColorTriangle( Center, A, B ) );
                }
            }
        }

        /// <summary> Renders N-Gon (params) With The Given Width </summary>
        public static void PolygonOutline( IAppendList<ColorTriangle> Ret, float Width, Vector4 Color, params Vector2[] points )
        {
            PolygonOutline( Ret, points, Width, Color );
        }

        public static void PolygonOutline( IAppendList<ColorTriangle> Ret, float Width, Vector4 Color, Matrix Transform, params Vector2[] points )
        {
            PolygonOutline( Ret, points, Transform, Width, Color );
        }

        public static void PolygonOutline( IAppendList<ColorTriangle> Ret, IEnumerable<Vector2> Points, float Width, Vector4 Color )
        {
            PolygonOutline( Ret, Points, Matrix.Identity, Width, Color );
        }

        /// <summary>
        /// Draws one segment from each point to the one before it, then a closing segment from the
        /// first point to the last, so n points give n lines and no points give none.
        /// </summary>
        public static void PolygonOutline( IAppendList<ColorTriangle> Ret, IEnumerable<Vector2> Points, Matrix Transform, float Width, Vector4 Color )
        {
            Vector2? First = null;
            Vector2 Previous = Vector2.Zero;
            foreach( Vector2 Point in Points )
            {
                // Points are transformed before the line is built, so Width applies in the
                // transformed space.
                Vector2 P = Vector2.Transform( Point, Transform );
                if( First == null )
                {
                    First = P;
                }
                else
                {
                    Line( P, Previous, Width, Color, Ret );
                }
                Previous = P;
            }
            if( First != null )
            {
                Line( First.Value, Previous, Width, Color, Ret );
            }
        }

        /// <summary>
        /// Like PolygonOutline without the closing segment or a transform: n points give n - 1
        /// lines, and First only marks that a previous point exists.
        /// </summary>
        public static void Linestrip( IEnumerable<Vector2> Points, float Width, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            Vector2? First = null;
            Vector2 Previous = Vector2.Zero;
            foreach( Vector2 Point in Points )
            {
                if( First == null )
                {
                    First = Point;
                }
                else
                {
                    Line( new VertexColor( Point, Color ), new VertexColor( Previous, Color ), Width, Ret );
                }
                Previous = Point;
            }
        }

        public static void Circle( Vector2 Center, float Radius, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            Circle( Center, Radius, Color, Color, Ret );
        }

        public static void Circle( Vector2 Center, float Radius, Vector4 CenterColor, Vector4 OutterColor, IAppendList<ColorTriangle> Ret )
        {
            Circle( Center, Radius, CenterColor, OutterColor, 10f, Ret );
        }

        public static void Circle( Vector2 Center, float Radius, Vector4 CenterColor, Vector4 OutterColor, float sideLen, IAppendList<ColorTriangle> Ret )
        {
            // Side count is the circumference divided by sideLen, truncated, but never below 20:
            // Radius 100 with sideLen 10 gives 62 sides, while Radius 10 gives 20.
            int Sides = Math.Max( ((int)( Radius * 2 * (float)Math.PI / sideLen )), 20 );
            RegularPolygon( Center, Radius, CenterColor, OutterColor, Sides, Ret );		
        }

        public static void RegularPolygonOutline( Vector2 Center, float bigRadius, float smallRadius, int sides, Vector4 Color, IAppendList<ColorTriangle> Ret )
        {
            float step = (float)( 2.0 * Math.PI ) / sides;
            Vector2 S, E, aS = Vector2.Zero, aE;
            aE = Vector2.Zero;
            // Runs sides + 1 times so the final point at angle 2π meets the first. Each step after
            // the first adds two triangles spanning the band between the outer and inner radius.
            for ( int i = 0; i < sides + 1; i++ )
            {
                float Angle = step * i;
                Vector2 N = new Vector2( (float)Math.Cos( Angle ), (float)Math.Sin( Angle ) );

                S = Center + N * bigRadius;
                E = Center + N * smallRadius;
                if ( i > 0 )
                {
                    Ret.Add( new ColorTriangle( new VertexColor( aE, Color ), new VertexColor( aS, Color ), new VertexColor( S, Color ) ) );
                    Ret.Add( new ColorTriangle( new VertexColor( S, Color ), new VertexColor( E, Color ), new VertexColor( aE, Color ) ) );
                }
                aS = S;
                aE = E;
            }
        }

        /// <summary> Draws A RegularPolygon </summary>
        /// <param name="Center"> Center of the polygon </param>
        /// <param name="Radius"> Radius of the polygon </param>
        public static void RegularPolygon( Vector2 Center, float Radius, Vector4 Color, int sides, IAppendList<ColorTriangle> Ret )
        {
            RegularPolygon( Center, Radius, Color, Color, sides, Ret );
        }

        /// <summary> Draws A RegularPolygon </summary>
        /// <param name="Center"> Center of the polygon </param>
        /// <param name="Radius"> Radius of the polygon </param>
        public static void RegularPolygon( Vector2 Center, float Radius, Vector4 CenterColor, Vector4 OutterColor, int sides, IAppendList<ColorTriangle> Ret )
        {
            // Fan from the center: the center vertex takes CenterColor and the rim vertices take
            // OutterColor, so the color blends from the middle to the edge. Angle 0 lies along +X,
            // and sides + 1 rim points close the loop, giving sides triangles.
            double step = ( 2.0 * Math.PI ) / sides;
            Vector2 p, ap = Vector2.Zero;
            VertexColor c = new VertexColor( Center, CenterColor );
            for ( int i = 0; i < sides + 1; i++ )
            {
                double angle = i * step;
                p = ( new Vector2( (float)Math.Cos( angle ), (float)Math.Sin( angle ) ) * Radius ) + Center;
                if ( i > 0 )
                {
                    Ret.Add( new ColorTriangle( c, new VertexColor( ap, OutterColor ), new VertexColor( p, OutterColor ) ) );
                }
                ap = p;
            }
        }

        /// <summary> Draws A Pie, With The Given </summary>
        public static void Pie( Vector2 Center, float Radius, float startAngle, float endAngle, Vector4 CenterColor, Vector4 OutterColor, IAppendList<ColorTriangle> Ret )
        {
            // The default side count is the arc length divided by 10, truncated. Angles are
            // radians, as passed to Math.Cos and Math.Sin, so a half circle (π) of radius 100
            // gives 31 sides.
            Pie( Center, Radius, startAngle, endAngle, CenterColor, OutterColor, (int)( ( endAngle - startAngle ) * Radius / 10 ), Ret );
        }

        /// <summary> Draws A Pie, With The Given </summary>
        public static void Pie( Vector2 Center, float Radius, float startAngle, float endAngle, Vector4 CenterColor, Vector4 OutterColor, int sides, IAppendList<ColorTriangle> Ret )
        {
            // Splits the span from startAngle to endAngle into equal steps; sides + 1 rim points
            // give sides triangles fanned from the center.
            double step = ( endAngle - startAngle ) / sides;
            Vector2 P, AP = Vector2.Zero;
            VertexColor CenterVertex = new VertexColor( Center, CenterColor );
            for ( int i = 0; i < sides + 1; i++ )
            {
                double Angle = startAngle + i * step;
                P = ( new Vector2( (float)Math.Cos( Angle ), (float)Math.Sin( Angle ) ) * Radius ) + Center;
                if ( i > 0 ) Ret.Add( new ColorTriangle( CenterVertex, new VertexColor( AP, OutterColor ), new VertexColor( P, OutterColor ) ) );
                AP = P;
            }
        }
        #endregion

        #region ExtensionsAndAids
        /// <summary>
        /// Extension method that subtracts half the measured size so Pos becomes the text's center:
        /// text measuring (40, 12) placed at (100, 50) is drawn from (80, 44).
        /// </summary>
        public static void DrawStringCentered( this GraphicsInterface G, string Text, FontInfo Font, Vector2 Pos, Vector4 Color )
        {
            Vector2 TextSize = G.MeasureString( Text, Font );
            G.DrawString( Text, Font, Pos - TextSize * 0.5f, Color );
        }

        /// <summary> Returns The Barycentric Coords In The Form (U,V) </summary>
        public static Vector2 BarycentricCoords( Vector2 A, Vector2 B, Vector2 C, Vector2 Point )
    {
        // Writes Point - A as u*(C - A) + v*(B - A) and solves the 2x2 dot-product system; the
        // point is inside when u ≥ 0, v ≥ 0 and u + v ≤ 1. For A=(0,0), B=(2,0), C=(0,2) and
        // Point=(0.5,0.5) it gives (0.25, 0.25).
        Vector2 v0 = C - A;
        Vector2 v1 = B - A;
        Vector2 v2 = Point - A;

        float dot00 = Vector2.Dot( v0, v0 );
        float dot01 = Vector2.Dot( v0, v1 );
        float dot02 = Vector2.Dot( v0, v2 );
        float dot11 = Vector2.Dot( v1, v1 );
        float dot12 = Vector2.Dot( v1, v2 );

        // Collinear A, B, C make this denominator zero, so the float division yields infinity or
        // NaN rather than throwing.
        float invDenom = 1 / (dot00 * dot11 - dot01 * dot01);
        float u = (dot11 * dot02 - dot01 * dot12) * invDenom;
        float v = (dot00 * dot12 - dot01 * dot02) * invDenom;

        return new Vector2(u, v);
    }
        #endregion
    }
}
