// Stand-in for the physics engine the game uses (a fork of FarseerGames.FarseerPhysics typed with
// MathFramework vectors): factories. The overloads that take a simulator add what they make to it
// (at its next Update); the others don't.
using System;
using MathFramework;
using FarseerGames.FarseerPhysics.Collisions;
using FarseerGames.FarseerPhysics.Collisions.Shapes;
using FarseerGames.FarseerPhysics.Dynamics;
using FarseerGames.FarseerPhysics.Dynamics.Joints;

namespace FarseerGames.FarseerPhysics.Factories
{
    public class BodyFactory
    {
        BodyFactory() { }
        public static BodyFactory Instance { get; } = new BodyFactory();

        public Body CreateRectangleBody(PhysicsSimulator simulator, float width, float height, float mass) => CreateRectangleBody(width, height, mass).AddedTo(simulator.Add);
        public Body CreateRectangleBody(float width, float height, float mass) => new Body(mass, mass * (width * width + height * height) / 12);
        public Body CreateCircleBody(PhysicsSimulator simulator, float radius, float mass) => new Body(mass, mass * radius * radius / 2).AddedTo(simulator.Add);
        public Body CreateEllipseBody(PhysicsSimulator simulator, float xRadius, float yRadius, float mass) => new Body(mass, mass * (xRadius * xRadius + yRadius * yRadius) / 4).AddedTo(simulator.Add);
        public Body CreatePolygonBody(PhysicsSimulator simulator, Vertices vertices, float mass) => CreatePolygonBody(vertices, mass).AddedTo(simulator.Add);
        public Body CreatePolygonBody(Vertices vertices, float mass) => new Body(mass, mass * Outline.Inertia(vertices));
    }

    // Vertices are body-local; the collisionGridCellSize of the polygon overloads is not used.
    public class GeomFactory
    {
        GeomFactory() { }
        public static GeomFactory Instance { get; } = new GeomFactory();

        public Geom CreateRectangleGeom(PhysicsSimulator simulator, Body body, float width, float height) => CreateRectangleGeom(body, width, height).AddedTo(simulator.Add);
        public Geom CreateRectangleGeom(Body body, float width, float height) => new Geom(body, Outline.Rectangle(width, height));
        public Geom CreateCircleGeom(PhysicsSimulator simulator, Body body, float radius, int numberOfEdges) => new Geom(body, Outline.Ellipse(radius, radius, numberOfEdges)).AddedTo(simulator.Add);
        public Geom CreateEllipseGeom(PhysicsSimulator simulator, Body body, float xRadius, float yRadius, int numberOfEdges) => new Geom(body, Outline.Ellipse(xRadius, yRadius, numberOfEdges)).AddedTo(simulator.Add);
        public Geom CreatePolygonGeom(PhysicsSimulator simulator, Body body, Vertices vertices, float collisionGridCellSize) => CreatePolygonGeom(body, vertices, collisionGridCellSize).AddedTo(simulator.Add);
        public Geom CreatePolygonGeom(Body body, Vertices vertices, float collisionGridCellSize) => new Geom(body, vertices);
    }

    public class JointFactory
    {
        JointFactory() { }
        public static JointFactory Instance { get; } = new JointFactory();

        public PinJoint CreatePinJoint(PhysicsSimulator simulator, Body body1, Vector2 anchor1, Body body2, Vector2 anchor2) => new PinJoint(body1, anchor1, body2, anchor2).AddedTo(simulator.Add);
        public FixedAngleJoint CreateFixedAngleJoint(PhysicsSimulator simulator, Body body) => new FixedAngleJoint(body).AddedTo(simulator.Add);
        // For the limb limits of the ragdoll (RagdollParts); limits in radians, of Body2's angle less Body1's.
        public AngleLimitJoint CreateAngleLimitJoint(PhysicsSimulator simulator, Body body1, Body body2, float min, float max) => new AngleLimitJoint(body1, body2, min, max).AddedTo(simulator.Add);
    }

    static class Adding
    {
        internal static T AddedTo<T>(this T item, Action<T> add)
        {
            add(item);
            return item;
        }
    }
}
