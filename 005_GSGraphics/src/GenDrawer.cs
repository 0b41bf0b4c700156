/*
 * Implements the abstract Drawer on top of a GraphicsInterface kept in G: shapes become colored
 * triangles that TriangleFactory appends to G.Triangles, and text goes to G's string calls with
 * one of three fonts picked by TextType. The constructor stores G and loads every font before any
 * text call can use them. Scenes are bracketed by BeginScene and EndScene. The transform and
 * blending mode set on G stay in force until another call replaces them, so fire drawing switches
 * to additive blending and StopDrawingFire puts alpha blending back.
 */
using System;
using Grandshot2;
using GenGraphicEngine;
using MathFramework;
using Vector2 = MathFramework.Vector2;

namespace GSGraphics {
    public partial class GenDrawer : Drawer {
        public GenDrawer(GraphicsInterface GraphicsInterface) {
            this.SmallTextFont = new FontInfo("OCR A Extended", 10f);
            this.MenuItemFont = new FontInfo("OCR A Extended", 12f);
            this.TitleFont = new FontInfo("Niagara Solid", 72f);
            // G must be assigned before the LoadFont calls below, since they go through it;
            // measuring and drawing text later depend on these fonts having been loaded.
            this.G = GraphicsInterface;
            this.G.LoadFont(this.TitleFont);
            this.G.LoadFont(this.SmallTextFont);
            this.G.LoadFont(this.MenuItemFont);
        }

        /// <summary>
        /// Any TextType other than these three throws ArgumentException, so a new text type needs
        /// its own case here or every DrawText, GetTextHeight and GetTextSize call with it fails.
        /// </summary>
        private FontInfo GetFont(TextType TextType) {
            switch (TextType) {
                case TextType.SmallText:
                    return this.SmallTextFont;
                case TextType.MenuItem:
                    return this.MenuItemFont;
                case TextType.GameTitle:
                    return this.TitleFont;
            }
            throw new ArgumentException("Text type");
        }

        public override void BeginDrawScreenSpace() {
            // Discards any transform set by ApplyTransforms, so geometry drawn afterwards uses
            // untransformed coordinates.
            this.G.Transform = Matrix.Identity;
        }

        public void ApplyTransforms(Transform2D T) {
            // This replaces G.Transform rather than combining it with the current one, so
            // transforms do not nest across calls.
            this.G.Transform = (Matrix.CreateTranslation(T.Translation.X, T.Translation.Y, 0f) *
                Matrix.CreateScale(T.Scale.X, T.Scale.Y, 1f));
        }

        public override void BeginScene() {
            this.G.BeginScene(false);
        }

        public override void DrawCircle(Vector2 Position, float Radius, Vector4 Color, float Width, int Sides) {
            // Halving the width centers the stroke on the radius: Radius 10 and Width 4 give an
            // outline ring from radius 8 to radius 12.
            Width *= 0.5f;
            TriangleFactory.RegularPolygonOutline(Position, Radius + Width, Radius - Width, Sides, Color, this.G.Triangles);
        }

        public override void DrawGradientLine(Vector2 P1, Vector2 P2, Vector4 Color1, Vector4 Color2, float Width) {
            TriangleFactory.Line(
                new VertexColor(P1, Color1), new VertexColor(P2, Color2), Width, this.G.Triangles);
        }

        public override void DrawLine(Vector2 P1, Vector2 P2, Vector4 Color, float Width) {
            TriangleFactory.Line(P1, P2, Width, Color, this.G.Triangles);
        }

        public override void DrawText(string Text, Vector2 Position, TextType Type, Vector4 Color) {
            this.G.DrawString(Text, this.GetFont(Type), Position, Color);
        }

        public override void EndScene() {
            this.G.EndScene(false);
        }

