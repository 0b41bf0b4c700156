/*
 * Keeps a fixed ring of pre-made sounds for one sound type and hands them out in rotation. Each
 * GetSound stops the instance it lands on before reusing it. As a result, no more than the array's
 * length play at once, and a new request cuts off the one started longest ago.
 */
using Grandshot2.Sound;

namespace GXSound {
    public class SoundPool {

        public delegate BasicSound SoundCreatorDelegate();

        private BasicSound[] Sounds;

        private int bufferPosition;

        public SoundPool(int maxSoundCount, SoundCreatorDelegate CreateInstance) {
            Sounds = new BasicSound[maxSoundCount];
            for (int i = 0; i < maxSoundCount; i++) {
                Sounds[i] = CreateInstance();
            }
        }

        public SoundPool(int maxSoundCount, BasicSound[] Sounds) {
            this.Sounds = Sounds;
        }

        public int PlayingSoundsCount {
            get {
                int r = 0;
                foreach (var s in Sounds) {
                    if (s.IsPlayinng) {
                        r++;
                    }
                }
                return r;
            }
        }

        public BasicSound GetSound(MathFramework.Vector2 Pos, MathFramework.Vector2 Velocity) {
            // The cursor starts at 0 and is advanced before use, so with four slots the order is
            // 1, 2, 3, 0, 1… An empty array makes the index access throw.
            bufferPosition++;
            if (bufferPosition >= Sounds.Length) {
                bufferPosition = 0;
            }
            var s = Sounds[bufferPosition];

            s.Stop();
            s.Position = Pos;
            s.Velocity = Velocity;
            // Update with dt 0 pushes the new position and velocity into the underlying emitter
            // before the caller plays it.
            s.Update(0);
            return s;
        }

        public void StopAll() {
            foreach (var s in Sounds) {
                s.Stop();
            }
        }
    }
}
