// Stand-in for the physics engine the game uses (a fork of FarseerGames.FarseerPhysics typed with
// MathFramework vectors): the rigid body. Units are pixels and 60-per-second frames; y points down.
using System;
using System.Collections.Generic;
using MathFramework;
using FarseerGames.FarseerPhysics.Mathematics;

namespace FarseerGames.FarseerPhysics.Dynamics
{
    public class Body
    {
        Vector2 position, force, linearVelocity;
        float rotation, mass, inertia, torque, angularVelocity;
        // Bumped by every change of position or rotation; geoms recompute their world data on it.
        internal int Version;
        // Set by the simulator each Update: in it, enabled and not static. Anything else is immovable.
        internal bool Movable;

        internal Body(float mass, float momentOfInertia)
        {
            this.mass = mass;
            inertia = momentOfInertia;
        }

        public Vector2 Position { get { return position; } set { position = value; Version++; } }
        public float Rotation { get { return rotation; } set { rotation = value; Version++; } }
        public Vector2 LinearVelocity { get { return linearVelocity; } set { linearVelocity = value; } }
        public float AngularVelocity { get { return angularVelocity; } set { angularVelocity = value; } }
        public bool IsStatic { get; set; }
        public bool Enabled { get; set; } = true;
        // Left out of the simulator's gravity (the car adds its own).
        public bool IgnoreGravity { get; set; }
        // The game keeps its own sleep; this flag is only stored.
        public bool IsAutoIdle { get; set; }
        // Sum of the collision impulses the body took in the last Update.
        public float TotalImpulse { get; set; }
        public float LinearDragCoefficient { get; set; }
        public Vector2 _acceleration;

        // The inertia follows the mass, so a body made with mass 1 and given its mass later keeps its shape's spin.
        public float Mass { get { return mass; } set { inertia *= value / mass; mass = value; } }
        public float MomentOfInertia => inertia;
        public Vector2 Force => force;
        public float Torque => torque;
        public float TotalRotation => rotation;
        public int Revolutions => (int)(rotation / (2 * Math.PI));

        public Vector2 GetWorldPosition(Vector2 localPosition) => position + Calc.Rotate(localPosition, rotation);

        public void ApplyForce(Vector2 amount) { force += amount; }
        public void ApplyForceAtWorldPoint(Vector2 amount, Vector2 point)
        {
            force += amount;
            torque += Vector2.Cross(point - position, amount);
        }
        public void ApplyTorque(float amount) { torque += amount; }
        // Impulses change the velocity at once, also before the body is in a simulator.
        public void ApplyImpulse(Vector2 impulse)
        {
            if (!IsStatic) LinearVelocity += impulse / mass;
        }
        public void ClearForce() { force = Vector2.Zero; }
        public void ClearTorque() { torque = 0; }
        // Impulses are never held back, so there is nothing to clear.
        public void ClearImpulse() { }

        internal void IntegrateVelocity(Vector2 gravity, float dt)
        {
            LinearVelocity += ((IgnoreGravity ? Vector2.Zero : gravity) + (force - LinearVelocity * LinearDragCoefficient) / mass) * dt;
            AngularVelocity += torque / inertia * dt;
        }
        internal void IntegratePosition(float dt)
        {
            position += LinearVelocity * dt;
            rotation += AngularVelocity * dt;
            Version++;
        }

        // Solver access: an immovable body has no velocity and infinite mass.
        internal float InvMass => Movable ? 1 / mass : 0;
        internal float InvInertia => Movable ? 1 / inertia : 0;
        internal float Spin => Movable ? AngularVelocity : 0;
        internal Vector2 VelocityAt(Vector2 r) => Movable ? new Vector2(linearVelocity.X - angularVelocity * r.Y, linearVelocity.Y + angularVelocity * r.X) : default(Vector2);
        internal void Push(Vector2 impulse, Vector2 r)
        {
            if (!Movable) return;
            linearVelocity.X += impulse.X / mass;
            linearVelocity.Y += impulse.Y / mass;
            angularVelocity += (r.X * impulse.Y - r.Y * impulse.X) / inertia;
        }
        internal void Turn(float angularImpulse)
        {
            if (Movable) AngularVelocity += angularImpulse / inertia;
        }
        // Inverse effective mass of two bodies along n at the arms ra and rb.
        internal static float Resistance(Body a, Body b, Vector2 ra, Vector2 rb, Vector2 n)
        {
            float ca = Vector2.Cross(ra, n), cb = Vector2.Cross(rb, n);
            return a.InvMass + b.InvMass + a.InvInertia * ca * ca + b.InvInertia * cb * cb;
        }
    }

    public class BodyList : List<Body> { }
}

namespace FarseerGames.FarseerPhysics.Mathematics
{
    // Vector helpers of the stand-in.
    internal static class Calc
    {
        internal static Vector2 Rotate(Vector2 v, float angle)
        {
            float c = (float)Math.Cos(angle), s = (float)Math.Sin(angle);
            return new Vector2(v.X * c - v.Y * s, v.X * s + v.Y * c);
        }
        internal static Vector2 Perp(Vector2 n) => new Vector2(n.Y, -n.X);
    }
}
