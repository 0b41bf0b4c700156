/*
 * Builds the game's sound factory on top of a Sound3D engine. The constructor loads each effect
 * file into an engine buffer and records a SoundRef for its sound type. It then builds a
 * fixed-size pool of pre-made sounds for that type. InternCreate takes the next pooled sound for
 * the type and gives it a random pitch. It then registers the sound with the engine for positional
 * playback. Update pushes the listener's position and velocity to the engine each frame.
 */
using Grandshot2.Sound;
using MathFramework;
using SharpSound.Positioning;
using System;
using System.Collections.Generic;
using static GXSound.SoundPool;

namespace GXSound {

    public class GXSoundCreator : SoundCreator {

        public Sound3D Sound;

        public void ReverbDefault() {
            Sound.ReverbDefault();
        }

        public void ReverbSlowtime() {
            Sound.ReverbSlowtime();
        }

        /// <summary>
        /// Holds the per-type settings that the pool creators read back when they build each pooled
        /// instance.
        /// </summary>
        struct SoundRef {
            public int bufferIndex { get; set; }
            public float distanceScaler { get; set; }
            public float frequencyScaler { get; set; }
            public float volume { get; set; }
        }


        /// <summary>
        /// Keyed by sound type. A type whose file failed to load never gets an entry here or in
        /// soundPools.
        /// </summary>
        private Dictionary<SoundType, SoundRef> soundrefs = new Dictionary<SoundType, SoundRef>();

        private Dictionary<SoundType, SoundPool> soundPools = new Dictionary<SoundType, SoundPool>();

        private void InitializeSimplePool(SoundType Type, int count) {
            // The SoundPool constructor calls the creator right away, once per slot. The SoundRef
            // for Type must therefore be registered before this runs, which is why AddSound adds
            // it first.
            var pool = new SoundPool(count, () => { return SimpleSoundCreator(Type); });

            soundPools.Add(Type, pool);
        }

        private void InitializeMultiPool(SoundType Type, int poolCount, int variationsCount) {
            var pool = new SoundPool(poolCount, () => { return MultiSoundCreator(Type, variationsCount); });

            soundPools.Add(Type, pool);
        }

        private readonly string BaseFolder;

        private void AddSound(SoundType Type, string relativeFile) {
            // Defaults to four pooled instances with distance scaler, frequency scaler and volume
            // all 1.
            AddSound(Type, relativeFile, 4, 1, 1, 1);
        }

        private void AddSound(SoundType Type, string relativeFile, int poolCount) {
            AddSound(Type, relativeFile, poolCount, 1, 1, 1);
        }

        /// <summary>
        /// Any exception from loading leaves index at -1, so nothing is registered and later
        /// requests for this type fall back to EmptySound. Registering the same type twice throws
        /// from Dictionary.Add.
        /// </summary>
        private void AddSound(SoundType Type, string relativeFile, int poolCount, float distanceScaler, float frequencyScaler, float volume) {
            int index = -1;

            try {
                index = Sound.AddBuffer(BaseFolder + relativeFile);
            } catch (Exception) { }
            if (index != -1) {
                SoundRef r = new SoundRef() {
                    bufferIndex = index,
                    distanceScaler = distanceScaler,
                    frequencyScaler = frequencyScaler,
                    volume = volume
                };
                soundrefs.Add(Type, r);
                InitializeSimplePool(Type, poolCount);
            }
        }

        private void AddMultiSound(SoundType Type, string relativeFileFormat, int count, int poolCount, float distanceScaler, float frequencyScaler, float volume) {
            // Unlike AddSound, a load failure here is not caught and propagates out of the
            // constructor. The path is passed with its {0} placeholder unformatted, together with
            // the variation count.
            int index = Sound.AddBuffer(BaseFolder + relativeFileFormat, count);
            SoundRef r = new SoundRef() {
                bufferIndex = index,
                distanceScaler = distanceScaler,
                frequencyScaler = frequencyScaler,
                volume = volume
            };
            soundrefs.Add(Type, r);
            InitializeMultiPool(Type, poolCount, count);
        }

        private BasicSound SimpleSoundCreator(SoundType SoundType) {
            if (soundrefs.TryGetValue(SoundType, out SoundRef r)) {
                // Each pooled instance gets its own engine sound over the shared buffer. Its
                // emitter starts at the origin with zero velocity until GetSound moves it.
                var sound = Sound.Create3DSound(Sound.CreateSimpleSound(r.bufferIndex));
                sound.SetEmitter(SharpDX.Vector2.Zero, SharpDX.Vector2.Zero, r.distanceScaler, r.frequencyScaler);
                sound.InternVolume = r.volume;
                return new GXBasicSound(SoundType, sound);
            }
            throw new System.ArgumentException("Can't find sound references for " + SoundType);
        }

