using OpenTK.Graphics.OpenGL;
using GenGraphicEngine;

using MathFramework;

namespace OpenGLGenEngine
{
}
