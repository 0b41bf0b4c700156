/*
 * Turns a polyline of colored points into a thick band of triangles appended to an
 * IAppendList<ColorTriangle>. Polyline cuts the path at segment midpoints, and GetAnchors builds
 * one LineAnchor per corner from the midpoint before it, the corner and the midpoint after it,
 * ordered so every anchor turns the same way. Each LineAnchor derives offset normals, including a
 * joint normal at the corner, and BevelDraw emits its triangles. The half segments at the path
 * ends are plain quads from TriangleFactory.Line.
 */
using System;
using System.Collections.Generic;
using MathFramework;
using ExtensionEngine;

namespace GenGraphicEngine
{
    public static class FancyLines
    {
        /// <summary>
        /// As GetAnchors builds it, PointA and PointC are segment midpoints and PointB is the
        /// corner; NormalA and NormalC are unit edge normals, and NormalB is the longer joint
        /// normal.
        /// </summary>
        public struct LineAnchor
        {
            public VertexColor PointA, PointB, PointC;
            public Vector2 NormalA, NormalB, NormalC;
            public Vector2 TangentA, TangentC;

            public LineAnchor( VertexColor A, VertexColor B, VertexColor C )
            {
                this.PointA = A;
                this.PointB = B;
                this.PointC = C;

                EdgeParams( A.Vertex, B.Vertex, out NormalA, out TangentA );
                EdgeParams( B.Vertex, C.Vertex, out NormalC, out TangentC );

                // Offsets both segments by their normals and intersects them; the joint normal
                // points from B to that crossing, so its length grows as the corner sharpens. The
                // offset ray starts beside B, so parallel segments keep the normal of the first.
                Vector2 NewB1 = B.Vertex + NormalA;
                // Example: A=(0,0), B=(10,0), C=(10,10) give NormalA=(0,1) and NormalC=(-1,0); the
                // offset line x=9 is met at parameter -1, so NewB2=(9,1) and NormalB=(-1,1), with
                // length √2 for this right angle.
                Vector2 NewB2 = NewB1 + TangentA * RayRayInstersection( NewB1, NewB1 + TangentA, C.Vertex + NormalC, C.Vertex + NormalC + TangentC );
                NormalB = NewB2 - B.Vertex;
            }

            /// <summary>
            /// Edges are drawn 1 unit wide and each normal at 20 times its length in Vector4.One,
            /// so a sharp corner shows a visibly longer NormalB.
            /// </summary>
            public void DebugDraw( IAppendList<ColorTriangle> Ret )
            {
                TriangleFactory.Line( PointA, PointB, 1, Ret );
                TriangleFactory.Line( PointB, PointC, 1, Ret );

                TriangleFactory.Line( PointA.Vertex, PointA.Vertex + NormalA * 20, 1, Vector4.One, Ret );
                TriangleFactory.Line( PointB.Vertex, PointB.Vertex + NormalB * 20, 1, Vector4.One, Ret );
                TriangleFactory.Line( PointC.Vertex, PointC.Vertex + NormalC * 20, 1, Vector4.One, Ret );
            }

            /// <summary>
            /// B and E are the joint points on either side, so each side of the band meets in a
            /// single sharp point; the output is the quads A-B-E-F and B-C-D-E.
            /// </summary>
            public void MiterDraw( List<ColorTriangle> Ret, float Width )
            {
                Width *= 0.5f;
                VertexColor A = new VertexColor( PointA.Vertex + NormalA * Width, PointA.Color );
                VertexColor B = new VertexColor( PointB.Vertex + NormalB * Width, PointB.Color );
                VertexColor C = new VertexColor( PointC.Vertex + NormalC * Width, PointC.Color );

                VertexColor D = new VertexColor( PointC.Vertex - NormalC * Width, PointC.Color );
                VertexColor E = new VertexColor( PointB.Vertex - NormalB * Width, PointB.Color );
                VertexColor F = new VertexColor( PointA.Vertex - NormalA * Width, PointA.Color );

                Ret.Add( new ColorTriangle( A, B, E ) );
                Ret.Add( new ColorTriangle( A, E, F ) );

                Ret.Add( new ColorTriangle( B, C, E ) );
                Ret.Add( new ColorTriangle( C, D, E ) );
            }