        private BasicSound MultiSoundCreator(SoundType SoundType, int variationsCount) {
            if (soundrefs.TryGetValue(SoundType, out SoundRef r)) {
                var sound = Sound.Create3DSound(Sound.CreateMultiSound(r.bufferIndex, variationsCount));
                sound.SetEmitter(SharpDX.Vector2.Zero, SharpDX.Vector2.Zero, r.distanceScaler, r.frequencyScaler);
                sound.InternVolume = r.volume;
                return new GXBasicSound(SoundType, sound);
            }
            throw new System.ArgumentException("Can't find sound references for " + SoundType);
        }

        private Random Rand = new Random();
        /// <summary>
        /// When false, InternCreate skips the pools entirely and every request returns an
        /// EmptySound.
        /// </summary>
        bool usePool = true;

        public GXSoundCreator(string BaseFolder) {
            Sound = new Sound3D();
            Sound.GlobalUnitScale = 0.0017f;
            Sound.GlobalDopplerRatio = 5f;
            Sound.EnableReverb = true;


            this.BaseFolder = BaseFolder;
            // Paths are appended directly to BaseFolder, so BaseFolder should not end with a
            // backslash.
            AddSound(SoundType.Machinegun, "\\Weapons\\Machine gun.xwma");
            AddSound(SoundType.Pistol, "\\Weapons\\Pistol.xwma");
            AddSound(SoundType.Rifle, "\\Weapons\\Rifle.xwma");
            AddSound(SoundType.Shotgun, "\\Weapons\\Shotgun.xwma", 4, 0.5f, 1f, 1f);
            AddSound(SoundType.Explosion, "\\Explosions\\Explosion.xwma", 4, 0.5f, 1f, 2f);
            AddSound(SoundType.RocketLauncher, "\\Weapons\\Rocket launcher.xwma");
            AddSound(SoundType.IceBreak, "\\Ice\\Break.xwma", 4, 0.5f, 1f, 0.5f);
            AddSound(SoundType.IceCrack, "\\Ice\\Crack.xwma", 4, 0.5f, 1f, 0.5f);
            AddSound(SoundType.Rocket, "\\Weapons\\Rocket.xwma", 4, 0.3f, 0.7f, 1f);
            AddSound(SoundType.FlameInit, "\\Weapons\\Flame init.xwma", 4, 0.3f, 0.7f, 1f);
            AddSound(SoundType.FlameMid, "\\Weapons\\Flame mid.xwma", 4, 0.3f, 0.7f, 1f);
            AddSound(SoundType.FlameEnd, "\\Weapons\\Flame end.xwma", 4, 0.3f, 0.7f, 1f);
            AddMultiSound(SoundType.Shell, "\\Shell\\S{0}.xwma", 6, 4, 1f, 1f, 0.4f);

            // Beep gets a single pooled instance, so each new beep stops the previous one.
            AddSound(SoundType.Beep, "\\Beeps\\Beep.xwma", 1, 1, 1, 0.15f);
            AddSound(SoundType.BeepEnter, "\\Beeps\\Enter.xwma", 4, 0.3f, 0.7f, 0.2f);

            AddMultiSound(SoundType.BulletHit, "\\Bullet\\B{0}.xwma", 5, 4, 1, 1, 0.3f);
        }

        /// <summary>
        /// The game's time multiplier is stored as the engine's global frequency ratio.
        /// </summary>
        public override float TimeMul { get => Sound.GlobalFrequencyRatio; set => Sound.GlobalFrequencyRatio = value; }

        public override BasicSound InternCreate(SoundType SoundType, Vector2 Position, Vector2 Velocity) {
            if (usePool && soundPools.TryGetValue(SoundType, out SoundPool p)) {
                // The cast holds because both pool creators only ever return GXBasicSound.
                var s = (GXBasicSound)p.GetSound(Position, Velocity);

                switch (SoundType) {
                    case SoundType.Beep:
                    case SoundType.BeepEnter:
                        break;
                    default:

                        // NextDouble is in [0, 1). Minus 0.5 and times 0.5 gives [-0.25, 0.25), so
                        // the pitch falls in [0.75, 1.25). For example, 0.8 gives 1 + 0.3 × 0.5 =
                        // 1.15. Beeps skip this and keep their existing frequency.
                        s.BaseSound.InternFrequency = 1 + (((float)Rand.NextDouble() - 0.5f) * 0.5f);
                        break;
                }
                Sound.Apply3DEffects(s.BaseSound);
                Sound.Update();
                Sound.AddPositionalSound(s.BaseSound);
                return s;
            }
            // Reached for unregistered types, such as a file that failed to load, or when pooling
            // is off.
            return new EmptySound(SoundType, Position, Velocity);
        }

        public override void StopAll() {
            Sound.StopAll();
        }

        public override void Update(float dt) {
            // The listener state comes from the base class and is converted to SharpDX before the
            // engine update.
            Sound.SetListener(GXHelper.ToSDX(ListenerPosition), GXHelper.ToSDX(ListenerVelocity));
            Sound.Update();
        }

        public override float Volume {
            get => Sound.GlobalVolume;
            set => Sound.GlobalVolume = value;
        }
    }
}
