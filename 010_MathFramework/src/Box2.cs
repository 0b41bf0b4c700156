using System;

namespace MathFramework
{
    /// <summary> An axis-aligned box from LowerBound (min corner) to UpperBound (max corner). </summary>
    [Serializable]
    public struct Box2
    {
        public Vector2 LowerBound;
        public Vector2 UpperBound;
    }
}