            /// <summary>
            /// GetAnchors' ordering puts the +normal side on the side the path turns toward, where
            /// B follows the joint normal. The other side gets two points, F along NormalA and E
            /// along NormalC. Triangle B-E-F fills the flat bevel between them, and quads A-B-F-G
            /// and B-C-D-E cover the two edges.
            /// </summary>
            public void BevelDraw( IAppendList<ColorTriangle> Ret, float Width )
            {
                Width *= 0.5f;
                VertexColor A = new VertexColor( PointA.Vertex + NormalA * Width, PointA.Color );
                VertexColor B = new VertexColor( PointB.Vertex + NormalB * Width, PointB.Color );
                VertexColor C = new VertexColor( PointC.Vertex + NormalC * Width, PointC.Color );

                VertexColor D = new VertexColor( PointC.Vertex - NormalC * Width, PointC.Color );
                VertexColor E = new VertexColor( PointB.Vertex - NormalC * Width, PointB.Color );
                VertexColor F = new VertexColor( PointB.Vertex - NormalA * Width, PointB.Color );
                VertexColor G = new VertexColor( PointA.Vertex - NormalA * Width, PointA.Color );

                Ret.Add( new ColorTriangle( A, B, F ) );
                Ret.Add( new ColorTriangle( A, F, G ) );

                Ret.Add( new ColorTriangle( B, E, F ) );
                Ret.Add( new ColorTriangle( B, C, D ) );
                Ret.Add( new ColorTriangle( B, D, E ) );
            }
        }

        /// <summary>
        /// Half the 2D cross of AB and AC; it is positive when C lies on the side of A→B that
        /// EdgeParams' normal points to, e.g. (0,0), (1,0), (1,1) gives 0.5.
        /// </summary>
        public static float TriangleSignedArea( Vector2 A, Vector2 B, Vector2 C )
        {
            var ab = B - A;
            var ac = C - A;

            return 0.5f * Vector2.Cross( ab, ac );
        }

        /// <summary>
        /// Anchors cover corners Polyline[1] to Polyline[L-2], plus Polyline[L-1] when Closed,
        /// giving L-2 or L-1 entries; Polyline[0] never gets one. Polyline only calls this with two
        /// or more points.
        /// </summary>
        public static LineAnchor[ ] GetAnchors( VertexColor[ ] Polyline, bool Closed )
        {
            int L = Polyline.Length;
            VertexColor Midpoint;
            VertexColor PreviousMidpoint = new VertexColor();
            VertexColor Corner;
            VertexColor Next;

            LineAnchor[ ] Output = new LineAnchor[ L - ( Closed ? 1 : 2 ) ];

            for ( int i = 1; i < Polyline.Length; i++ )
            {
                Corner = Polyline[ i - 1 ];
                Next = Polyline[ i ];
                Midpoint = ( Next + Corner ) * 0.5f;

                if ( i > 1 )
                {
                    // Zero or negative area swaps the outer points, so clockwise corners are
                    // stored with the same positive turn as the rest; collinear corners take the
                    // swapped branch.
                    if ( TriangleSignedArea( PreviousMidpoint.Vertex, Corner.Vertex, Midpoint.Vertex ) > 0.0f )
                        Output[ i - 2 ] = new LineAnchor( PreviousMidpoint, Corner, Midpoint );
                    else Output[ i - 2 ] = new LineAnchor( Midpoint, Corner, PreviousMidpoint );
                }
                PreviousMidpoint = Midpoint;
            }

            // The closing corner joins the last segment to the edge back to Polyline[0] and fills
            // the final slot, right after the loop's last anchor at index L-3.
            if ( Closed )
            {
                Corner = Polyline[ L - 1 ];
                Next = Polyline[ 0 ];
                Midpoint = ( Next + Corner ) * 0.5f;
                if ( TriangleSignedArea( PreviousMidpoint.Vertex, Corner.Vertex, Midpoint.Vertex ) > 0.0f )
                    Output[ Output.Length - 1 ] = new LineAnchor( PreviousMidpoint, Corner, Midpoint );
                else Output[ Output.Length - 1 ] = new LineAnchor( Midpoint, Corner, PreviousMidpoint );
            }
            return Output;
        }

