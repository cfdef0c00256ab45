// Stand-in for Plugin.SimpleAudioPlayer (the package is not served here and there is no sound device):
// a player that loads a named sound and records each play in CrossSimpleAudioPlayer.Played.
using System;
using System.Collections.Generic;

namespace Plugin.SimpleAudioPlayer
{
	public interface ISimpleAudioPlayer : IDisposable
	{
		bool Load(string fileName);
		void Play();
	}

	public static class CrossSimpleAudioPlayer
	{
		static readonly object m_oLock = new object();
		static readonly List<string> m_lstPlayed = new List<string>();

		/// <summary>
		/// The names of the sounds played so far, oldest first.
		/// </summary>
		public static IReadOnlyList<string> Played
		{
			get { lock (m_oLock) { return m_lstPlayed.ToArray(); } }
		}

		public static ISimpleAudioPlayer CreateSimpleAudioPlayer()
		{
			return new SimpleAudioPlayerImplementation();
		}

		internal static void Record(string strName)
		{
			lock (m_oLock) { m_lstPlayed.Add(strName); }
		}
	}

	class SimpleAudioPlayerImplementation : ISimpleAudioPlayer
	{
		string m_strFile;

		public bool Load(string fileName)
		{
			if (string.IsNullOrEmpty(fileName))
				return false;
			m_strFile = fileName;
			return true;
		}

		public void Play()
		{
			if (m_strFile == null)
				throw new InvalidOperationException("No sound loaded.");
			CrossSimpleAudioPlayer.Record(m_strFile);
		}

		public void Dispose()
		{
			m_strFile = null;
		}
	}
}
