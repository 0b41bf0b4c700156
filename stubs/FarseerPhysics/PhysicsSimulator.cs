// Stand-in for the physics engine the game uses (a fork of FarseerGames.FarseerPhysics typed with
// MathFramework vectors): the simulator and its contact solver. One Update integrates, collides,
// fires OnCollision, solves contacts (with friction) and joints by sequential impulses, and moves
// the bodies. dt is in 60-per-second frames.
using System;
using System.Collections.Generic;
using MathFramework;
using FarseerGames.FarseerPhysics.Collisions;
using FarseerGames.FarseerPhysics.Dynamics;
using FarseerGames.FarseerPhysics.Dynamics.Joints;
using FarseerGames.FarseerPhysics.Mathematics;

namespace FarseerGames.FarseerPhysics
{
    public class PhysicsSimulator
    {
        const int Iterations = 8;
        // Adds and removals wait for the next Update and then run in call order, so the lists can
        // be looped over while they are asked for.
        readonly List<Action> pending = new List<Action>();

        public PhysicsSimulator() : this(Vector2.Zero) { }
        public PhysicsSimulator(Vector2 gravity) { Gravity = gravity; }

        public Vector2 Gravity { get; set; }
        public GeomList GeomList { get; } = new GeomList();
        public BodyList BodyList { get; } = new BodyList();
        public JointList JointList { get; } = new JointList();
        // Geom pairs in contact in the last Update.
        public ArbiterList ArbiterList { get; } = new ArbiterList();

        public void Add(Body body) { pending.Add(() => { if (!BodyList.Contains(body)) BodyList.Add(body); }); }
        public void Add(Geom geom) { pending.Add(() => { if (!GeomList.Contains(geom)) GeomList.Add(geom); }); }
        public void Add(Joint joint) { pending.Add(() => { if (!JointList.Contains(joint)) JointList.Add(joint); }); }
        public void Remove(Body body) { pending.Add(() => { BodyList.Remove(body); body.Movable = false; }); }
        public void Remove(Geom geom) { pending.Add(() => GeomList.Remove(geom)); }
        public void Remove(Joint joint) { pending.Add(() => JointList.Remove(joint)); }

        public void Clear()
        {
            foreach (Body body in BodyList) body.Movable = false;
            BodyList.Clear();
            GeomList.Clear();
            JointList.Clear();
            ArbiterList.Clear();
            pending.Clear();
        }

        public void Update(float dt)
        {
            foreach (Action action in pending) action();
            pending.Clear();
            // A step of no time moves nothing (the game's first frame has dt 0).
            if (dt <= 0) return;
            foreach (Body body in BodyList)
            {
                body.TotalImpulse = 0;
                body.Movable = body.Enabled && !body.IsStatic;
                if (body.Movable) body.IntegrateVelocity(Gravity, dt);
            }
            Collide();
            foreach (Arbiter arbiter in ArbiterList) arbiter.PreStep(dt);
            List<Joint> joints = JointList.FindAll(joint => joint.Enabled && joint.PreStep(dt));
            for (int i = 0; i < Iterations; i++)
            {
                foreach (Arbiter arbiter in ArbiterList) arbiter.Apply();
                foreach (Joint joint in joints) joint.Apply();
            }
            foreach (Arbiter arbiter in ArbiterList) arbiter.AddTotalImpulse();
            foreach (Body body in BodyList)
            {
                if (body.Movable) body.IntegratePosition(dt);
                body.ClearForce();
                body.ClearTorque();
            }
        }