        public static void EdgeParams( Vector2 A, Vector2 B, out Vector2 Normal, out Vector2 Tangent )
        {
            Vector2 T = Vector2.Normalize( B - A );	//Tangent
            Tangent = T;
            Normal = new Vector2( -T.Y, T.X );		//Normal
        }

        /// <summary>
        /// Returns the parameter along RayFrom-RayTo where it meets line LineFrom-LineTo, or 0 if they
        /// share an endpoint or are near parallel.
        /// </summary>
        public static float RayRayInstersection( Vector2 RayFrom, Vector2 RayTo, Vector2 LineFrom, Vector2 LineTo )
        {
            if ( RayFrom == LineFrom || RayFrom == LineTo || RayTo == LineFrom || RayTo == LineTo ) return 0;
            float pax = RayFrom.X;
            float pay = RayFrom.Y;
            float pbx = RayTo.X;
            float pby = RayTo.Y;
            float pcx = LineFrom.X;
            float pcy = LineFrom.Y;
            float pdx = LineTo.X;
            float pdy = LineTo.Y;

            float deltab1, deltab2, Delta;
            // Delta is the cross of the two directions. The result is in units of RayTo - RayFrom,
            // so LineAnchor's unit tangent makes it a distance.
            Delta = ( pdy - pcy ) * ( pbx - pax ) - ( pdx - pcx ) * ( pby - pay );
            deltab1 = ( pdx - pcx ) * ( pay - pcy ) - ( pdy - pcy ) * ( pax - pcx );
            deltab2 = ( pbx - pax ) * ( pay - pcy ) - ( pby - pay ) * ( pax - pcx );
            if ( Math.Abs( Delta) < 0.00001f ) return 0;

            deltab1 /= Delta;
            deltab2 /= Delta;
            return deltab1;
        }

        public static void Polyline( Vector2[ ] Points, float Width, Vector4 Color, bool Closed, IAppendList<ColorTriangle> Ret )
        {
            VertexColor[ ] In = new VertexColor[ Points.Length ];
            for ( int i = 0; i < Points.Length; i++ )
            {
                In[ i ] = new VertexColor( Points[ i ], Color );
            }
            Polyline( In, Width, Closed, Ret );
        }

        public static void LineEnd( IAppendList<ColorTriangle> Out, VertexColor A, VertexColor B, float Width )
        {
            TriangleFactory.Line( A, B, Width, Out );
        }

        /// <summary>
        /// Fewer than two points draw nothing. For open P0, P1, P2 this draws one bevelled anchor
        /// around P1 from mid(P0,P1) to mid(P1,P2), plus straight quads P0→mid(P0,P1) and
        /// mid(P1,P2)→P2.
        /// </summary>
        public static void Polyline( VertexColor[ ] Points, float Width, bool Closed, IAppendList<ColorTriangle> Ret )
        {
            if ( Points.Length > 1 )
            {
                var anchors = GetAnchors( Points, Closed );
                for ( int i = 0; i < anchors.Length; i++)
                {
                    anchors[ i ].BevelDraw( Ret, Width );
                }

                LineEnd( Ret, Points[ 0 ], ( Points[ 0 ] + Points[ 1 ] ) * 0.5f, Width );
                if ( Closed )
                {
                    // With no anchor at Points[0], a closed path reaches that point through two
                    // straight half segments, one from each side.
                    LineEnd( Ret, ( Points[ Points.Length - 1 ] + Points[ 0 ] ) * 0.5f, Points[ 0 ], Width );
                }
                else
                {
                    LineEnd( Ret, ( Points[ Points.Length - 1 ] + Points[ Points.Length - 2 ] ) * 0.5f, Points[ Points.Length - 1 ], Width );
                }
            }
        }
    }
}
