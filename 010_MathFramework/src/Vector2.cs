using System;

namespace MathFramework
{
    /// <summary> A 2D point or direction; exactly two floats, as the vertex buffers lay them out. </summary>
    [Serializable]
    public struct Vector2
    {
        public float X;
        public float Y;

        public Vector2( float X, float Y )
        {
            this.X = X;
            this.Y = Y;
        }

        public static Vector2 Zero { get { return new Vector2( 0, 0 ); } }
        public static Vector2 One { get { return new Vector2( 1, 1 ); } }
        public static Vector2 UnitX { get { return new Vector2( 1, 0 ); } }
        public static Vector2 UnitY { get { return new Vector2( 0, 1 ); } }

        public float Length() { return (float)Math.Sqrt( X * X + Y * Y ); }
        public float LengthSquared() { return X * X + Y * Y; }

        /// <summary> Makes this vector unit length; a zero vector gives NaN. </summary>
        public void Normalize() { this = this / Length(); }
        public static Vector2 Normalize( Vector2 V ) { return V / V.Length(); }

        public static float Dot( Vector2 A, Vector2 B ) { return A.X * B.X + A.Y * B.Y; }
        /// <summary> Z of the 3D cross product: positive when B turns counter-clockwise from A. </summary>
        public static float Cross( Vector2 A, Vector2 B ) { return A.X * B.Y - A.Y * B.X; }
        public static Vector2 Lerp( Vector2 A, Vector2 B, float T ) { return A + ( B - A ) * T; }
        public static Vector2 Min( Vector2 A, Vector2 B ) { return new Vector2( Math.Min( A.X, B.X ), Math.Min( A.Y, B.Y ) ); }
        public static Vector2 Max( Vector2 A, Vector2 B ) { return new Vector2( Math.Max( A.X, B.X ), Math.Max( A.Y, B.Y ) ); }
        public static Vector2 Clamp( Vector2 V, Vector2 Min, Vector2 Max ) { return Vector2.Max( Min, Vector2.Min( V, Max ) ); }
        /// <summary> Mirrors V on the line with unit normal N. </summary>
        public static Vector2 Reflect( Vector2 V, Vector2 N ) { return V - N * ( 2 * Dot( V, N ) ); }
        /// <summary> Row vector times matrix: (X, Y, 0, 1) * M. </summary>
        public static Vector2 Transform( Vector2 P, Matrix M )
        {
            return new Vector2( P.X * M.M11 + P.Y * M.M21 + M.M41, P.X * M.M12 + P.Y * M.M22 + M.M42 );
        }

        public static Vector2 operator +( Vector2 A, Vector2 B ) { return new Vector2( A.X + B.X, A.Y + B.Y ); }
        public static Vector2 operator -( Vector2 A, Vector2 B ) { return new Vector2( A.X - B.X, A.Y - B.Y ); }
        public static Vector2 operator -( Vector2 A ) { return new Vector2( -A.X, -A.Y ); }
        public static Vector2 operator *( Vector2 A, Vector2 B ) { return new Vector2( A.X * B.X, A.Y * B.Y ); }
        public static Vector2 operator *( Vector2 A, float S ) { return new Vector2( A.X * S, A.Y * S ); }
        public static Vector2 operator *( float S, Vector2 A ) { return new Vector2( A.X * S, A.Y * S ); }
        public static Vector2 operator /( Vector2 A, Vector2 B ) { return new Vector2( A.X / B.X, A.Y / B.Y ); }
        public static Vector2 operator /( Vector2 A, float S ) { return new Vector2( A.X / S, A.Y / S ); }
        public static bool operator ==( Vector2 A, Vector2 B ) { return A.X == B.X && A.Y == B.Y; }
        public static bool operator !=( Vector2 A, Vector2 B ) { return !( A == B ); }

        public override bool Equals( object Obj ) { return Obj is Vector2 && this == (Vector2)Obj; }
        public override int GetHashCode() { return X.GetHashCode() ^ ( Y.GetHashCode() * 397 ); }
    }
}
