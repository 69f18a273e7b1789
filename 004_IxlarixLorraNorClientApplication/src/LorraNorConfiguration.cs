namespace Ixlarix.LorraNor.ClientApplication
{
	using System;
	using System.ComponentModel;
	using System.Drawing;
	using System.Data;

	using System.Windows.Forms;

	using Ixlarix.LorraNor.OtherCards;
	using Microsoft.Win32;
	using log4net;

	public class LorraNorConfiguration
	{
		/// <summary>
		/// Dato utente
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_USERNAME = @"Software\LorraNor.it\LorraNor\General\Username";
		/// <summary>
		/// Dato utente
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_PASSWORD = @"Software\LorraNor.it\LorraNor\General\Password";
		/// <summary>
		/// Dato visualizzazione carte
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_CARDDIMENSION = @"Software\LorraNor.it\LorraNor\General\CardDimension";
		/// <summary>
		/// Dato visualizzazione carte
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_FONTNAME = @"Software\LorraNor.it\LorraNor\General\FontName";
		/// <summary>
		/// Dato visualizzazione carte
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_FONTCOLOR = @"Software\LorraNor.it\LorraNor\General\FontColor";
		/// <summary>
		/// Dato visualizzazione carte
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_FONTDIMENSION = @"Software\LorraNor.it\LorraNor\General\FontDimension";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_TRILL = @"Software\LorraNor.it\LorraNor\Sounds\Trill";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_YOURTURN = @"Software\LorraNor.it\LorraNor\Sounds\YourTurn";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_POZZETTO = @"Software\LorraNor.it\LorraNor\Sounds\Pozzetto";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_PINELLA = @"Software\LorraNor.it\LorraNor\Sounds\Pinella";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_BURRACO = @"Software\LorraNor.it\LorraNor\Sounds\Burraco";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_WRONGMOVE = @"Software\LorraNor.it\LorraNor\Sounds\WrongMove";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_STARTSET = @"Software\LorraNor.it\LorraNor\Sounds\StartSet";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_ENDSET = @"Software\LorraNor.it\LorraNor\Sounds\EndSet";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_WINNERS = @"Software\LorraNor.it\LorraNor\Sounds\Winners";
		/// <summary>
		/// Dato per abilitazione suoni
		/// </summary>
		private const string HCKU_SOFTWARE_SOUNDS_LOOSERS = @"Software\LorraNor.it\LorraNor\Sounds\Loosers";
		/// <summary>
		/// Dato per abilitazione emoticons
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_EMOTICONS = @"Software\LorraNor.it\LorraNor\General\Emoticons";
		/// <summary>
		/// Dato accettazzione licenza
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_LICENSEACCEPTED = @"Software\LorraNor.it\LorraNor\General\LicenseAcceptedNew";
		/// <summary>
		/// Dato per auto connessione
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_CONNECTED = @"Software\LorraNor.it\LorraNor\General\Connected";
		/// <summary>
		/// Dato per visualizzazione d'avvio
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_SHOWTODAY = @"Software\LorraNor.it\LorraNor\General\ShowToday";
		/// <summary>
		/// Dato id ultima partita
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_LASTID = @"Software\LorraNor.it\LorraNor\General\LastID";
		/// <summary>
		/// Dato per chat privata
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_USERPRIVATEMESSAGE = @"Software\LorraNor.it\LorraNor\General\UserPrivateChat";
		/// <summary>
		/// Dato per carte altri
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_OTHERCARDSTYPE = @"Software\LorraNor.it\LorraNor\General\OtherCardsType";
		/// <summary>
		/// Dato per colore del mio lato
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_OWNSIDECOLOR = @"Software\LorraNor.it\LorraNor\General\OwnSideColor";
		/// <summary>
		/// Dato per sezione socio
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_SOCIOCOMPILED = @"Software\LorraNor.it\LorraNor\General\SocioCompiled";
		/// <summary>
		/// Dato per sezione socio
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_SOCIOCOMPILEDFAILEDTIMES = @"Software\LorraNor.it\LorraNor\General\SocioCompiledFailedTimes";
		/// <summary>
		/// Dato per background immagine
		/// </summary>
		private const string HCKU_SOFTWARE_GENERAL_BACKGROUNDIMAGE = @"Software\LorraNor.it\LorraNor\General\BackgroundImage";
		
		private const string HCKU_SOFTWARE_GENERAL_BACKGROUNDIMAGETHEME = @"Software\LorraNor.it\LorraNor\General\BackgroundImageTheme";

		/// <summary>
		/// Restituisce lo username utente
		/// </summary>
		public static string Username
		{
			get
			{
				string retValue = string.Empty;
				try
				{
					retValue = (string)Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_USERNAME, string.Empty);
				}
				catch
				{

				}
				return retValue;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_USERNAME, value);
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce la password utente
		/// </summary>
		public static string Password
		{
			get
			{
				string retValue = string.Empty;
				try
				{
					retValue = (string)Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_PASSWORD, string.Empty);
				}
				catch
				{

				}
				return retValue;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_PASSWORD, value);
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Dimensione carte da visualizzare
		/// </summary>
		public static CardDimension DefaultCardDimension
		{
			get
			{
				return LorraNorConfiguration.defaultCardDimension;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_CARDDIMENSION, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.defaultCardDimension = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Font name
		/// </summary>
		public static string FontName
		{
			get
			{
				return LorraNorConfiguration.fontName;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_FONTNAME, value, RegistryValueKind.String);
					LorraNorConfiguration.fontName = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Font color
		/// </summary>
		public static string FontColor
		{
			get
			{
				return LorraNorConfiguration.fontColor;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_FONTCOLOR, value, RegistryValueKind.String);
					LorraNorConfiguration.fontColor = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Font dimension
		/// </summary>
		public static float FontDimension
		{
			get
			{
				return LorraNorConfiguration.fontDimension;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_FONTDIMENSION, Convert.ToString(value), RegistryValueKind.String);
					LorraNorConfiguration.fontDimension = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se a inizio partita deve partire il suono  di micro trillo
		/// </summary>
		public static bool TrillSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.trillSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_TRILL, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.trillSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se deve partire suono di turno iniziato
		/// </summary>
		public static bool YourTurnSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.yourTurnSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_YOURTURN, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.yourTurnSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se devono partire suoni nel caso di pozzetto
		/// </summary>
		public static bool PozzettoSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.pozzettoSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_POZZETTO, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.pozzettoSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se devono partire suoni nel caso di pinella
		/// </summary>
		public static bool PinellaSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.pinellaSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_PINELLA, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.pinellaSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se devono partire suoni nel caso di burraco
		/// </summary>
		public static bool BurracoSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.burracoSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_BURRACO, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.burracoSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se devono partire suoni nel caso di wrong move
		/// </summary>
		public static bool WrongMoveSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.wrongMoveSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_WRONGMOVE, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.wrongMoveSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se devono partire suoni nel caso di inizio set
		/// </summary>
		public static bool StartSetSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.startSetSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_STARTSET, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.startSetSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se devono partire suoni nel caso di fine set
		/// </summary>
		public static bool EndSetSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.endSetSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_ENDSET, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.endSetSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se devono partire suoni nel caso di vincitori
		/// </summary>
		public static bool WinnersSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.winnersSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_WINNERS, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.winnersSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se devono partire suoni nel caso di perdenti
		/// </summary>
		public static bool LoosersSoundEnabled
		{
			get
			{
				return LorraNorConfiguration.loosersSoundEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_LOOSERS, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.loosersSoundEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se attiva gli emoticons
		/// </summary>
		public static bool EmoticonsEnabled
		{
			get
			{
				return LorraNorConfiguration.emoticonsEnabled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_EMOTICONS, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.emoticonsEnabled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se l'utente ha accettato le condizioni di licenza
		/// </summary>
		public static bool LicenseAccepted
		{
			get
			{
				return LorraNorConfiguration.licenseAccepted;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_LICENSEACCEPTED, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.licenseAccepted = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione se l'utente è connesso automaticamente al server
		/// </summary>
		public static bool Connected
		{
			get
			{
				return LorraNorConfiguration.connected;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_CONNECTED, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.connected = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'indicazione all'utente di mostrare la scheda d'inizio
		/// </summary>
		public static bool ShowToday
		{
			get
			{
				return LorraNorConfiguration.showToday;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_SHOWTODAY, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.showToday = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce l'ID dell'ultima partita trattata
		/// </summary>
		public static Guid LastID
		{
			get
			{
				return LorraNorConfiguration.lastID;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_LASTID, value.ToString(), RegistryValueKind.String);
					LorraNorConfiguration.lastID = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce se la chat privata è permessa
		/// </summary>
		public static bool UserPrivateMessage
		{
			get
			{
				return LorraNorConfiguration.userPrivateMessage;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_USERPRIVATEMESSAGE, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.userPrivateMessage = value;
				}
				catch
				{

				}
			}
		}

		/// <summary>
		/// Restituisce il tipo di carte di altri giocatori
		/// </summary>
		public static OtherCardsType OtherCardsType
		{
			get
			{
				return LorraNorConfiguration.otherCardsType;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_OTHERCARDSTYPE, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.otherCardsType = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce il colore del mio lato
		/// </summary>
		public static OwnSideColorEnum OwnSideColor
		{
			get
			{
				return LorraNorConfiguration.ownSideColor;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_OWNSIDECOLOR, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.ownSideColor = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce se la sezione Socio è compilata
		/// </summary>
		public static bool SocioCompiled
		{
			get
			{
				return LorraNorConfiguration.socioCompiled;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_SOCIOCOMPILED, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.socioCompiled = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce la volta che la sezione socio non è stata compilata correttamente
		/// </summary>
		public static int SocioCompiledFailedTimes
		{
			get
			{
				return LorraNorConfiguration.socioCompiledFailedTimes;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_SOCIOCOMPILEDFAILEDTIMES, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.socioCompiledFailedTimes = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Restituisce se debba essere visualizzato il background immagine
		/// </summary>
		public static bool BackgroundImage
		{
			get
			{
				return LorraNorConfiguration.backgroundImage;
			}
			set
			{
				try
				{
					Registry.CurrentUser.SetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_BACKGROUNDIMAGE, Convert.ToInt32(value), RegistryValueKind.DWord);
					LorraNorConfiguration.backgroundImage = value;
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Dimensione carte da visualizzare
		/// </summary>
		private static CardDimension defaultCardDimension = CardDimension.Small;
		/// <summary>
		/// Font name
		/// </summary>
		private static string fontName = "Tahoma";
		/// <summary>
		/// Font color
		/// </summary>
		private static string fontColor = "#000000";
		/// <summary>
		/// Font dimension
		/// </summary>
		private static float fontDimension = 11.25f;
		/// <summary>
		/// Trill sound enabled
		/// </summary>
		private static bool trillSoundEnabled = true;
		/// <summary>
		/// Your turn sound enabled
		/// </summary>
		private static bool yourTurnSoundEnabled = true;
		/// <summary>
		/// Pozzetto sound enabled
		/// </summary>
		private static bool pozzettoSoundEnabled = true;
		/// <summary>
		/// Pinella sound enabled
		/// </summary>
		private static bool pinellaSoundEnabled = true;
		/// <summary>
		/// Burraco sound enabled
		/// </summary>
		private static bool burracoSoundEnabled = true;
		/// <summary>
		/// Wrong move sound enabled
		/// </summary>
		private static bool wrongMoveSoundEnabled = true;
		/// <summary>
		/// StartSet sound enabled
		/// </summary>
		private static bool startSetSoundEnabled = true;
		/// <summary>
		/// EndSet sound enabled
		/// </summary>
		private static bool endSetSoundEnabled = true;
		/// <summary>
		/// Winners sound enabled
		/// </summary>
		private static bool winnersSoundEnabled = true;
		/// <summary>
		/// Loosers sound enabled
		/// </summary>
		private static bool loosersSoundEnabled = true;
		/// <summary>
		/// Emoticons
		/// </summary>
		private static bool emoticonsEnabled = true;
		/// <summary>
		/// License accepted
		/// </summary>
		private static bool licenseAccepted = false;
		/// <summary>
		/// Is connected
		/// </summary>
		private static bool connected = false;
		/// <summary>
		/// Show today
		/// </summary>
		private static bool showToday = true;
		/// <summary>
		/// Last ID
		/// </summary>
		private static Guid lastID = Guid.Empty;
		/// <summary>
		/// User private message enabled
		/// </summary>
		private static bool userPrivateMessage = true;
		/// <summary>
		/// Tipo carte altri
		/// </summary>
		private static OtherCardsType otherCardsType = default(OtherCardsType);
		/// <summary>
		/// Colore del mio lato
		/// </summary>
		private static OwnSideColorEnum ownSideColor = OwnSideColorEnum.Green;
		/// <summary>
		/// Restituisce se la sezione Socio è compilata
		/// </summary>
		private static bool socioCompiled = false;
		/// <summary>
		/// Restituisce la volta che la sezione socio non è stata compilata correttamente
		/// </summary>
		private static int socioCompiledFailedTimes = 1;
		/// <summary>
		/// Restituisce se debba essere visualizzato il background immagine
		/// </summary>
		private static bool backgroundImage = true;
		/// <summary>
		/// Tema background immagine
		/// </summary>
		private static string backgroundImageTheme = "";

		/// <summary>
		/// Legge la configurazione da registro di sistema
		/// </summary>
		public static void ReadConfiguration()
		{
			try
			{
				LorraNorConfiguration.defaultCardDimension = (CardDimension)Convert.ToInt32(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_CARDDIMENSION, CardDimension.Small));
				LorraNorConfiguration.fontName = (string)Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_FONTNAME, "Tahoma");
				LorraNorConfiguration.fontColor = (string)Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_FONTCOLOR, "#000000");
				LorraNorConfiguration.fontDimension = Convert.ToSingle(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_FONTDIMENSION, 11.25f));

				LorraNorConfiguration.trillSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_TRILL, true));
				LorraNorConfiguration.yourTurnSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_YOURTURN, true));
				LorraNorConfiguration.pozzettoSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_POZZETTO, true));
				LorraNorConfiguration.pinellaSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_PINELLA, true));
				LorraNorConfiguration.burracoSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_BURRACO, true));
				LorraNorConfiguration.wrongMoveSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_WRONGMOVE, true));
				LorraNorConfiguration.startSetSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_STARTSET, true));
				LorraNorConfiguration.endSetSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_ENDSET, true));
				LorraNorConfiguration.winnersSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_WINNERS, true));
				LorraNorConfiguration.loosersSoundEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_SOUNDS_LOOSERS, true));
				LorraNorConfiguration.emoticonsEnabled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_EMOTICONS, true));

				LorraNorConfiguration.licenseAccepted = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_LICENSEACCEPTED, false));
				LorraNorConfiguration.connected = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_CONNECTED, false));
				LorraNorConfiguration.showToday = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_SHOWTODAY, true));
				LorraNorConfiguration.LastID = new Guid(Convert.ToString(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_LASTID, Guid.Empty)));
				LorraNorConfiguration.userPrivateMessage = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_USERPRIVATEMESSAGE, true));
				LorraNorConfiguration.otherCardsType = (OtherCardsType)Convert.ToInt32(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_OTHERCARDSTYPE, 0));
				LorraNorConfiguration.ownSideColor = (OwnSideColorEnum)Convert.ToInt32(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_OWNSIDECOLOR, 0));
				LorraNorConfiguration.socioCompiled = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_SOCIOCOMPILED, false));
				LorraNorConfiguration.socioCompiledFailedTimes = Convert.ToInt32(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_SOCIOCOMPILEDFAILEDTIMES, 1));
				LorraNorConfiguration.backgroundImage = Convert.ToBoolean(Registry.CurrentUser.GetValue(LorraNorConfiguration.HCKU_SOFTWARE_GENERAL_BACKGROUNDIMAGE, true));
			}
			catch (Exception exc)
			{
				LorraNorConfiguration.defaultCardDimension = CardDimension.Small;
				LorraNorConfiguration.fontName = "Tahoma";
				LorraNorConfiguration.fontColor = "#000000";
				LorraNorConfiguration.fontDimension = 11.25f;
				LorraNorConfiguration.trillSoundEnabled = true;
				LorraNorConfiguration.yourTurnSoundEnabled = true;
				LorraNorConfiguration.pozzettoSoundEnabled = true;
				LorraNorConfiguration.pinellaSoundEnabled = true;
				LorraNorConfiguration.burracoSoundEnabled = true;
				LorraNorConfiguration.wrongMoveSoundEnabled = true;
				LorraNorConfiguration.startSetSoundEnabled = true;
				LorraNorConfiguration.endSetSoundEnabled = true;
				LorraNorConfiguration.winnersSoundEnabled = true;
				LorraNorConfiguration.loosersSoundEnabled = true;
				LorraNorConfiguration.emoticonsEnabled = true;
				LorraNorConfiguration.licenseAccepted = false;
				LorraNorConfiguration.connected = false;
				LorraNorConfiguration.showToday = true;
				LorraNorConfiguration.lastID = Guid.Empty;
				LorraNorConfiguration.userPrivateMessage = true;
			}
		}
	}
}
