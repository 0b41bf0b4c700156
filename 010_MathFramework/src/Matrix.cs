using System;

namespace MathFramework
{
    /// <summary>
    /// A 4x4 matrix for row vectors (v' = v * M): translation sits in M41..M43, and A * B applies A
    /// first, then B.
    /// </summary>
    [Serializable]
    public struct Matrix
    {
        public float M11, M12, M13, M14;
        public float M21, M22, M23, M24;
        public float M31, M32, M33, M34;
        public float M41, M42, M43, M44;

        public static Matrix Identity { get { return CreateScale( 1, 1, 1 ); } }

        public static Matrix CreateTranslation( float X, float Y, float Z )
        {
            Matrix M = Identity;
            M.M41 = X;
            M.M42 = Y;
            M.M43 = Z;
            return M;
        }

        public static Matrix CreateScale( float X, float Y, float Z )
        {
            return new Matrix { M11 = X, M22 = Y, M33 = Z, M44 = 1 };
        }

        public static Matrix operator *( Matrix A, Matrix B )
        {
            float[] a = new float[ 16 ], b = new float[ 16 ], r = new float[ 16 ];
            A.CopyData( a );
            B.CopyData( b );
            for( int i = 0; i < 4; i++ )
                for( int j = 0; j < 4; j++ )
                    for( int k = 0; k < 4; k++ )
                        r[ i * 4 + j ] += a[ i * 4 + k ] * b[ k * 4 + j ];
            return new Matrix
            {
                M11 = r[ 0 ], M12 = r[ 1 ], M13 = r[ 2 ], M14 = r[ 3 ],
                M21 = r[ 4 ], M22 = r[ 5 ], M23 = r[ 6 ], M24 = r[ 7 ],
                M31 = r[ 8 ], M32 = r[ 9 ], M33 = r[ 10 ], M34 = r[ 11 ],
                M41 = r[ 12 ], M42 = r[ 13 ], M43 = r[ 14 ], M44 = r[ 15 ]
            };
        }

        /// <summary>
        /// Writes the 16 values row by row (M11, M12, ..., M44) into Data. Read column by column, as
        /// GL.LoadMatrix does, this is the same transform for column vectors.
        /// </summary>
        public void CopyData( float[] Data )
        {
            Data[ 0 ] = M11; Data[ 1 ] = M12; Data[ 2 ] = M13; Data[ 3 ] = M14;
            Data[ 4 ] = M21; Data[ 5 ] = M22; Data[ 6 ] = M23; Data[ 7 ] = M24;
            Data[ 8 ] = M31; Data[ 9 ] = M32; Data[ 10 ] = M33; Data[ 11 ] = M34;
            Data[ 12 ] = M41; Data[ 13 ] = M42; Data[ 14 ] = M43; Data[ 15 ] = M44;
        }
    }
}