        // Sweep over the bounds on X, then vertex-in-polygon both ways.
        void Collide()
        {
            ArbiterList.Clear();
            List<Geom> geoms = GeomList.FindAll(geom => geom.CollisionEnabled);
            foreach (Geom geom in geoms) geom.Refresh();
            geoms.Sort((a, b) => a.AABB.Min.X.CompareTo(b.AABB.Min.X));
            for (int i = 0; i < geoms.Count; i++)
            {
                Geom a = geoms[i];
                for (int j = i + 1; j < geoms.Count && geoms[j].AABB.Min.X <= a.AABB.Max.X + Geom.Margin; j++)
                {
                    Geom b = geoms[j];
                    if (a.Body == b.Body || (a.CollisionGroup != 0 && a.CollisionGroup == b.CollisionGroup)
                        || (!a.Body.Movable && !b.Body.Movable)
                        || b.AABB.Min.Y > a.AABB.Max.Y + Geom.Margin || a.AABB.Min.Y > b.AABB.Max.Y + Geom.Margin) continue;
                    Arbiter arbiter = new Arbiter(a, b);
                    a.AddContacts(b, -1, arbiter.Contacts);
                    b.AddContacts(a, 1, arbiter.Contacts);
                    if (arbiter.Contacts.Count == 0) continue;
                    bool respond = true;
                    if (a.OnCollision != null) respond &= a.OnCollision(a, b, arbiter.Contacts);
                    if (b.OnCollision != null) respond &= b.OnCollision(b, a, arbiter.Contacts);
                    if (respond) ArbiterList.Add(arbiter);
                }
            }
        }
    }
}

namespace FarseerGames.FarseerPhysics.Dynamics
{
    // A pair of geoms in contact. Contact normals point from GeomA to GeomB.
    public class Arbiter
    {
        const float BiasFactor = 0.2f, Slop = 0.5f;
        internal readonly ContactList Contacts = new ContactList();
        readonly float friction, restitution;

        internal Arbiter(Geom geomA, Geom geomB)
        {
            GeomA = geomA;
            GeomB = geomB;
            friction = (geomA.FrictionCoefficient + geomB.FrictionCoefficient) / 2;
            restitution = (geomA.RestitutionCoefficient + geomB.RestitutionCoefficient) / 2;
        }

        public Geom GeomA { get; }
        public Geom GeomB { get; }

        internal void PreStep(float dt)
        {
            Body a = GeomA.Body, b = GeomB.Body;
            foreach (Contact c in Contacts)
            {
                c.RA = c.Position - a.Position;
                c.RB = c.Position - b.Position;
                c.MassNormal = 1 / Body.Resistance(a, b, c.RA, c.RB, c.Normal);
                c.MassTangent = 1 / Body.Resistance(a, b, c.RA, c.RB, Calc.Perp(c.Normal));
                // A gap lets the bodies close it within this step and no faster.
                c.Bias = c.Separation < 0 ? c.Separation / dt : BiasFactor / dt * Math.Max(0, c.Separation - Slop);
                float approach = Vector2.Dot(b.VelocityAt(c.RB) - a.VelocityAt(c.RA), c.Normal);
                if (approach < -1 && restitution > 0) c.Bias = Math.Max(c.Bias, -restitution * approach);
            }
        }

        internal void Apply()
        {
            Body a = GeomA.Body, b = GeomB.Body;
            foreach (Contact c in Contacts)
            {
                Vector2 n = c.Normal, v = b.VelocityAt(c.RB) - a.VelocityAt(c.RA);
                float pn = Math.Max(c.Pn + c.MassNormal * (c.Bias - (v.X * n.X + v.Y * n.Y)), 0), dn = pn - c.Pn;
                Push(c, new Vector2(n.X * dn, n.Y * dn));
                c.Pn = pn;
                // Coulomb friction along (n.Y, -n.X) against the normal impulse so far; through the
                // arms it turns a spun body into a rolling one.
                v = b.VelocityAt(c.RB) - a.VelocityAt(c.RA);
                float limit = friction * c.Pn, pt = Math.Max(-limit, Math.Min(limit, c.Pt - c.MassTangent * (v.X * n.Y - v.Y * n.X))), dt = pt - c.Pt;
                Push(c, new Vector2(n.Y * dt, -n.X * dt));
                c.Pt = pt;
            }
        }

        void Push(Contact c, Vector2 impulse)
        {
            GeomA.Body.Push(new Vector2(-impulse.X, -impulse.Y), c.RA);
            GeomB.Body.Push(impulse, c.RB);
        }

        internal void AddTotalImpulse()
        {
            float sum = 0;
            foreach (Contact c in Contacts) sum += c.Pn;
            GeomA.Body.TotalImpulse += sum;
            GeomB.Body.TotalImpulse += sum;
        }
    }

    public class ArbiterList : List<Arbiter> { }
}
