/*
 * Steps out of and back into an open scene on a GraphicsInterface: BreakSceneBlock ends a scene
 * only if one is open and counts it, and RestoreSceneBlock reopens one scene per counted break, or
 * does nothing when the count is zero.
 */
using MathFramework;


namespace GenGraphicEngine
{
    public class BeginEndBreakManager
    {
        public GraphicsInterface Interface;
        int breakedBegins;
        
        public BeginEndBreakManager( GraphicsInterface Interface )
        {
            this.Interface = Interface;
        }

        public void BreakSceneBlock()
        {
            if( Interface.InsideBegin )
            {
                Interface.EndScene( true );
                breakedBegins++;
            }
        }

        public void RestoreSceneBlock()
        {
            if( breakedBegins > 0 )
            {
                Interface.BeginScene( true );
                breakedBegins--;
            }
        }
    }
}
