/*
 * Holds the file names that the creator loads for each weapon sound, relative to a sound folder
 * and starting with a backslash.
 */
using SFML.Audio;
using Grandshot2.Sound;

namespace SFMLAudio
{
	public struct SoundFileNames
	{
		public static SoundFileNames DefaultFileNames
		{
			get
			{
				return new SoundFileNames()
				{
					MachineGun = @"\Weapons\Machine gun.wav",
					Pistol = @"\Weapons\Pistol.wav"
				};
			}
		}

		public string MachineGun
		{
			get;
			set;
		}
		public string Pistol
		{
			get;
			set;
		}
	}
}
