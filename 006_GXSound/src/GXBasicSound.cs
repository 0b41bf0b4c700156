/*
 * Wraps an X3DSound as a game BasicSound. The constructor seeds the base position and velocity
 * from the emitter's 3D vectors, flattened to X/Y. Update writes Position and Velocity back into
 * the emitter and keeps its current distance and frequency scalers. Play, Stop and IsPlayinng pass
 * straight through to the wrapped sound.
 */
using Grandshot2.Sound;
using SharpSound.Positioning;

namespace GXSound {
    public class GXBasicSound : BasicSound {
        public X3DSound BaseSound;

        public GXBasicSound(SoundType SoundType, X3DSound Sound) :
            base(SoundType, GXHelper.To2D(GXHelper.ToGS2(Sound.Emitter.Position)), GXHelper.To2D(GXHelper.ToGS2(Sound.Emitter.Velocity))) {
            this.BaseSound = Sound;
            // Syncing at once with dt 0 makes the emitter match the converted base-class position
            // before any caller uses the sound.
            this.Update(0);
        }

        public override bool IsPlayinng => BaseSound.IsPlaying;



        public override void Play() {
            BaseSound.Play();
        }

        protected override void SetCarSpeed(float Value) {

        }

        public override void Stop() {
            BaseSound.Stop();
        }

        public override void Update(float dt) {
            BaseSound.SetEmitter(GXHelper.ToSDX(Position), GXHelper.ToSDX(Velocity), BaseSound.DistanceScaler, BaseSound.FrequencyAttenuationScaler);
        }
    }
}
