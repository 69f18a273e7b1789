/*
 * Tracks a timed ban for one username. BanPlayer sets the end fifteen minutes ahead, and IsBanned
 * reports the ban while that time lies in the future. A ban ends early when a file named after the
 * username exists in a Banned folder beside the assembly; that file is deleted and the end time is
 * moved a year back.
 */
using System;
using log4net;
using System.IO;
using System.Reflection;

namespace Ixlarix.GameManagement.Types
{
	public class BannedPlayer
	{
		#region Members

		private ILog logger;
		private string username;
		private DateTime banData;

		#endregion
		#region Properties
		public string Username
		{
			get { return username; }
			set { username = value; }
		}

		public DateTime BanData
		{
			get { return banData; }
			set { banData = value; }
		}

		/// <summary>
		/// Controlla se esiste il file per rimuovere il ban
		/// </summary>
		/// <returns></returns>
		private bool ExistUnlockFile()
		{
			try
			{
				string directory = "";
				directory = Path.GetDirectoryName(typeof(BannedPlayer).Assembly.Location);
				string bannedDirectory = Path.GetFullPath(directory + "\\Banned\\");
				directory = Path.GetFullPath(Path.Combine(bannedDirectory, this.username));

				if (!bannedDirectory.EndsWith(Path.DirectorySeparatorChar.ToString()))
				{
					bannedDirectory = bannedDirectory + Path.DirectorySeparatorChar;
				}

				// The trailing separator keeps a sibling such as Banned2 from passing this prefix
				// test; a username that resolves outside the folder, for example through .., gives
				// false.
				if (!directory.StartsWith(bannedDirectory, StringComparison.OrdinalIgnoreCase))
				{
					return false;
				}

				if (File.Exists( directory ) )
				{
					File.Delete( directory );
					RemoveBan();
					return true;
				}

				return false;

			}
			catch
			{
				// Any failure, such as a delete that is refused, counts as no unlock file, so the
				// ban stays in force.
				return false;
			}

		}
		#endregion
		#region Public method

		public bool IsBanned()
		{
			if (BanData > DateTime.Now)
			{
				return !ExistUnlockFile();
			}
			else
			{
				RemoveBan();
				return false;	
			}
		}
		
		public void BanPlayer()
		{
			banData = DateTime.Now.AddMinutes(15);
		}
		
		public void RemoveBan()
		{
			this.banData = DateTime.Now.AddYears(-1);
		}
		
		public void Destroy() //IDestroy Members
		{
				
		}

		#endregion
		#region Constructors

		public BannedPlayer(string username)
		{
			logger = LogManager.GetLogger(this.GetType());
			this.username = username;
		}

		#endregion
	}
}