        public override void FillCapsule(Vector2 P1, Vector2 P2, Vector4 Color, Vector4 CenterColor, float Width) {
            float halfWidth = Width / 2f;
            Vector2 direction = P2 - P1;
            direction.Normalize();
            // The side vector is the left-hand perpendicular of the segment, scaled to half the
            // width; for P1=(0,0), P2=(10,0), Width 4 it is (0,2), so the body spans y from -2 to
            // 2.
            Vector2 side = new Vector2(-direction.Y, direction.X) * halfWidth;
            // Each half of the body is its own quad with the centerline vertices in CenterColor,
            // so color blends from the axis out to both edges.
            TriangleFactory.Quad(new VertexColor(P1 + side, Color),
                                 new VertexColor(P1, CenterColor),
                                 new VertexColor(P2, CenterColor),
                                 new VertexColor(P2 + side, Color),
                                  this.G.Triangles);
            // Mirror of the previous quad on the opposite side of the axis.
            TriangleFactory.Quad(new VertexColor(P1 - side, Color),
                                 new VertexColor(P1, CenterColor),
                                 new VertexColor(P2, CenterColor),
                                 new VertexColor(P2 - side, Color),
                                  this.G.Triangles);
            // The caps start at the side normal: P1's half-disc spans angle+90° to angle+270°,
            // facing away from P2, and P2's spans angle+270° to angle+450°, facing away from P1.
            // For P1=(0,0), P2=(10,0): capStartAngle is π/2, so P1's cap covers π/2..3π/2 (the -X
            // side) and P2's covers 3π/2..5π/2 (the +X side).
            float capStartAngle = (float)System.Math.Atan2(direction.Y, direction.X) + Grandshot2.Math.Geo.PiOverTwo;
            TriangleFactory.Pie(P1, halfWidth, capStartAngle, capStartAngle + Grandshot2.Math.Geo.Pi, CenterColor, Color, this.G.Triangles);
            TriangleFactory.Pie(P2, halfWidth, capStartAngle + Grandshot2.Math.Geo.Pi, capStartAngle + Grandshot2.Math.Geo.TwoPi, CenterColor, Color, this.G.Triangles);
        }

        public override void FillCapsule(Vector2 P1, Vector2 P2, Vector4 Color, float Width) {
            // With a single color the center and edge colors match, giving a flat fill.
            this.FillCapsule(P1, P2, Color, Color, Width);
        }

        public override void FillCircle(Vector2 Position, float Radius, Vector4 Color, int Sides) {
            TriangleFactory.RegularPolygon(Position, Radius, Color, Sides, this.G.Triangles);
        }

        public override void FillCircle(Vector2 Position, float Radius, Vector4 Color, Vector4 CenterColor, int Sides) {
            // Argument order differs from the parameters: CenterColor goes before Color here.
            TriangleFactory.RegularPolygon(Position, Radius, CenterColor, Color, Sides, this.G.Triangles);
        }

        public override void FillGradientRectangle(Grandshot2.Math.Box Rect, Vector4 Color1, Vector4 Color2, bool IsVertical) {
            Vector2 min = Rect.Min;
            Vector2 maxXMinY = new Vector2(Rect.Max.X, Rect.Min.Y);
            Vector2 max = Rect.Max;
            Vector2 minXMaxY = new Vector2(Rect.Min.X, Rect.Max.Y);
            // Vertical puts Color1 along the min-Y edge and Color2 along the max-Y edge; otherwise
            // Color1 is on the min-X edge and Color2 on the max-X edge.
            if (IsVertical) {
                TriangleFactory.Quad(new VertexColor(min, Color1),
                                     new VertexColor(maxXMinY, Color1),
                                     new VertexColor(max, Color2),
                                     new VertexColor(minXMaxY, Color2),
                                      this.G.Triangles);
                // Returning here keeps the horizontal quad below from also being drawn over the
                // vertical one.
                return;
            }
            TriangleFactory.Quad(new VertexColor(min, Color1),
                                 new VertexColor(maxXMinY, Color2),
                                 new VertexColor(max, Color2),
                                 new VertexColor(minXMaxY, Color1),
                                  this.G.Triangles);
        }

        public override void FillPolygon(Vector2[] Polygon, Vector4 Color) {
            TriangleFactory.ConvexPolygon(Polygon, Color, this.G.Triangles);
        }

        public override void FillRectangle(Grandshot2.Math.Box Rect, Vector4 Color) {
            TriangleFactory.Rectangle(Rect.Min, Rect.Max, Color, this.G.Triangles);
        }

        public override Vector2 GetScreenSize() {
            return this.G.Size;
        }

        public override float GetTextHeight(TextType Type) {
            return this.G.GetFontHeight(this.GetFont(Type));
        }

        public override Vector2 GetTextSize(string Text, TextType Type) {
            return this.G.MeasureString(Text, this.GetFont(Type));
        }

        public override void StartDrawingFire() {
            base.StartDrawingFire();
            // Additive blending sums overlapping colors, so stacked fire brightens; the base call
            // runs first.
            this.G.GraphicsState = new GraphicsState(BlendingMode.Additive);
        }

        public override void StopDrawingFire() {
            base.StopDrawingFire();
            // Must pair with StartDrawingFire, or later drawing keeps the additive mode.
            this.G.GraphicsState = new GraphicsState(BlendingMode.AlphaBlending);
        }
    }
}
