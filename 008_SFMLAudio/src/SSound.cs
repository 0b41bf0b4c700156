/*
 * Wraps an SFML sound as a BasicSound and copies the 2D game position into SFML's 3D position on
 * the z = 0 plane whenever Position is set or Update runs.
 */
using System;
using SFML.Audio;
using Grandshot2.Sound;
using MathFramework;

namespace SFMLAudio
{
	public class SSound : BasicSound
	{
		public Sound Sound;
		public SSound(SoundType SoundType, Vector2 Pos, Vector2 Velocity, SoundBuffer Buffer)
			:base (SoundType, Pos, Velocity)
		{
			Sound = new Sound(Buffer);
			Sound.Position = new SFML.Audio.Vector3(Pos.X, Pos.Y, 0);
		}
		public override Vector2 Position
		{
			get
			{
				return base.Position;
			}
			set
			{
				base.Position = value;
				// Sound is assigned only after the base constructor returns, so this check keeps a
				// Position set during that call from failing.
				if (Sound != null)
				{
					Sound.Position = new SFML.Audio.Vector3(value.X, value.Y, 0);
				}
			}
		}

		public override bool IsPlayinng
		{
			get 
			{
				return Sound.Status == SoundStatus.Playing;
			}
		}
		public override void Play()
		{
			Sound.Play();
		}
		protected override void SetCarSpeed(float Value)
		{
		}
		public override void Stop()
		{
			Sound.Stop();
			// Rewinding lets a reused pool sound start from the beginning.
			Sound.PlayingOffset = 0;
		}
		public override void Update(float dt)
		{
			Sound.Position = new SFML.Audio.Vector3(Position.X, Position.Y, 0);
		}
	}
}
