namespace Ixlarix.LorraNor.ClientApplication 
{
	using System.Windows.Forms;
	using System.Security;
	using System.Net.Sockets;
	using log4net;
	using Ixlarix.CommunicationLayer;
	using Ixlarix.CommunicationLayer.Networking;
	using Ixlarix.LorraNor.ClientApplication.Extenders;
	using Ixlarix.GameManagement;
	using Ixlarix.LorraNor.ClientApplication.Config;
	using Ixlarix.Configuration;
	using Ixlarix.Windows.Forms;
	using Ixlarix.Windows.Forms.Charting;
	using Ixlarix.Windows.Forms.DialogBoxes;
	using log4net.Appender;
	using log4net.Core;
	using log4net.Layout;
	using log4net.Repository.Hierarchy;
	using Ixlarix.LorraNor.CientApplication.DialogBoxes;
	using Ixlarix.LorraNor.ClientApplication.MainMenuPages;
    using Ixlarix.LorraNor.ClientApplication.Protocol.PDLClasses;
    using Ixlarix.LorraNor.ClientApplication.Protocol;
    using Ixlarix.LorraNor.ClientApplication.BurracoMVCControls;
    using System.Net.NetworkInformation;

	public partial class LorraNorMainWnd : System.Windows.Forms.Form
    {

        #region static methods, properties, and fields

        /// <summary>
        /// Static, so the flag is shared by every instance of the window rather than held per form.
        /// </summary>
        private static bool isInMatch = false;

        /// <summary>
        /// Lock object for the static state; it is readonly-less, so reassigning it would let two
        /// threads lock different objects.
        /// </summary>
        private static object syncRoot = new object();

        /// <summary>
        /// Starts equal to BASE_URL1; code that switches sites is expected to assign one of the two
        /// base addresses here.
        /// </summary>
        public static string CurrentBaseURL = "http://www.cardgames.example";

        public static string BASE_URL1 = "http://www.cardgames.example";

        public static string BASE_URL2 = "http://www.othercardgames.example";

        /// <summary>
        /// Role defaults to the lowest, User, until a rights check reports otherwise.
        /// </summary>
        private static UserRole currentRole = UserRole.User;

        /// <summary>
        /// Last server status, OK until a response replaces it; kept alongside currentRole because
        /// both arrive together in HandleCheckRightsCallback.
        /// </summary>
        private static CommProtocolStatusCodes currentResponse = CommProtocolStatusCodes.OK;

        #endregion
        #region Callback delegates

        /// <summary>
        /// Each delegate below matches the parameters of one handler so that, when an event arrives
        /// off the UI thread, the handler can re-invoke itself through Invoke with the same
        /// arguments; changing a handler's parameters requires changing its delegate too.
        /// </summary>
        private delegate void ChannelChatAppendSystemMessageCallback(string message, bool isTrill);

        private delegate void ChannelChatAppendUserMessageCallback(string username, string message);

        /// <summary>
        /// Takes LeavedMatchEventArgs even though it handles joining, so its signature must follow
        /// that type.
        /// </summary>
        private delegate void HandleAddToMatchCallback(LeavedMatchEventArgs e);

        private delegate void HandleCheckRightsCallback(UserRole role, CommProtocolStatusCodes response);

        private delegate void HandleEndPointConnectedCallback(CntConnectedEvtArgs e);

        private delegate void HandleEndPointDisconnectedCallback(CntDisconnectedEvtArgs e);

        private delegate void HandleMatchCreatedCallback(MatchEventArgs e);

        private delegate void HandleMatchDestroyedCallback(MatchEventArgs e);

        private delegate void HandleMatchStatusUpdatedCallback(MatchEventArgs e);

        private delegate void HandlePlayerConnectedCallback(PlayerEventArgs e);

        private delegate void HandlePlayerDataUpdatedCallback(PlayerEventArgs e);

        private delegate void HandlePlayerDisconnectedCallback(PlayerEventArgs e);

        private delegate void HandlePlayerJoinedChannelCallback(PlayerEventArgs e);

        private delegate void HandlePlayerLeavedChannelCallback(PlayerEventArgs e);

        private delegate void HandleTrillMessageReceivedCallback(ChatMessageEventArgs e);

        private delegate void HandleUserPrivateMessageReceivedCallback(ChatMessageEventArgs e);

        private delegate void MainChatAppendSponsorCallback(string filename, string description, string websiteLink);

        private delegate void MainChatAppendSystemMessageCallback(string message, bool isTrill);

        private delegate void MainChatAppendUserMessageCallback(string username, string message);

        private delegate void MatchAbandonedLoadedCallback();

        private delegate void UpdateMenuStatusCallback(EnableType type);

        private delegate void UpdateStatusBarCallback();

        private delegate void UpdateTabTitleCallback(string channelName);

        private delegate void UpdateTitleBarCallback();
#endregion
    }
}
