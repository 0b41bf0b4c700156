/*
 * Recycles a fixed ring of prebuilt sounds: each GetSound takes the next slot, stops it and
 * repositions it, so the oldest sound is cut off once all are busy.
 */
using System;
using Grandshot2.Sound;
using MathFramework;

namespace SFMLAudio
{
	public class SoundPool
	{
		BasicSound[] Sounds;
		int bufferPosition;
		public SoundPool(int maxSoundCount, Func<BasicSound> CreateInstance)
		{
			Sounds = new BasicSound[maxSoundCount];
			for (int i = 0; i < maxSoundCount; i++)
			{
				Sounds[i] = CreateInstance();
			}
		}

		public int PlayingSoundsCount
		{
			get
			{
				int count = 0;
				foreach (BasicSound S in Sounds)
				{
					if (S.IsPlayinng)
					{
						count++;
					}
				}
				return count;
			}
		}

		public BasicSound GetSound(Vector2 Pos, Vector2 Velocity)
		{
			// The index advances before use, so with 16 sounds the first call returns slot 1 and
			// the sixteenth wraps to slot 0.
			bufferPosition ++;
			if (bufferPosition >= Sounds.Length)
			{
				bufferPosition = 0;
			}
			BasicSound Created = Sounds[bufferPosition];
			Created.Stop();
			Created.Position = Pos;
			Created.Velocity = Velocity;
			return Created;
		}

		public void StopAll()
		{
			foreach (BasicSound S in Sounds)
			{
				S.Stop();
			}
		}
	}
}
