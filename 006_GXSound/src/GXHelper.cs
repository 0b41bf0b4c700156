/*
 * Converts vectors between SharpDX and MathFramework by copying components one by one, so data can
 * cross between the audio layer and the game's math types.
 */
using MathFramework;
using SharpDX;

namespace GXSound {
    public static class GXHelper {
        public static SharpDX.Vector2 ToSDX(MathFramework.Vector2 Value) {
            return new SharpDX.Vector2(Value.X, Value.Y);
        }

        public static MathFramework.Vector2 ToGS2(SharpDX.Vector2 Value) {
            return new MathFramework.Vector2(Value.X, Value.Y);
        }

        public static MathFramework.Vector3 ToGS2(SharpDX.Vector3 Value) {
            return new MathFramework.Vector3(Value.X, Value.Y, Value.Z);
        }

        /// <summary>
        /// Z is discarded, so an emitter at (3, 4, 5) becomes the 2D point (3, 4).
        /// </summary>
        public static MathFramework.Vector2 To2D(MathFramework.Vector3 Value) {
            return new MathFramework.Vector2(Value.X, Value.Y);
        }
    }
}
