-- LorraNor database: the tables and columns that the SQL of 002 (Gateways/), 003, 005 and 006
-- reads and writes. Load it with db/start.sh (server run with lower_case_table_names=1, since the
-- code writes the same table in several letter cases). Every statement can run again on a loaded
-- database.
CREATE DATABASE IF NOT EXISTS lorranor CHARACTER SET utf8mb4;
USE lorranor;

-- 002 GameDataGateway, GameStatisticsDataGateway
CREATE TABLE IF NOT EXISTS games (
  GameID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  GameName varchar(255) NOT NULL,
  Description varchar(255) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS stats_current (
  GameID int NOT NULL PRIMARY KEY,
  CurrentMatchesCount int NOT NULL DEFAULT 0,
  CurrentUsersCount int NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS stats_hourly (
  GameID int NOT NULL,
  Date datetime NOT NULL,
  TwoPlayersMatchCreated int NOT NULL DEFAULT 0,
  ThreePlayersMatchCreated int NOT NULL DEFAULT 0,
  FourPlayersMatchCreated int NOT NULL DEFAULT 0,
  TwoPlayersMatchStarted int NOT NULL DEFAULT 0,
  ThreePlayersMatchStarted int NOT NULL DEFAULT 0,
  FourPlayersMatchStarted int NOT NULL DEFAULT 0,
  TwoPlayersMatchCompleted int NOT NULL DEFAULT 0,
  ThreePlayersMatchCompleted int NOT NULL DEFAULT 0,
  FourPlayersMatchCompleted int NOT NULL DEFAULT 0,
  UsersConnected int NOT NULL DEFAULT 0,
  UsersDisconnected int NOT NULL DEFAULT 0,
  PRIMARY KEY (GameID, Date)
);

-- 002 PlayerDataGateway (userstats*) and TresettePlayerDataGateway (tblstats*): one row per game
-- and user; FidelityIndex and SuspentionMatchIndex are read as float.
CREATE TABLE IF NOT EXISTS userstats (
  GameID int NOT NULL,
  UserId int NOT NULL,
  Username varchar(255) NOT NULL DEFAULT '',
  MatchPlayedCount int NOT NULL DEFAULT 0,
  WonMatchCount int NOT NULL DEFAULT 0,
  LostMatchCount int NOT NULL DEFAULT 0,
  Score float NOT NULL DEFAULT 0,
  AbandonCount int NOT NULL DEFAULT 0,
  TechnicalAbandonCount int NOT NULL DEFAULT 0,
  FidelityIndex float NOT NULL DEFAULT 0,
  SuspentionMatchIndex float NOT NULL DEFAULT 0,
  LastUpdateDate datetime NULL,
  PRIMARY KEY (GameID, UserId)
);
CREATE TABLE IF NOT EXISTS userstats_secondary LIKE userstats;
CREATE TABLE IF NOT EXISTS tblstats LIKE userstats;
CREATE TABLE IF NOT EXISTS tblstatssecondary LIKE userstats;

-- One row per game, user and day (Day is yyyymmdd text).
CREATE TABLE IF NOT EXISTS userstats_daily (
  GameID int NOT NULL,
  UserId int NOT NULL,
  Day varchar(8) NOT NULL,
  Username varchar(255) NOT NULL DEFAULT '',
  MatchPlayedCount int NOT NULL DEFAULT 0,
  WonMatchCount int NOT NULL DEFAULT 0,
  LostMatchCount int NOT NULL DEFAULT 0,
  Score float NOT NULL DEFAULT 0,
  AbandonCount int NOT NULL DEFAULT 0,
  TechnicalAbandonCount int NOT NULL DEFAULT 0,
  FidelityIndex float NOT NULL DEFAULT 0,
  SuspentionMatchIndex float NOT NULL DEFAULT 0,
  LastUpdateDate datetime NULL,
  Partners varchar(2000) NOT NULL DEFAULT '',
  PRIMARY KEY (GameID, UserId, Day)
);
CREATE TABLE IF NOT EXISTS userstats_secondary_daily LIKE userstats_daily;

-- Monthly hall of fame: the stats of a month, keyed by its first day.
CREATE TABLE IF NOT EXISTS userstats_archive (
  GameID int NOT NULL,
  UserId int NOT NULL,
  ArchiveDate datetime NOT NULL,
  Username varchar(255) NOT NULL DEFAULT '',
  MatchPlayedCount int NOT NULL DEFAULT 0,
  WonMatchCount int NOT NULL DEFAULT 0,
  LostMatchCount int NOT NULL DEFAULT 0,
  Score float NOT NULL DEFAULT 0,
  AbandonCount int NOT NULL DEFAULT 0,
  TechnicalAbandonCount int NOT NULL DEFAULT 0,
  FidelityIndex float NOT NULL DEFAULT 0,
  SuspentionMatchIndex float NOT NULL DEFAULT 0,
  LastUpdateDate datetime NULL,
  PRIMARY KEY (GameID, UserId, ArchiveDate)
);
CREATE TABLE IF NOT EXISTS userstats_secondary_archive LIKE userstats_archive;

-- Members (002, and 003's aspnet_Users: the same table). isadmin and ISHiddenObserver are 1 or 0.
CREATE TABLE IF NOT EXISTS aspnet_users (
  UserId int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ApplicationId int NOT NULL DEFAULT 0,
  UserName varchar(255) NOT NULL,
  LoweredUserName varchar(255) NOT NULL,
  IsAnonymous tinyint(1) NOT NULL DEFAULT 0,
  LastActivityDate datetime NULL,
  isadmin int NULL,
  ISHiddenObserver int NULL,
  KEY (LoweredUserName)
);
CREATE TABLE IF NOT EXISTS aspnet_profile_searchable (
  UserID int NOT NULL PRIMARY KEY,
  UserAccountStatus int NOT NULL DEFAULT 0
);
-- 003 MySqlProfileProvider: one column per property that ServerPlayerProfile reads (its name);
-- a member with no row reads the profile's defaults.
ALTER TABLE aspnet_profile_searchable
  ADD COLUMN IF NOT EXISTS FirstName varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS LastName varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS BirthDate datetime NULL,
  ADD COLUMN IF NOT EXISTS Gender int NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS City varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS PersonalStatus varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ZipCode varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Region varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Province varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Country varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Street varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS PhoneNumber varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS MobilePhoneNumber varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ColorEyes varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ColorHair varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Carattere varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Occupation varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Interests varchar(2000) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Signature varchar(2000) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS SignatureFormatted varchar(2000) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS PublicEmail varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS WebAddress varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS BlogAddress varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS PhotoUrl varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ProfileThumbnailUrl varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS AvatarUrl varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS MSNContact varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS SkypeContact varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS YahooContact varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ICQContact varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ShortDescription varchar(2000) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS TaxCode varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS SubscriptionDate datetime NULL,
  ADD COLUMN IF NOT EXISTS ExpirationDate datetime NULL,
  ADD COLUMN IF NOT EXISTS IsPublicFirstName tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicLastName tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicGender tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicBirthDate tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicPersonalStatus tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicCity tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicZipCode tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicProvince tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicRegion tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicCountry tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicStreet tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicPhoneNumber tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicMobilePhoneNumber tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicColorEyes tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicColorHair tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicCarattere tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicOccupation tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicMSNContact tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicSkypeContact tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicYahooContact tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS IsPublicICQContact tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS EnableOnlineStatus tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS EnableDisplayInMemberList tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS EnablePrivateMessages tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS EnableHtmlEmail tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS EnableEmail tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS EnableAvatar tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS EnableThreadTracking tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TotalPosts int NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS DateFormat varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Timezone double NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS ForceLogin tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS Language varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Theme varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ActivationKey varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS Visits int NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS ModerationLevel int NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS BannedUntil datetime NULL,
  ADD COLUMN IF NOT EXISTS LastActivityDate datetime NULL,
  ADD COLUMN IF NOT EXISTS EnablePostPreviewPopup varchar(255) NOT NULL DEFAULT '';
-- 003 MySqlMembershipProvider: a member's password, CalmeTec.Crypto.Encrypt of it as 006 keeps
-- tblUser's (MembershipPasswordFormat.Encrypted).
CREATE TABLE IF NOT EXISTS aspnet_membership (
  UserId int NOT NULL PRIMARY KEY,
  Password varchar(255) NOT NULL,
  Email varchar(255) NOT NULL DEFAULT '',
  CreateDate datetime NOT NULL,
  LastLoginDate datetime NULL
);
CREATE TABLE IF NOT EXISTS community_user_friends (
  UserID int NOT NULL,
  FriendID int NOT NULL,
  PRIMARY KEY (UserID, FriendID)
);
CREATE TABLE IF NOT EXISTS community_user_blacklist (
  UserID int NOT NULL,
  BlackListedID int NOT NULL,
  PRIMARY KEY (UserID, BlackListedID)
);

-- Free users (006 DataGateway.User, and the Tressette gateway's user table). The dates are read
-- with (DateTime) casts, so they are never NULL. LoweredUsername is what the Tressette gateway
-- looks users up by.
CREATE TABLE IF NOT EXISTS tblUser (
  UserID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Username varchar(255) NOT NULL,
  Password varchar(255) NOT NULL DEFAULT '',
  IsAdmin int NOT NULL DEFAULT 0,
  IsHiddenObserver int NOT NULL DEFAULT 0,
  Email varchar(255) NOT NULL DEFAULT '',
  PasswordQuestion varchar(255) NOT NULL DEFAULT '',
  PasswordAnswer varchar(255) NOT NULL DEFAULT '',
  AccountStatus int NOT NULL DEFAULT 0,
  SendEmailNotify int NOT NULL DEFAULT 0,
  LastLoginDate datetime NOT NULL,
  LastActivityDate datetime NOT NULL,
  LastLockoutDate datetime NOT NULL,
  CreationDate datetime NOT NULL,
  AvatarURL varchar(255) NOT NULL DEFAULT '',
  PhotoURL varchar(255) NOT NULL DEFAULT '',
  ActivationCode varchar(255) NOT NULL DEFAULT '',
  LoweredUsername varchar(255) AS (LOWER(Username)) VIRTUAL,
  KEY (Username)
);
-- Profile of a free user (006 DataGateway.UserProfile; Gender 0 not set, 1 male, 2 female).
CREATE TABLE IF NOT EXISTS tbluserprofile (
  UserID int NOT NULL PRIMARY KEY,
  UserAccountStatus int NOT NULL DEFAULT 0,
  Gender int NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS tbluserfriends LIKE community_user_friends;
CREATE TABLE IF NOT EXISTS tbluserblacklist LIKE community_user_blacklist;

-- 002 MatchDataGateway: stored matches and their seats.
CREATE TABLE IF NOT EXISTS `match` (
  MatchID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  GameID int NOT NULL,
  Date datetime NOT NULL,
  MatchStatus int NOT NULL DEFAULT 0,
  Model longtext NULL,
  MatchType int NOT NULL DEFAULT 0,
  MatchSetType int NOT NULL DEFAULT 0,
  MatchName varchar(255) NOT NULL DEFAULT ''
);
-- match holds no UserId (the seats are in playersinmatch): with one, the stored matches' join
-- named an ambiguous column. Dropped here from a database made before.
ALTER TABLE `match` DROP COLUMN IF EXISTS UserId;
CREATE TABLE IF NOT EXISTS playersinmatch (
  UserId int NOT NULL,
  MatchID int NULL,
  TablePosition int NULL,
  RoleId int NULL,
  KEY (MatchID),
  KEY (UserId)
);
-- Read by column position: 1 the match, 2 the seat, 3 the room.
CREATE TABLE IF NOT EXISTS TblUserLeavedMatch (
  UserId varchar(255) NOT NULL PRIMARY KEY,
  LastMatchID varchar(36) NOT NULL,
  LastPosition int NOT NULL DEFAULT 0,
  Room varchar(36) NOT NULL DEFAULT ''
);
-- Read by column position: 1 the stats text.
CREATE TABLE IF NOT EXISTS TblLocalStats (
  Username varchar(255) NOT NULL,
  LocalStats longtext NOT NULL,
  KEY (Username)
);

CREATE TABLE IF NOT EXISTS tblsponsor (
  sponsorID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Nome varchar(255) NOT NULL DEFAULT '',
  Descrizione varchar(1000) NOT NULL DEFAULT '',
  ImagePath varchar(255) NOT NULL DEFAULT '',
  WebsiteLink varchar(255) NOT NULL DEFAULT '',
  Ordine int NOT NULL DEFAULT 0,
  Attivo int NOT NULL DEFAULT 1
);
-- Read by column position: LevelID, MaxPoints, male name, female name.
CREATE TABLE IF NOT EXISTS TblLevel (
  LevelID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  MaxPoints int NOT NULL,
  MaleName varchar(255) NOT NULL,
  FemaleName varchar(255) NOT NULL
);
-- Membership expiry (ScadenzaData is yyyymmdd text).
CREATE TABLE IF NOT EXISTS TblSocio (
  userid int NOT NULL PRIMARY KEY,
  ScadenzaData varchar(8) NOT NULL
);
-- Trial guests by disk serial.
CREATE TABLE IF NOT EXISTS aspnet_serials (
  aspnet_serialsID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  SerialNumber varchar(255) NOT NULL,
  SerialNumberPhysical varchar(255) NOT NULL DEFAULT '',
  FirstAccessData datetime NULL,
  LastAccessData datetime NULL,
  AccessTimes int NOT NULL DEFAULT 0,
  BanData datetime NULL,
  BanDays int NOT NULL DEFAULT 0,
  Status int NOT NULL DEFAULT 0,
  Username varchar(255) NOT NULL DEFAULT '',
  Email varchar(255) NOT NULL DEFAULT '',
  Abandon int NOT NULL DEFAULT 0,
  KEY (SerialNumber),
  KEY (Username)
);
CREATE TABLE IF NOT EXISTS payment (
  PaymentID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PaymentDate datetime NOT NULL,
  Amount float NOT NULL DEFAULT 0,
  SubscriptionType int NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS userpayments (
  UserId int NOT NULL,
  PaymentID int NOT NULL,
  PRIMARY KEY (UserId, PaymentID)
);

-- 003 VelveMex.Providers
CREATE TABLE IF NOT EXISTS aspnet_Applications (
  ApplicationId int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ApplicationName varchar(255) NOT NULL,
  LoweredApplicationName varchar(255) NOT NULL,
  Description varchar(255) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS aspnet_Roles (
  RoleId int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ApplicationId int NOT NULL,
  RoleName varchar(255) NOT NULL,
  LoweredRoleName varchar(255) NOT NULL
);
CREATE TABLE IF NOT EXISTS aspnet_UsersInRoles (
  UserId int NOT NULL,
  RoleId int NOT NULL,
  KEY (UserId),
  KEY (RoleId)
);
CREATE TABLE IF NOT EXISTS aspnet_WebEvent_Events (
  EventId varchar(36) NOT NULL PRIMARY KEY,
  EventTimeUtc datetime NOT NULL,
  EventTime datetime NOT NULL,
  EventType varchar(255) NOT NULL,
  EventSequence bigint NOT NULL,
  EventOccurrence bigint NOT NULL,
  EventCode int NOT NULL,
  EventDetailCode int NOT NULL,
  Message text NULL,
  ApplicationPath varchar(255) NULL,
  ApplicationVirtualPath varchar(255) NULL,
  MachineName varchar(255) NOT NULL DEFAULT '',
  RequestUrl text NULL,
  ExceptionType varchar(255) NULL,
  Details text NULL
);

-- 005 FenbeBex: tournaments. Dates are yyyymmdd text, as CalmeTec.DBFunctions.FormatData writes
-- them.
CREATE TABLE IF NOT EXISTS TblTorneo (
  TorneoID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Descrizione varchar(255) NOT NULL DEFAULT '',
  TorneoInizioData varchar(8) NOT NULL DEFAULT '',
  TorneoInizioOra varchar(10) NOT NULL DEFAULT '',
  TorneoFineData varchar(8) NOT NULL DEFAULT '',
  TorneoFineOra varchar(10) NOT NULL DEFAULT '',
  PartecipantiNumero int NOT NULL DEFAULT 0,
  TurniNumero int NOT NULL DEFAULT 0,
  Turno1ClassAvursa int NOT NULL DEFAULT 0,
  Turno2ClassAvursa int NOT NULL DEFAULT 0,
  NCG int NOT NULL DEFAULT 0,
  NMT int NOT NULL DEFAULT 0,
  TorneoTipologia int NOT NULL DEFAULT 0,
  Stato int NOT NULL DEFAULT 0,
  Username varchar(255) NOT NULL DEFAULT '',
  DurataTurno int NOT NULL DEFAULT 120,
  MassimoPartecipanti int NOT NULL DEFAULT 0,
  TimeLessFourCards int NOT NULL DEFAULT 0,
  TimeLessTenCards int NOT NULL DEFAULT 0,
  TimeMoreTenCards int NOT NULL DEFAULT 0
);
-- Scoring tables: the bands of one table share its PunteggioID (TblTorneo.NMT names it); NMT
-- here is the number of hands played.
CREATE TABLE IF NOT EXISTS TblTorneoPunteggio (
  PunteggioID int NOT NULL,
  Nome varchar(255) NOT NULL DEFAULT '',
  NMT int NOT NULL DEFAULT 0,
  PunteggioValoreMin int NOT NULL,
  PunteggioValoreMax int NOT NULL,
  PunteggioVittoria int NOT NULL,
  PunteggioSconfitta int NOT NULL,
  KEY (PunteggioID)
);
CREATE TABLE IF NOT EXISTS TblTorneoTurno (
  TurnoID int NOT NULL,
  TorneoID int NOT NULL,
  TurnoConcluso int NOT NULL DEFAULT 0,
  TurnoTipo varchar(20) NOT NULL DEFAULT '',
  CoppieSXTavolo text NULL,
  CoppieDXTavolo text NULL,
  TurnoData varchar(8) NOT NULL DEFAULT '',
  CarteUguali int NOT NULL DEFAULT 0,
  PRIMARY KEY (TorneoID, TurnoID)
);
CREATE TABLE IF NOT EXISTS TblTorneoSfida (
  SfidaID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TorneoID int NOT NULL,
  Turno int NOT NULL,
  SfidaNumero int NOT NULL,
  TavoloNumero int NOT NULL DEFAULT 0,
  Girone int NOT NULL DEFAULT 0,
  Coppia1Numero int NOT NULL DEFAULT 0,
  Coppia2Numero int NOT NULL DEFAULT 0,
  Coppia1Risultato int NOT NULL DEFAULT 0,
  Coppia2Risultato int NOT NULL DEFAULT 0,
  SfidaData varchar(8) NOT NULL DEFAULT '',
  SfidaOra varchar(10) NOT NULL DEFAULT '',
  Stato int NOT NULL DEFAULT 0,
  KEY (TorneoID, Turno)
);
CREATE TABLE IF NOT EXISTS TblTorneoCoppia (
  CoppiaID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CoppiaNumerazione int NOT NULL DEFAULT 0,
  TorneoID int NOT NULL,
  Partecipante1ID int NOT NULL DEFAULT 0,
  Partecipante2ID int NOT NULL DEFAULT 0,
  Confermato int NOT NULL DEFAULT 0,
  TurnoID int NOT NULL DEFAULT 0,
  KEY (TorneoID)
);
CREATE TABLE IF NOT EXISTS TblTorneoPartecipante (
  PartecipanteID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TorneoID int NOT NULL,
  AssociatoID int NOT NULL DEFAULT 0,
  SocioProposto varchar(255) NOT NULL DEFAULT '',
  Punteggio int NOT NULL DEFAULT 0,
  Risultato int NOT NULL DEFAULT 0,
  KEY (TorneoID)
);
-- Standings: CoppiaID holds the pair's CoppiaNumerazione.
CREATE TABLE IF NOT EXISTS TblTorneoClassificaPosizione (
  TorneoID int NOT NULL,
  Turno int NOT NULL,
  Girone int NOT NULL DEFAULT 0,
  CoppiaID int NOT NULL,
  Punteggio int NOT NULL DEFAULT 0,
  Risultato int NOT NULL DEFAULT 0,
  PartiteGiocate int NOT NULL DEFAULT 0,
  PartiteVinte int NOT NULL DEFAULT 0,
  PartiteVinteTav int NOT NULL DEFAULT 0,
  PartitePareggiate int NOT NULL DEFAULT 0,
  PartitePerse int NOT NULL DEFAULT 0,
  KEY (TorneoID, Turno, CoppiaID)
);
CREATE TABLE IF NOT EXISTS TblTorneoTurnoClassifica (
  TorneoTurnoClassificaID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TorneoID int NOT NULL,
  TurnoID int NOT NULL,
  UserID int NOT NULL,
  Punteggio int NOT NULL DEFAULT 0,
  Risultato int NOT NULL DEFAULT 0,
  TorneoNome varchar(255) NOT NULL DEFAULT '',
  TorneoStartData varchar(8) NOT NULL DEFAULT '',
  KEY (TorneoID),
  KEY (UserID)
);
CREATE TABLE IF NOT EXISTS TblTorneoBan (
  TorneoBanID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Username varchar(255) NOT NULL
);
-- Two players who may not sit at one table of Room ('tutte': every room) between two dates.
CREATE TABLE IF NOT EXISTS TblMatchBlackList (
  MatchBlackListID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Username1 varchar(255) NOT NULL,
  Username2 varchar(255) NOT NULL,
  FromData varchar(8) NOT NULL,
  ToData varchar(8) NOT NULL,
  Room varchar(255) NOT NULL DEFAULT ''
);

-- The account the programs and tests connect with (see README: connection strings).
CREATE USER IF NOT EXISTS 'lorranor'@'localhost' IDENTIFIED BY 'lorranor';
CREATE USER IF NOT EXISTS 'lorranor'@'127.0.0.1' IDENTIFIED BY 'lorranor';
GRANT ALL PRIVILEGES ON lorranor.* TO 'lorranor'@'localhost';
GRANT ALL PRIVILEGES ON lorranor.* TO 'lorranor'@'127.0.0.1';
