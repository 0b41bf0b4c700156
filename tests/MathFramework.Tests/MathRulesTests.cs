using MathFramework;
using Xunit;

public class MathRulesTests
{
    [Fact]
    public void TranslationThenScale_MapsPointsAndCopiesInGLOrder()
    {
        // GenDrawer.ApplyTransforms: translate first, then scale (Transform2D's own example).
        Matrix M = Matrix.CreateTranslation( 1, 0, 0 ) * Matrix.CreateScale( 2, 2, 1 );
        Assert.Equal( new Vector2( 4, 2 ), Vector2.Transform( new Vector2( 1, 1 ), M ) );
        Assert.Equal( new Vector2( 5, -7 ), Vector2.Transform( new Vector2( 5, -7 ), Matrix.Identity ) );

        // OpenGLInterface.Transform hands CopyData to GL.LoadMatrix: the scaled translation sits at 12..14.
        float[ ] Data = new float[ 16 ];
        ( Matrix.CreateTranslation( 3, 4, 5 ) * Matrix.CreateScale( 2, 2, 1 ) ).CopyData( Data );
        Assert.Equal( new float[ ] { 2, 0, 0, 0, 0, 2, 0, 0, 0, 0, 1, 0, 6, 8, 5, 1 }, Data );
    }

    [Fact]
    public void NormalizeAndReflect()
    {
        Vector2 V = new Vector2( 3, 4 );
        V.Normalize();
        Assert.Equal( new Vector2( 0.6f, 0.8f ), V );
        Assert.Equal( V, Vector2.Normalize( new Vector2( 3, 4 ) ) );
        // Person guards the NaN that a zero vector gives.
        Assert.True( float.IsNaN( Vector2.Normalize( Vector2.Zero ).X ) );

        // A ricochet off a floor with upward normal keeps the run and turns the fall.
        Assert.Equal( new Vector2( 3, -4 ), Vector2.Reflect( new Vector2( 3, 4 ), -Vector2.UnitY ) );
    }

    [Fact]
    public void Vector2MultipliesAndDividesPerComponent()
    {
        // Transform2D: Point *= Scale, and InverseTransform undoes it with Point /= Scale.
        Vector2 Scale = new Vector2( 2, 0.5f );
        Vector2 P = new Vector2( 3, 8 ) * Scale;
        Assert.Equal( new Vector2( 6, 4 ), P );
        Assert.Equal( new Vector2( 3, 8 ), P / Scale );
    }
}
