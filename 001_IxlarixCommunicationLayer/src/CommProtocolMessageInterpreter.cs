using System;
using System.Text.RegularExpressions;

using Ixlarix.CommunicationLayer.Client;
using Ixlarix.CommunicationLayer.Server;

namespace Ixlarix.CommunicationLayer
{
    /// <summary>
    /// Contiene le funzionalità per effettuare l'interpretazione della lingua del
    /// Comunict Protocol
    /// </summary>
    public class CommProtocolMessageInterpreter
    {
        #region " Match Compiled regular expressions "

        static Regex reId = new Regex("<id>(?<id>.+)</id>",RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reMatchGuid = new Regex("<MatchGuid>(?<MatchGuid>.+)</MatchGuid>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
        
        static Regex rePosition = new Regex("<Position>(?<Position>.+)</Position>", RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reIsAdmin = new Regex("<ia>(?<isAdmin>.+)</ia>", 
            RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reIsHiddenObserver = new Regex("<iho>(?<isHiddenObserver>.+)</iho>",
            RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reRole = new Regex("<ro>(?<role>.+)</ro>",
            RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reUser = new Regex("<usr id=\"(?<userId>[a-z0-9]+)\" ia=(?<isAdmin>[^<]+) iho=(?<isHiddenObserver>[^<]+) r=(?<role>[^<]+)>" +
            "(?<userName>[^<]+)</usr>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
        
        static Regex reUserId = new Regex("<id>(?<userId>.+)</id>",
                            RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reUsername = new Regex("<un>(?<username>.+)</un>",
                                    RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex rePassword = new Regex("<pw>(?<password>.+)</pw>",
                RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reMetadata = new Regex("<meta>(?<metadata>.+)</meta>",
            RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reChannel = new Regex("<cha id=\"(?<channelId>[a-z0-9]+)\">" +
            "(?<channelName>[^<]+)</cha>", RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reChannelId = new Regex("<id>(?<channelId>.+)</id>",RegexOptions.Compiled | RegexOptions.IgnoreCase);
        
        static Regex reChannelName = new Regex("<cn>(?<channelName>.+)</cn>", RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reSession = new Regex("<ses id=\"(?<sessionId>[a-z0-9]+)\">(?<sessionName>[^<]+)</ses>",
            RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reSessionId = new Regex("<id>(?<sessionId>.+)</id>", RegexOptions.Compiled | RegexOptions.IgnoreCase);

        static Regex reSessionName = new Regex("<sn>(?<sessionName>.+)</sn>",
            RegexOptions.Compiled | RegexOptions.IgnoreCase);

        #endregion
        #region " CP -> Client message interpreter "

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce l'id
        /// di un utente connesso
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <param name="isHiddenObserver"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageUserConnected(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver, out UserRole role)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            role = UserRole.NormalUser;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.UserConnected)
            {
                
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver, out role);

                parseOk = true;
            }

            return parseOk;
        }

        public static bool ParseEventMessageUserConnected(IMessage message,
            out Guid userId, out string username, out string userMetadata, out bool isAdmin, out bool isHiddenObserver, out UserRole role)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            userMetadata = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            role = UserRole.NormalUser;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.UserConnected)
            {

                ParseUserDataWithMetadata(message.Body, out userId, out username, out userMetadata, out isAdmin, out isHiddenObserver, out role);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce l'id
        /// di un utente disconnesso
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <param name="isHiddenObserver"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageUserDisconnected(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver=false;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.UserDisconnected)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce
        /// l'id di un canale creato
        /// </summary>
        /// <param name="message"></param>
        /// <param name="channelId"></param>
        /// <param name="channelName"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageChannelCreated(IMessage message,
            out Guid channelId, out string channelName)
        {
            bool parseOk = false;

            channelId = Guid.Empty;

            channelName = string.Empty;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.ChannelCreated)
            {
                ParseChannelData(message.Body, out channelId, out channelName);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce
        /// l'id di un canale distrutto
        /// </summary>
        /// <param name="message"></param>
        /// <param name="channelId"></param>
        /// <param name="channelName"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageChannelDestroyed(IMessage message,
            out Guid channelId, out string channelName)
        {
            bool parseOk = false;

            channelId = Guid.Empty;

            channelName = string.Empty;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.ChannelDestroyed)
            {
                ParseChannelData(message.Body, out channelId, out channelName);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce
        /// l'id di un utente che è entrato in un canale
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageUserJoinedChannel(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.UserJoinedChannel)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce
        /// l'id di un utente che ha lasciato un canale
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageUserLeavedChannel(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.UserLeavedChannel)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce
        /// l'id di una sessione creata
        /// </summary>
        /// <param name="message"></param>
        /// <param name="sessionId"></param>
        /// <param name="sessionName"></param>
        /// <param name="sessionMetadata"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageSessionCreated(IMessage message,
            out Guid sessionId, out string sessionName, out string sessionMetadata)
        {
            bool parseOk = false;

            sessionId = Guid.Empty;

            sessionName = string.Empty;

            sessionMetadata = string.Empty;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.SessionCreated)
            {
                ParseSessionData(message.Body, out sessionId, out sessionName);

                ParseMetadata(message.Body, out sessionMetadata);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce
        /// l'id di una sessione distrutta
        /// </summary>
        /// <param name="message"></param>
        /// <param name="sessionId"></param>
        /// <param name="sessionName"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageSessionDestroyed(IMessage message,
            out Guid sessionId, out string sessionName)
        {
            bool parseOk = false;

            sessionId = Guid.Empty;

            sessionName = string.Empty;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.SessionDestroyed)
            {
                ParseSessionData(message.Body, out sessionId, out sessionName);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce
        /// l'id di un utente che è entrato in una sessione
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageUserJoinedSession(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.UserJoinedSession)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio Event proveniente dal Comunict Protocol e restituisce
        /// l'id di un utente che ha lasciato una sessione
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseEventMessageUserLeavedSession(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            if (message.Type == MessageTypes.Event &&
            message.Code == MessageCodes.UserLeavedSession)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        #endregion
        #region " CP -> Server message interpreter "

        /// <summary>
        /// Interpreta un messaggio di comando di un utente connesso e restituisce
        /// l'id di un utente
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <param name="isHiddenObserver"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseCommandMessageConnect(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.Connect)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        public static bool ParseCommandMessageConnect(IMessage message,
            out Guid userId, out string username, out string password)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            password = string.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.Connect)
            {
                ParseUserData(message.Body, out userId, out username, out password);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando di un utente disconnesso e restituisce
        /// l'id di un utente
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <param name="isHiddenObserver"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseCommandMessageDisconnect(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.Disconnect)
            {
                ParseUserData(message.Body,out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un mesaggio di comando per ricevere la lista degli utenti 
        /// connessi
        /// </summary>
        /// <param name="message"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseCommandMessageGetUsers(IMessage message)
        {
            bool parseOk = false;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.GetUsers)
            {
                parseOk = true;
            }

            return parseOk;
        }
        public static bool ParseCommandMessageLeavedMatch(IMessage message,out string Username)
        {
            bool parseOk = false;

            Username = string.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.LeavedMatch)
            {
                ParseUsername(message.Body, out Username);
                parseOk = true;
            }

            return parseOk;
        }

        public static bool ParseResponseMessageLeavedMatch(
        IMessage message, out Guid MatchGuid, out int Position)
        {
            bool parseOk = false;

            MatchGuid   = Guid.Empty;
            Position    = 0;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.LeavedMatch)
            {
                
                MatchCollection mcMatchGuid = reMatchGuid.Matches(message.Body);

                foreach (Match mIsHiddenObserver in mcMatchGuid)
                {
                    MatchGuid = new Guid(mIsHiddenObserver.Groups["MatchGuid"].Value);
                }
                
                
                MatchCollection mcPosition = rePosition.Matches(message.Body);

                foreach (Match mPosition in mcPosition)
                {
                    string MyPosition=mPosition.Groups["Position"].Value;
                    
                    switch (MyPosition)
                    {
                        case "1" :
                            Position= 1;
                            break;
                        case "2" :
                            Position = 2;
                            break;
                        case "3" :
                            Position = 3;
                            break;
                        case "4" :
                            Position = 4;
                            break;
                        default :
                            Position =0;
                            break;

                    }
                }

                parseOk = true;
            }

            return parseOk;
        }





        /// <summary>
        /// Interpreta un messaggio di risposta che contiene la lista
        /// degli utenti connessi al server
        /// </summary>
        /// <param name="message"></param>
        /// <param name="users"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageGetUsers(IMessage message,
            out UserCollection users)
        {
            bool parseOk = false;

            users = null;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetUsers)
            {
                users = new UserCollection();

                MatchCollection mc = reUser.Matches(message.Body);

                foreach (Match m in mc)
                {
                    Guid userId = new Guid(m.Groups["userId"].Value);

                    string username = Unescape(m.Groups["userName"].Value);

                    bool isAdmin = Convert.ToBoolean(m.Groups["isAdmin"].Value);

                    bool isHiddenObserver = Convert.ToBoolean(m.Groups["isHiddenObserver"].Value);

                    UserRole role = (UserRole)Convert.ToInt32(m.Groups["role"].Value);

                    ClientUser user = new ClientUser(userId, username, isAdmin,isHiddenObserver, role);

                    users.AddUser(user);
                }

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene la lista
        /// degli utenti connessi al server
        /// </summary>
        /// <param name="message"></param>
        /// <param name="users"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageGetUsers(IMessage message, out System.Collections.Generic.List<Guid> users)
        {
            bool parseOk = false;

            users = null;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetUsers)
            {
                users = new System.Collections.Generic.List<Guid>();

                MatchCollection mc = reUser.Matches(message.Body);

                foreach (Match m in mc)
                {
                    Guid userId = new Guid(m.Groups["userId"].Value);

                    users.Add(userId);
                }

                parseOk = true;
            }

            return parseOk;
        }


        /// <summary>
        /// Interpreta un messaggio di comando di un utente connesso e restituisce
        /// l'id di un utente
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseCommandMessageGetUserById(IMessage message, out Guid userId)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.GetUserById)
            {
                ParseId(message.Body, out userId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene le informazioni di
        /// un utente che ha lo specifico id
        /// </summary>
        /// <param name="message"></param>
        /// <param name="user"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageGetUserById(IMessage message,
            out ClientUser user)
        {
            bool parseOk = false;

            Guid userId = Guid.Empty;

            string username = string.Empty;

            user = null;

            bool isAdmin = false;

            bool isHiddenObserver = false;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetUserById)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                user = new ClientUser(userId, username,isAdmin, isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene le informazioni di
        /// un utente che ha lo specifico id
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <param name="isHiddenObserver"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageGetUserById(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetUserById)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando della l'utente connesso
        /// per sapere se un id di un utente è connesso
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseCommandMessageIsUserOnline(IMessage message, out Guid userId)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.IsUserOnline)
            {
                ParseId(message.Body, out userId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene l'informazione
        /// della connesione o meno di un utente
        /// </summary>
        /// <param name="message"></param>
        /// <param name="isOnline"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageIsUserOnline(IMessage message, out bool isOnline)
        {
            bool parseOk = false;

            isOnline = false;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.IsUserOnline)
            {
                ParseBoolean(message.Body, out isOnline);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per sapere se un id di un utente
        /// è presente in questo canale
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageIsUserInChannel(IMessage message, out Guid userId)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.IsUserInChannel)
            {
                ParseId(message.Body, out userId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene l'informazione
        /// della presenza o meno di un utente in un canale
        /// </summary>
        /// <param name="message"></param>
        /// <param name="isInChannel"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageIsUserInChannel(IMessage message, out bool isInChannel)
        {
            bool parseOk = false;

            isInChannel = false;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.IsUserInChannel)
            {
                ParseBoolean(message.Body, out isInChannel);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per sapere se un id di un utente
        /// è presente in questa sessione
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseCommandMessageIsUserInSession(IMessage message, out Guid userId)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.IsUserInSession)
            {
                ParseId(message.Body, out userId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene l'informazione
        /// della presenza o meno di un utente in una sessione
        /// </summary>
        /// <param name="message"></param>
        /// <param name="isInSession"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageIsUserInSession(IMessage message, out bool isInSession)
        {
            bool parseOk = false;

            isInSession = false;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.IsUserInSession)
            {
                ParseBoolean(message.Body, out isInSession);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per far entrare un utente in un canile
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <param name="isHiddenObserver"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageJoinChannel(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.JoinChannel)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per far uscire un utente da un canale
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageLeaveChannel(IMessage message, out Guid userId)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.LeaveChannel)
            {
                ParseId(message.Body, out userId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per far creare un canile
        /// </summary>
        /// <param name="message"></param>
        /// <param name="channelName"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageCreateChannel(IMessage message, out string channelName)
        {
            bool parseOk = false;

            channelName = string.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.CreateChannel)
            {
                ParseChannelName(message.Body, out channelName);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che crea un canale
        /// </summary>
        /// <param name="message"></param>
        /// <param name="channelId"></param>
        /// <returns></returns>
        public static bool ParseResponseMessageCreateChannel(IMessage message, out Guid channelId)
        {
            bool parseOk = false;

            channelId = Guid.Empty;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.CreateChannel)
            {
                ParseId(message.Body, out channelId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per distruggere un canale
        /// </summary>
        /// <param name="message"></param>
        /// <param name="channelId"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageDestroyChannel(IMessage message, out Guid channelId)
        {
            bool parseOk = false;

            channelId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.DestroyChannel)
            {
                ParseId(message.Body, out channelId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per richiedere la lista
        /// di canali disponibili
        /// </summary>
        /// <param name="message"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageGetChannels(IMessage message)
        {
            bool parseOk = false;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.GetChannels)
            {
                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene la lista
        /// di canali disponibili
        /// </summary>
        /// <param name="message"></param>
        /// <param name="channels"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageGetChannels(IMessage message,
            out ChannelCollection channels)
        {
            bool parseOk = false;

            channels = null;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetChannels)
            {
                channels = new ChannelCollection();

                MatchCollection mc = reChannel.Matches(message.Body);

                foreach (Match m in mc)
                {
                    Guid channelId = new Guid(m.Groups["channelId"].Value);

                    string channelName = m.Groups["channelName"].Value;

                    ClientChannel channel =
                        new ClientChannel(channelId, channelName);

                    channel.Initialize();

                    channels.AddChannel(channel);
                }

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per richiedere le informazioni
        /// su un canale con lo specifico id
        /// </summary>
        /// <param name="message"></param>
        /// <param name="channelId"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseCommandMessageGetChannelById(IMessage message,
            out Guid channelId)
        {
            bool parseOk = false;

            channelId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.GetChannelById)
            {
                ParseId(message.Body, out channelId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene le informazioni di
        /// un canale che ha lo specifico id
        /// </summary>
        /// <param name="message"></param>
        /// <param name="channel"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageGetChannelById(IMessage message,
            out IChannel channel)
        {
            bool parseOk = false;

            Guid channelId = Guid.Empty;

            string channelName = string.Empty;

            channel = null;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetChannelById)
            {
                ParseChannelData(message.Body, out channelId, out channelName);

                channel = new ClientChannel(channelId, channelName);

                channel.Initialize();
                
                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per far entrare un utente in una sessione
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="isAdmin"></param>
        /// <param name="isHiddenObserver"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageJoinSession(IMessage message,
            out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            username = string.Empty;

            isAdmin = false;

            isHiddenObserver = false;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.JoinSession)
            {
                ParseUserData(message.Body, out userId, out username, out isAdmin, out isHiddenObserver);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per far uscire un utente da una sessione
        /// </summary>
        /// <param name="message"></param>
        /// <param name="userId"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageLeaveSession(IMessage message, out Guid userId)
        {
            bool parseOk = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.LeaveSession)
            {
                ParseId(message.Body, out userId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per far creare una sessione
        /// </summary>
        /// <param name="message"></param>
        /// <param name="sessionName"></param>
        /// <param name="sessionMetadata"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageCreateSession(IMessage message, out string sessionName, out string sessionMetadata)
        {
            bool parseOk = false;

            sessionName = string.Empty;

            sessionMetadata = string.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.CreateSession)
            {
                ParseSessionName(message.Body, out sessionName);

                ParseMetadata(message.Body, out sessionMetadata);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che crea una sessione
        /// </summary>
        /// <param name="message"></param>
        /// <param name="sessionId"></param>
        /// <returns></returns>
        public static bool ParseResponseMessageCreateSession(IMessage message, out Guid sessionId)
        {
            bool parseOk = false;

            sessionId = Guid.Empty;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.CreateSession)
            {
                ParseId(message.Body, out sessionId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per distruggere una sessione
        /// </summary>
        /// <param name="message"></param>
        /// <param name="sessionId"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageDestroySession(IMessage message, out Guid sessionId)
        {
            bool parseOk = false;

            sessionId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.DestroySession)
            {
                ParseId(message.Body, out sessionId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per richiedere la lista
        /// di sessioni disponibili
        /// </summary>
        /// <param name="message"></param>
        /// <returns></returns>
        public static bool ParseCommandMessageGetSessions(IMessage message)
        {
            bool parseOk = false;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.GetSessions)
            {
                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene la lista
        /// di sessioni disponibili
        /// </summary>
        /// <param name="message"></param>
        /// <param name="sessions"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageGetSessions(IMessage message,
            out SessionCollection sessions)
        {
            bool parseOk = false;

            sessions = null;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetSessions)
            {
                sessions = new SessionCollection();

                MatchCollection mc = reSession.Matches(message.Body);

                foreach (Match m in mc)
                {
                    Guid sessionId = new Guid(m.Groups["sessionId"].Value);

                    string sessionName = m.Groups["sessionName"].Value;

                    ClientSession session =
                        new ClientSession(sessionId, sessionName);

                    session.Initialize();

                    sessions.AddSession(session);
                }

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di comando per richiedere le informazioni
        /// su una sessione con lo specifico id
        /// </summary>
        /// <param name="message"></param>
        /// <param name="sessionId"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseCommandMessageGetSessionById(IMessage message,
            out Guid sessionId)
        {
            bool parseOk = false;

            sessionId = Guid.Empty;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.GetSessionById)
            {
                ParseId(message.Body, out sessionId);

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene le informazioni di
        /// una sessione che ha lo specifico id
        /// </summary>
        /// <param name="message"></param>
        /// <param name="session"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageGetSessionById(IMessage message,
            out ClientSession session)
        {
            bool parseOk = false;

            Guid sessionId = Guid.Empty;

            string sessionName = string.Empty;

            session = null;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetSessionById)
            {
                ParseSessionData(message.Body, out sessionId, out sessionName);

                session = new ClientSession(sessionId, sessionName);

                session.Initialize();

                parseOk = true;
            }

            return parseOk;
        }

        /// <summary>
        /// Interpreta un messaggio di risposta che contiene le informazioni di
        /// una sessione che ha lo specifico id
        /// </summary>
        /// <param name="message"></param>
        /// <param name="session"></param>
        /// <returns>True se va a buon fine</returns>
        public static bool ParseResponseMessageGetSessionById(IMessage message,
            out ServerSession session)
        {
            bool parseOk = false;

            Guid sessionId = Guid.Empty;

            string sessionName = string.Empty;

            session = null;

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetSessionById)
            {
                ParseSessionData(message.Body, out sessionId, out sessionName);

                session = new ServerSession(sessionId, sessionName);

                session.Initialize();

                parseOk = true;
            }

            return parseOk;
        }

        public static bool ParseCommandMessageGetStatusTorneoAndStart(IMessage message, out string username, out bool start, out int torneoID)
        {
            bool parseOk = false;

            username = string.Empty;
            start = false;
            torneoID = 0;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.GetStatusTorneoAndStart)
            {
                ParseUsername(message.Body, out username);
                start = ParseBoolVar(message.Body,"start");
                torneoID = ParseIntValue(message.Body,"torneoid");

                parseOk = true;
            }
            return parseOk;

        }

        public static bool ParseResponseMessageGetStatusTorneoAndStart(
            IMessage message, out int stato, out int torneoID, out int turnoID, out string metadata)
        {
            bool parseOk = false;

            stato = -1;
            torneoID = 0;
            turnoID = 0;
            metadata = "";

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.GetStatusTorneoAndStart)
            {
                stato = ParseIntValue(message.Body, "stato");
                torneoID = ParseIntValue(message.Body, "torneoid");
                turnoID = ParseIntValue(message.Body, "turnoid");
                metadata = ParseStringValue(message.Body, "metadata");

                parseOk = true;
            }

            return parseOk;

        }

        public static bool ParseCommandMessageTorneoEliminaAssenti(IMessage message, out string username, out int torneoID, out bool start)
        {
            bool parseOk = false;

            username = string.Empty;
            torneoID = 0;
            start = false;

            if (message.Type == MessageTypes.Command &&
            message.Code == MessageCodes.TorneoEliminaAssenti)
            {
                ParseUsername(message.Body, out username);
                torneoID = ParseIntValue(message.Body, "torneoid");
                start = ParseBoolVar(message.Body, "start");

                parseOk = true;
            }

            return parseOk;
        }

        public static bool ParseResponseMessageTorneoEliminaAssenti(
       IMessage message, out int stato, out int torneoID, out string metadata)
        {
            bool parseOk = false;

            stato = -1;
            torneoID = 0;
            metadata = "";

            if (message.Type == MessageTypes.Document &&
            message.Code == MessageCodes.TorneoEliminaAssenti)
            {
                stato = ParseIntValue(message.Body, "stato");
                torneoID = ParseIntValue(message.Body, "torneoid");
                metadata = ParseStringValue(message.Body, "metadata");

                parseOk = true;
            }

            return parseOk;

        }


        #endregion
        #region " Util private methods "

        static void ParseId(string body, out Guid id)
        {
            id = Guid.Empty;

            Match mId = reId.Match(body);

            if (mId.Success)
            {
                id = new Guid(mId.Groups["id"].Value);
            }
        }

        /// <summary>
        /// Reads back a user name that the message factory wrote as element text.
        /// </summary>
        static string Unescape(string text)
        {
            return text.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&");
        }

        static void ParseUsername(string body, out string Username)
        {
            Username = string.Empty;

            Match mUsername = reUsername.Match(body);

            if (mUsername.Success)
            {
                Username = Unescape(mUsername.Groups["username"].Value);
            }
        }

        static bool ParseBoolVar(string body,string VarName)
        {
            bool Ret = false;

            int VALUE = 0;

            Regex reGeneric = new Regex("<" + VarName + ">(?<value>.+)</" + VarName + ">", RegexOptions.Compiled | RegexOptions.IgnoreCase);

            Match mGeneric=reGeneric.Match(body);

            if (mGeneric.Success)
            {
                VALUE = Convert.ToInt32(mGeneric.Groups["value"].Value);
            }

            if (VALUE == 1)
            {
                Ret = true;
            }

            return Ret;
        }

        static string ParseStringValue(string body, string VarName)
        {
            string Ret = "";

            Regex reGeneric = new Regex("<" + VarName + ">(?<value>.+)</" + VarName + ">", RegexOptions.Compiled | RegexOptions.IgnoreCase);

            Match mGeneric = reGeneric.Match(body);

            if (mGeneric.Success)
            {
                Ret = Convert.ToString(mGeneric.Groups["value"].Value);
            }

            return Ret;
        }

        static int ParseIntValue(string body, string VarName)
        {
            int Ret = 0;

            Regex reGeneric = new Regex("<" + VarName + ">(?<value>.+)</" + VarName + ">", RegexOptions.Compiled | RegexOptions.IgnoreCase);

            Match mGeneric = reGeneric.Match(body);

            if (mGeneric.Success)
            {
                Ret = Convert.ToInt32(mGeneric.Groups["value"].Value);
            }

            return Ret;
        }

        static void ParseBoolean(string body, out bool flag)
        {
            flag = Convert.ToBoolean(body);
        }

        static bool ParseBooleanToSring(string ConvertString)
        {
            if (ConvertString.ToLower() == "true")
            {
                return true;
            }

            return false;
        }

        static void ParseMetadata(string body, out string metadata)
        {
            metadata = string.Empty;

            Match mMetadata = reMetadata.Match(body);

            if (mMetadata.Success)
            {
                metadata = mMetadata.Groups["metadata"].Value;
            }
        }

        static void ParseUserData(string body,
            out Guid userId, out string username, out bool isAdmin,out bool isHiddenObserver, out UserRole role)
        {
            userId = Guid.Empty;

            username = string.Empty;

            Match mUserId = reUserId.Match(body);

            Match mUsername = reUsername.Match(body);

            isAdmin = false;

            isHiddenObserver = false;

            Match mIsAdmin = reIsAdmin.Match(body);

            Match mIsHiddenObserver = reIsHiddenObserver.Match(body);

            role = UserRole.NormalUser;

            Match mRole = reRole.Match(body);

            if (mUserId.Success)
            {
                userId = new Guid(mUserId.Groups["userId"].Value);
            }

            if (mUsername.Success)
            {
                username = Unescape(mUsername.Groups["username"].Value);
            }

            if (mIsAdmin.Success)
            {
                isAdmin = ParseBooleanToSring( mIsAdmin.Groups["isAdmin"].Value);
            }

            if (mIsHiddenObserver.Success)
            {
                isHiddenObserver = ParseBooleanToSring(mIsHiddenObserver.Groups["isHiddenObserver"].Value);
            }

            if (mRole.Success)
            {
                role = (UserRole) Convert.ToInt32(mRole.Groups["role"].Value);
            }
        }

        static void ParseUserData(string body,
           out Guid userId, out string username, out bool isAdmin, out bool isHiddenObserver)
        {
            userId = Guid.Empty;

            username = string.Empty;

            Match mUserId = reUserId.Match(body);

            Match mUsername = reUsername.Match(body);

            isAdmin = false;

            isHiddenObserver = false;

            Match mIsAdmin = reIsAdmin.Match(body);

            Match mIsHiddenObserver = reIsHiddenObserver.Match(body);

            if (mUserId.Success)
            {
                userId = new Guid(mUserId.Groups["userId"].Value);
            }

            if (mUsername.Success)
            {
                username = Unescape(mUsername.Groups["username"].Value);
            }

            if (mIsAdmin.Success)
            {
                isAdmin = ParseBooleanToSring(mIsAdmin.Groups["isAdmin"].Value);
            }

            if (mIsHiddenObserver.Success)
            {
                isHiddenObserver = ParseBooleanToSring(mIsHiddenObserver.Groups["isHiddenObserver"].Value);
            }
        }

        static void ParseUserData(string body, 
            out Guid userId, out string username, out string password)
        {
            userId = Guid.Empty;

            username = string.Empty;

            password = string.Empty;

            Match mUserId = reUserId.Match(body);

            Match mUsername = reUsername.Match(body);

            Match mPassword = rePassword.Match(body);
            
            if (mUserId.Success)
            {
                userId = new Guid(mUserId.Groups["userId"].Value);
            }

            if (mUsername.Success)
            {
                username = Unescape(mUsername.Groups["username"].Value);
            }

            if (mPassword.Success)
            {
                password = mPassword.Groups["password"].Value;
            }
        }

        static void ParseUserDataWithMetadata(string body,
            out Guid userId, out string username, out string userMetadata, out bool isAdmin, out bool isHiddenObserver, out UserRole role)
        {
            userId = Guid.Empty;

            username = string.Empty;

            userMetadata = string.Empty;

            Match mUserId = reUserId.Match(body);

            Match mUsername = reUsername.Match(body);

            isAdmin = false;

            isHiddenObserver = false;

            Match mIsAdmin = reIsAdmin.Match(body);

            Match mIsHiddenObserver = reIsHiddenObserver.Match(body);

            role = UserRole.NormalUser;

            Match mRole = reRole.Match(body);

            Match mMetadata = reMetadata.Match(body);

            if (mUserId.Success)
            {
                userId = new Guid(mUserId.Groups["userId"].Value);
            }

            if (mUsername.Success)
            {
                username = Unescape(mUsername.Groups["username"].Value);
            }

            if (mMetadata.Success)
            {
                userMetadata = mMetadata.Groups["metadata"].Value;
            }

            if (mIsAdmin.Success)
            {
                isAdmin = ParseBooleanToSring(mIsAdmin.Groups["isAdmin"].Value);
            }

            if (mIsHiddenObserver.Success)
            {
                isHiddenObserver = ParseBooleanToSring(mIsHiddenObserver.Groups["isHiddenObserver"].Value);
            }

            if (mRole.Success)
            {
                role = (UserRole)Convert.ToInt32(mRole.Groups["role"].Value);
            }
        }

        static void ParseChannelData(string body,
            out Guid channelId, out string channelName)
        {
            channelId = Guid.Empty;

            channelName = string.Empty;

            Match mChannelId = reChannelId.Match(body);

            Match mChannelName = reChannelName.Match(body);

            if (mChannelId.Success)
            {
                channelId = new Guid(mChannelId.Groups["channelId"].Value);
            }

            if (mChannelName.Success)
            {
                channelName = mChannelName.Groups["channelName"].Value;
            }
        }

        static void ParseChannelName(string body, out string channelName)
        {
            channelName = string.Empty;

            Match mChannelName = reChannelName.Match(body);

            if (mChannelName.Success)
            {
                channelName = mChannelName.Groups["channelName"].Value;
            }
        }

        static void ParseSessionData(string body,
            out Guid sessionId, out string sessionName)
        {
            sessionId = Guid.Empty;

            sessionName = string.Empty;

            Match mSessionId = reSessionId.Match(body);

            Match mSessionName = reSessionName.Match(body);

            if (mSessionId.Success)
            {
                sessionId = new Guid(mSessionId.Groups["sessionId"].Value);
            }

            if (mSessionName.Success)
            {
                sessionName = mSessionName.Groups["sessionName"].Value;
            }
        }

        static void ParseSessionName(string body, out string sessionName)
        {
            sessionName = string.Empty;

            Match mSessionName = reSessionName.Match(body);

            if (mSessionName.Success)
            {
                sessionName = mSessionName.Groups["sessionName"].Value;
            }
        }
        

        #endregion
    }
}
