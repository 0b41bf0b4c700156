/*
 * Describes a rendering backend: shapes reach it as ColorTriangles appended to Triangles, and
 * scenes are bracketed by BeginScene and EndScene, with InsideBegin reporting whether one is open.
 */
using ExtensionEngine;
using MathFramework;

namespace GenGraphicEngine
{
    /// <summary>
    /// Represents a generic graphics interface
    /// </summary>
    public interface GraphicsInterface
    {
        IAppendList<ColorTriangle> Triangles
        {
            get;
        }

        Matrix Transform
        {
            get;
            set;
        }

        GraphicsState GraphicsState
        {
            get;
            set;
        }

        Texture2D CreateTexture(int Width, int Height);
        bool InsideBegin { get; }

        /// <summary>
        /// BeginEndBreakManager calls both scene methods with intern set to true, and checks
        /// InsideBegin before ending a scene.
        /// </summary>
        void BeginScene(bool intern);

        void EndScene(bool intern);

        void Resize(int w, int h);

        void LoadFont(FontInfo font);

        void DrawString(string Text, FontInfo Font, Vector2 Pos, Vector4 Color);

        Vector2 MeasureString(string Text, FontInfo Font);

        float GetFontHeight(FontInfo Font);

        Vector2 Size { get; }
    }
}
