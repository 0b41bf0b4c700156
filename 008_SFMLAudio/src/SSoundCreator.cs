/*
 * Loads an SFML buffer for each supported SoundType and keeps a pool of 16 ready sounds per type,
 * handed out by InternCreate; a type with no loaded file gets an EmptySound instead. SoundType
 * values index the arrays, so each must be below 19.
 */
using System;
using SFML.Audio;
using Grandshot2.Sound;
using MathFramework;

namespace SFMLAudio
{
	public class SSoundCreator : SoundCreator 
	{
		SoundPool[] Pools;
		SoundBuffer[] Buffers;
		
		public BasicSound CreateSoundInstance(SoundType Sound)
		{
			SoundBuffer Buffer = this.Buffers[(int) Sound];
			if (Buffer != null)
			{
				return new SSound(Sound, Vector2.Zero, Vector2.Zero, Buffer);
			}
			else
			{
				throw new ArgumentException("Sound '" + Sound.ToString() + "' doesn't have a buffer");
			}
		}


		public int PlayingSoundsCount
		{
			get 
			{
				int Count = 0;
				foreach (SoundPool Pool in Pools)
				{
					if (Pool != null)
					{
						Count += Pool.PlayingSoundsCount;
					}
				}
				return Count;
			}
		}

		private void SetSoundBuffer(SoundType Type, string file)
		{
			int iType = (int)Type;
			Buffers[iType] = new SoundBuffer(file);
			// The pool builds its 16 sounds at once through CreateSoundInstance, so the buffer
			// must be stored first or that call throws.
			Pools[iType] = new SoundPool(16, () => CreateSoundInstance(Type));
		}



		public SSoundCreator(string SoundFolder, SoundFileNames FileNames)
		{
			Buffers = new SoundBuffer[19];
			Pools = new SoundPool[19];
			// Folder and name join as plain strings: "Sounds" + "\Weapons\Pistol.wav" gives
			// "Sounds\Weapons\Pistol.wav".
			SetSoundBuffer(SoundType.MachineGun, SoundFolder + FileNames.MachineGun);
			SetSoundBuffer(SoundType.Pistol, SoundFolder + FileNames.Pistol);
		}

		public override BasicSound InternCreate(SoundType Sound, Vector2 Pos, Vector2 Velocity)
		{
			SoundPool Pool = Pools[(int)Sound];
			if (Pool != null)
			{
				return Pool.GetSound(Pos, Velocity);
			}
			else
			{
				return new EmptySound(Sound, Pos, Velocity);
			}
		}
		
		public override void Update(float dt)
		{
			// The listener sits one unit off the z = 0 plane that sounds play on.
			Listener.Position = new SFML.Audio.Vector3(ListenerPosition.X, ListenerPosition.Y, -1);
		}

		float volume;
		public override float Volume
		{
			get
			{
				return this.volume;
			}
			set
			{
				this.volume = value;
			}
		}


		public override void StopAll()
		{
			foreach (SoundPool Pool in Pools)
			{
				if (Pool != null)
				{
					Pool.StopAll();
				}
			}
		}
	}
}
