// Stand-in for the physics engine the game uses (a fork of FarseerGames.FarseerPhysics typed with
// MathFramework vectors): joints. A partner body that is static, disabled or outside the simulator
// counts as immovable; a joint whose error passes its Breakpoint disables itself.
using System;
using System.Collections.Generic;
using MathFramework;
using FarseerGames.FarseerPhysics.Mathematics;

namespace FarseerGames.FarseerPhysics.Dynamics.Joints
{
    public abstract class Joint
    {
        private protected const float BiasFactor = 0.2f;
        public bool Enabled { get; set; } = true;
        public float Breakpoint { get; set; } = float.MaxValue;

        // Prepares one step; False when there is nothing to solve (both bodies immovable, limit
        // not reached, or the joint just broke).
        internal abstract bool PreStep(float dt);
        internal abstract void Apply();

        private protected bool Breaks(float error)
        {
            if (Math.Abs(error) <= Breakpoint) return false;
            Enabled = false;
            return true;
        }
    }

    public class JointList : List<Joint> { }

    // Keeps the distance between two anchors at its value on creation; at 0 it is a hinge.
    public class PinJoint : Joint
    {
        readonly float targetDistance;
        Vector2 r1, r2, direction, bias;
        float mass, k11, k12, k22;

        internal PinJoint(Body body1, Vector2 anchor1, Body body2, Vector2 anchor2)
        {
            Body1 = body1;
            Body2 = body2;
            Anchor1 = anchor1;
            Anchor2 = anchor2;
            targetDistance = (WorldAnchor2 - WorldAnchor1).Length();
        }

        public Body Body1 { get; }
        public Body Body2 { get; }
        public Vector2 Anchor1 { get; }
        public Vector2 Anchor2 { get; }
        public Vector2 WorldAnchor1 => Body1.GetWorldPosition(Anchor1);
        public Vector2 WorldAnchor2 => Body2.GetWorldPosition(Anchor2);

        internal override bool PreStep(float dt)
        {
            if (!Body1.Movable && !Body2.Movable) return false;
            r1 = Calc.Rotate(Anchor1, Body1.Rotation);
            r2 = Calc.Rotate(Anchor2, Body2.Rotation);
            Vector2 d = Body2.Position + r2 - Body1.Position - r1;
            float length = d.Length(), error = length - targetDistance;
            if (Breaks(error)) return false;
            if (targetDistance >= 1)
            {
                if (length == 0) return false;
                direction = d / length;
                mass = 1 / Body.Resistance(Body1, Body2, r1, r2, direction);
                bias = direction * (-BiasFactor / dt * error);
                return true;
            }
            // Hinge: the anchors are held together on both axes.
            float m = Body1.InvMass + Body2.InvMass, i1 = Body1.InvInertia, i2 = Body2.InvInertia;
            float a = m + i1 * r1.Y * r1.Y + i2 * r2.Y * r2.Y;
            float b = -i1 * r1.X * r1.Y - i2 * r2.X * r2.Y;
            float c = m + i1 * r1.X * r1.X + i2 * r2.X * r2.X;
            float det = a * c - b * b;
            k11 = c / det; k12 = -b / det; k22 = a / det;
            bias = d * (-BiasFactor / dt);
            return true;
        }

        internal override void Apply()
        {
            Vector2 dv = bias - (Body2.VelocityAt(r2) - Body1.VelocityAt(r1));
            Vector2 impulse = targetDistance >= 1
                ? direction * (mass * Vector2.Dot(dv, direction))
                : new Vector2(k11 * dv.X + k12 * dv.Y, k12 * dv.X + k22 * dv.Y);
            Body1.Push(-impulse, r1);
            Body2.Push(impulse, r2);
        }
    }

    // Holds one body at its angle on creation.
    public class FixedAngleJoint : Joint
    {
        readonly Body body;
        readonly float targetAngle;
        float spin;

        internal FixedAngleJoint(Body body)
        {
            this.body = body;
            targetAngle = body.Rotation;
        }

        internal override bool PreStep(float dt)
        {
            float error = body.Rotation - targetAngle;
            if (!body.Movable || Breaks(error)) return false;
            spin = -BiasFactor / dt * error;
            return true;
        }

        internal override void Apply() { body.AngularVelocity = spin; }
    }

    // Keeps Body2's rotation minus Body1's between a lower and an upper limit.
    public class AngleLimitJoint : Joint
    {
        readonly float lowerLimit, upperLimit;
        float mass, bias, impulse;
        bool upper;

        internal AngleLimitJoint(Body body1, Body body2, float min, float max)
        {
            Body1 = body1;
            Body2 = body2;
            lowerLimit = min;
            upperLimit = max;
        }

        public Body Body1 { get; }
        public Body Body2 { get; }

        internal override bool PreStep(float dt)
        {
            if (!Body1.Movable && !Body2.Movable) return false;
            float angle = Body2.Rotation - Body1.Rotation, error;
            if (angle < lowerLimit) error = angle - lowerLimit;
            else if (angle > upperLimit) error = angle - upperLimit;
            else return false;
            if (Breaks(error)) return false;
            upper = error > 0;
            mass = 1 / (Body1.InvInertia + Body2.InvInertia);
            bias = -BiasFactor / dt * error;
            impulse = 0;
            return true;
        }

        internal override void Apply()
        {
            float old = impulse;
            impulse += mass * (bias - (Body2.Spin - Body1.Spin));
            impulse = upper ? Math.Min(impulse, 0) : Math.Max(impulse, 0);
            Body1.Turn(old - impulse);
            Body2.Turn(impulse - old);
        }
    }
}
