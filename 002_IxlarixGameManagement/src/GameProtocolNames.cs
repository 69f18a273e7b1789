using Codes = Ixlarix.GameManagement.Types.GameProtocolMessageCodes;

namespace Ixlarix.GameManagement
{
    /// <summary>
    /// The names under which the factory and the server's channel container write the codes of
    /// Types.GameProtocolMessageCodes, the one numbering of the game protocol.
    /// </summary>
    public static class GameProtocol
    {
        public const int EventPlayerChangedStatus = (int)Codes.PlayerChangedStatus;
        public const int EventMatchStarted = (int)Codes.MatchStarted;
        public const int EventMatchFinished = (int)Codes.MatchFinished;
        public const int EventCardTakenFromStack = (int)Codes.CardTakenFromStack;
        public const int EventCardDiscarded = (int)Codes.CardDiscarded;
        public const int EventDiscardSetTaken = (int)Codes.DiscardSetTaken;
        public const int EventShuffling = (int)Codes.CardStackShuffled;
        public const int EventCardStackCutted = (int)Codes.CardStackCutted;
        public const int EventCardsDistributed = (int)Codes.CardsDistributed;
        public const int EventPozzettiMaked = (int)Codes.PozzettiMaked;
        public const int EventPlayerPositionSet = (int)Codes.PlayerPositionSet;
        public const int EventTurnFor = (int)Codes.PlayerTurnedFor;
        public const int EventReadyToPlay = (int)Codes.PlayerReadyToPlay;
        public const int EventPlayerObservingMatch = (int)Codes.PlayerObservingMatch;
        public const int EventSetStarted = (int)Codes.SetStarted;
        public const int EventSetCompleted = (int)Codes.SetCompleted;
        public const int EventPozzettoTaken = (int)Codes.PozzettoTaken;
        public const int EventPlayerDataUpdated = (int)Codes.PlayerDataUpdated;
        public const int EventPollCompleted = (int)Codes.PollCompleted;
        public const int EventAbandonRequestAllowed = (int)Codes.AbandonRequestAllowed;
        public const int EventSuspensionRequestAllowed = (int)Codes.SuspensionRequestAllowed;
        public const int EventPlayerWhooStartTurn = (int)Codes.PlayerWhoStartTurn;
        public const int EventTechnicalAbandonRequestAllowed = (int)Codes.TechnicalAbandonAllowed;

        public const int CommandShuffling = (int)Codes.Shuffling;
        public const int CommandDistributeCards = (int)Codes.DistributeCards;
        public const int CommandMakePozzetti = (int)Codes.MakePozzetti;
        public const int CommandCutCardStack = (int)Codes.CutCardStack;
        public const int CommandAskTakeCardFromStack = (int)Codes.TakeCardFromStack;
        public const int CommandDiscardCard = (int)Codes.DiscardCard;
        public const int CommandPullDownCardSet = (int)Codes.PullDownCardSet;
        public const int CommandTakeDiscardSet = (int)Codes.TakeDiscardSet;
        public const int CommandTakePozzetto = (int)Codes.TakePozzetto;
        public const int CommandTurnFor = (int)Codes.TurnFor;
        public const int CommandPlayerChangeStatus = (int)Codes.ChangePlayerStatus;
        public const int CommandSetMatchPosition = (int)Codes.SetPlayerPosition;
        public const int CommandReadyToPlay = (int)Codes.ReadyToPlay;
        public const int CommandPlayerObserveMatch = (int)Codes.ObserveMatch;
        public const int CommandGetPlayerProfile = (int)Codes.ReadProfile;
        public const int CommandUpdateMatch = (int)Codes.UpdateMatch;
        public const int CommandUpdateMatchForObserver = (int)Codes.UpdateMatchForObserver;
        public const int CommandGetMatchDetail = (int)Codes.Substitution;
        public const int CommandGetPlayerFriendsList = (int)Codes.QueryPlayerFriendsList;
        public const int CommandGetPlayerBlackList = (int)Codes.QueryPlayerBlackList;
        public const int CommandPollRequest = (int)Codes.PollRequest;
        public const int CommandAbandonRequest = (int)Codes.AbandonRequest;
        public const int CommandQueryPlayerStoredMatches = (int)Codes.QueryPlayerStoredMatches;
        public const int CommandSuspensionRequest = (int)Codes.SuspensionRequest;
        public const int CommandGetAllCardStack = (int)Codes.GetAllCardsStack;
        public const int CommandGetMatchSteps = (int)Codes.GetMatchSteps;
        public const int CommandTechnicalAbandonRequest = (int)Codes.TechnicalAbandonRequest;
        public const int CommandNoReasonAbandon = (int)Codes.NoReasonAbandon;
        public const int CommandGetPlayerIsBanned = (int)Codes.IsPlayerBanned;
        public const int CommandGetPlayerStartHand = (int)Codes.GetPlayerWhoStartHandID;
        public const int CommandGetSponsorsList = (int)Codes.QuerySponsorsList;
        public const int CommandShowPozzetto = (int)Codes.ShowPozzetto;
        public const int CommandHidePozzetto = (int)Codes.HidePozzetto;
        public const int CommandStartToPlay = (int)Codes.StartToPlay;

        public const int ResponseClientPlayerProfile = (int)Codes.GetPlayerProfile;
        public const int ResponseClientDistributeCards = (int)Codes.GetDistributedCards;
        public const int ResponseClientAskTakeCardFromStack = (int)Codes.GetCardFromStack;
        public const int ResponseClientCardSetPulledDown = (int)Codes.GetCardSetPulledDown;
        public const int ResponseClientAskTakeDiscardCardSet = (int)Codes.GetDiscardSet;
        public const int ResponseClientAskTakePozzetto = (int)Codes.GetPozzetto;
        public const int ResponseClientGetMatchDetails = (int)Codes.GetMatchDetails;
        public const int DocumentResponseToPoll = (int)Codes.ResponseToPoll;
        public const int ResponseClientTressetteDistributeCards = (int)Codes.GetTressetteDistributedCards;
        public const int ResponseClientScoponeDistributeCards = (int)Codes.GetScoponeDistributedCards;

        /// <summary>
        /// The codes the lobby (ServerMatchChannelContainer) answers and sends.
        /// </summary>
        public static class String
        {
            public const int CallToPartnersInd = (int)Codes.TorneoTableAddUserEvent;
            public const int ReadPlayerProfile = (int)Codes.ReadProfile;
            public const int QueryMatchChannelInfo = (int)Codes.QueryMatchChannelInfo;
            public const int QueryPlayerProfiles = (int)Codes.QueryPlayerProfiles;
            public const int GetPlayerFriendsList = (int)Codes.QueryPlayerFriendsList;
            public const int GetPlayerBlackList = (int)Codes.QueryPlayerBlackList;
            public const int GetSponsorsList = (int)Codes.QuerySponsorsList;
            public const int ChatMessage = (int)Codes.ChatMessage;
            public const int SendMatchInterruptedReport = (int)Codes.LocalStats;
        }
    }

    /// <summary>
    /// The command codes as GameProtocolMessageInterpreter reads them.
    /// </summary>
    public enum CommandMessage : int
    {
        Shuffling = Codes.Shuffling,
        CardsDistribution = Codes.DistributeCards,
        MakePozzetto = Codes.MakePozzetti,
        CutCardStack = Codes.CutCardStack,
        CardTakeFromStack = Codes.TakeCardFromStack,
        CardDiscard = Codes.DiscardCard,
        PullDownCardSet = Codes.PullDownCardSet,
        CardSetTakeFromDiscardSet = Codes.TakeDiscardSet,
        CardSetTakeFromPozzetto = Codes.TakePozzetto,
        PlayerChangeStatus = Codes.ChangePlayerStatus,
        PlayerChangePosition = Codes.SetPlayerPosition,
        PlayerReadyToPlay = Codes.ReadyToPlay,
        PlayerObservingMatch = Codes.ObserveMatch,
        ReadProfile = Codes.ReadProfile,
        MatchSubstitution = Codes.Substitution,
        QueryMatchChannelInfo = Codes.QueryMatchChannelInfo,
        QueryPlayerProfiles = Codes.QueryPlayerProfiles,
        QueryMatchInfo = Codes.QueryMatchInfo,
        GetFriendsList = Codes.QueryPlayerFriendsList,
        GetBlackList = Codes.QueryPlayerBlackList,
        StartPoll = Codes.PollRequest,
        AbandonRequest = Codes.AbandonRequest,
        QueryPlayerStoredMatches = Codes.QueryPlayerStoredMatches,
        SuspensionRequest = Codes.SuspensionRequest,
        TechnicalAbandonRequest = Codes.TechnicalAbandonRequest,
        TechnicalAbandonRequestAllowed = Codes.TechnicalAbandonAllowed,
        NoReasonAbandon = Codes.NoReasonAbandon,
        GetSponsorsList = Codes.QuerySponsorsList,
        PlayerStartToPlay = Codes.StartToPlay
    }

    /// <summary>
    /// The event codes as GameProtocolMessageInterpreter reads them.
    /// </summary>
    public enum EventMessage : int
    {
        PlayerChangedStatus = Codes.PlayerChangedStatus,
        MatchFinished = Codes.MatchFinished,
        CardTakedFromStack = Codes.CardTakenFromStack,
        CardDiscarded = Codes.CardDiscarded,
        DiscardSetTaken = Codes.DiscardSetTaken,
        CardStackShuffled = Codes.CardStackShuffled,
        CardStackCutted = Codes.CardStackCutted,
        CardDistributed = Codes.CardsDistributed,
        PozzettiMaked = Codes.PozzettiMaked,
        PlayerPositionChanged = Codes.PlayerPositionSet,
        PlayerTurnedFor = Codes.PlayerTurnedFor,
        PlayerReadyToPlay = Codes.PlayerReadyToPlay,
        PlayerObserving = Codes.PlayerObservingMatch,
        SetStarted = Codes.SetStarted,
        SetCompleted = Codes.SetCompleted,
        PozzettoTaken = Codes.PozzettoTaken,
        PlayerProfileDataUpdated = Codes.PlayerDataUpdated,
        PollCompleted = Codes.PollCompleted,
        AbandonRequestAllowed = Codes.AbandonRequestAllowed,
        SuspensionRequestAllowed = Codes.SuspensionRequestAllowed,
        PlayerWhoStartTurn = Codes.PlayerWhoStartTurn
    }

    /// <summary>
    /// The document (reply) codes as GameProtocolMessageInterpreter reads them.
    /// </summary>
    public enum DocumentMessage : int
    {
        MyProfile = Codes.GetPlayerProfile,
        DistributeCards = Codes.GetDistributedCards,
        CardFromStack = Codes.GetCardFromStack,
        CardSetPulledDown = Codes.GetCardSetPulledDown,
        DiscardSet = Codes.GetDiscardSet,
        Pozzetto = Codes.GetPozzetto,
        MatchDetails = Codes.GetMatchDetails,
        PollResponse = Codes.ResponseToPoll,
        TressetteDistributeCards = Codes.GetTressetteDistributedCards,
        ScoponeDistributeCards = Codes.GetScoponeDistributedCards
    }

    /// <summary>
    /// The codes as Client/ClientMatch reads them; the RSP_MSG_ALLOW/REFUSE names are the poll
    /// answers of PollManager.
    /// </summary>
    public static class ProtocolCodes
    {
        public const int EVT_MSG_MATCHCHANNEL_PLAYER_CHANGED_STATUS = (int)Codes.PlayerChangedStatus;
        public const int EVT_MSG_PLAYING_MATCCH_STARTED = (int)Codes.MatchStarted;
        public const int EVT_MSG_PLAYING_MATCH_FINISHED = (int)Codes.MatchFinished;
        public const int EVT_MSG_PLAYING_MATCH_SUSPENDED = (int)Codes.MatchSuspended;
        public const int EVT_MSG_PLAYING_CARD_TAKEN_FROM_STACK = (int)Codes.CardTakenFromStack;
        public const int EVT_MSG_PLAYING_CARD_DISCARDED = (int)Codes.CardDiscarded;
        public const int EVT_MSG_PLAYING_DISCARD_SET_TAKEN = (int)Codes.DiscardSetTaken;
        public const int EVT_MSG_PLAYING_CARD_STACK_SHUFFLED = (int)Codes.CardStackShuffled;
        public const int EVT_MSG_PLAYING_CARD_STACK_CUTTED = (int)Codes.CardStackCutted;
        public const int EVT_MSG_PLAYING_CARDS_DISTRIBUTED = (int)Codes.CardsDistributed;
        public const int EVT_MSG_PLAYING_POZZETTI_MAKED = (int)Codes.PozzettiMaked;
        public const int EVT_MSG_PLAYER_SET_POSITION = (int)Codes.PlayerPositionSet;
        public const int EVT_MSG_PLAYING_TURN_FOR = (int)Codes.PlayerTurnedFor;
        public const int EVT_MSG_MATCHCHANNEL_PLAYER_SET_READY_TO_PLAY = (int)Codes.PlayerReadyToPlay;
        public const int EVT_MSG_MATCHCHANNEL_PLAYER_SET_OBSERVING = (int)Codes.PlayerObservingMatch;
        public const int EVT_MSG_PLAYING_SET_STARTED = (int)Codes.SetStarted;
        public const int EVT_MSG_PLAYING_SET_COMPLETED = (int)Codes.SetCompleted;
        public const int EVT_MSG_PLAYING_POZZETTO_TAKEN = (int)Codes.PozzettoTaken;
        public const int EVT_MSG_MATCHCHANNEL_POLL_COMPLETED = (int)Codes.PollCompleted;
        public const int EVT_MSG_PLAYING_ABANDON_REQUEST_ALLOWED = (int)Codes.AbandonRequestAllowed;
        public const int EVT_MSG_PLAYING_MATCCH_SUSPENDED_WITH_SCORE = (int)Codes.SuspensionRequestAllowed;
        public const int EVT_MSG_PLAYING_LAST_ROUND = (int)Codes.TurnLastRound;
        public const int EVT_MSG_MATCHCHANNEL_BLACK_LIST_DENIED = (int)Codes.BlackListDenied;
        public const int EVT_MSG_SEND_WHO_START_TURN = (int)Codes.PlayerWhoStartTurn;
        public const int EVT_MSG_PLAYING_TECHNICAL_ABANDON_REQUEST_ALLOWED = (int)Codes.TechnicalAbandonAllowed;

        public const int CMD_MSG_REQUEST_POLL = (int)Codes.PollRequest;
        public const int CMD_MSG_SHOW_POZZETTO = (int)Codes.ShowPozzetto;
        public const int CMD_MSG_HIDE_POZZETTO = (int)Codes.HidePozzetto;

        public const int RSP_MSG_ABANDON_REQUEST = (int)Codes.AbandonRequest;
        public const int RSP_MSG_SUSPENSION_REQUEST = (int)Codes.SuspensionRequest;
        public const int RSP_MSG_TECHNICAL_ABANDON_REQUEST = (int)Codes.TechnicalAbandonRequest;
        public const int RSP_MSG_PULLED_DOWN_CARD_SET = (int)Codes.GetCardSetPulledDown;
        public const int DOC_MSG_CHAT_MESSAGE = (int)Codes.ChatMessage;

        public const int RSP_MSG_REFUSE_TECHNICAL_PLAYER_LEAVE = PollManager.POLL_WAITRETURN;
        public const int RSP_MSG_ALLOW_SUBSTITUTION = PollManager.POLL_ALLOWANOTHER;
        public const int RSP_MSG_REFUSE_SUBSTITUTION = PollManager.POLL_WAITANOTHER;
        public const int RSP_MSG_ALLOW_TECHNICAL_MATCH_END = PollManager.POLL_CLOSEMATCH;
        public const int RSP_MSG_REFUSE_TECHNICAL_MATCH_END = PollManager.POLL_REFUSEABANDON;
        public const int RSP_MSG_REFUSE_MATCH_SUSPENSION = PollManager.POLL_REFUSESUSPENSION;
        public const int RSP_MSG_REFUSE_TECHNICAL_END_ABANDON_REQUEST = PollManager.POLL_REFUSETECHNICALABANDON;
    }

    /// <summary>
    /// The codes as Client/ClientMatchChannel reads them.
    /// </summary>
    public enum EventMessageCode : int
    {
        PlayerPositionSet = Codes.PlayerPositionSet,
        TorneoAddToMatch = Codes.TorneoTableAddUserEvent,
        UpdateTorneoStats = Codes.UpdateTorneoStats
    }

    public enum CommandMessageCode : int
    {
        QueryMatchInfo = Codes.QueryMatchInfo
    }

    public enum DocumentMessageCode : int
    {
        ChatMessage = Codes.ChatMessage
    }

    /// <summary>
    /// The document codes as Client/ScoponeClientMatch sends them.
    /// </summary>
    public enum DOCUMENTS : int
    {
        CHAT = Codes.ChatMessage
    }

    /// <summary>
    /// The codes as Client/TressetteClientMatch and Server/ServerMatch read them as case labels, so
    /// they are int constants. Inside Ixlarix.GameManagement this class hides the enum of the same
    /// name in Types, which the files here use only through these constants.
    /// </summary>
    public static class GameProtocolMessageCodes
    {
        public const int EVENT_Player_Changed_Status = (int)Codes.PlayerChangedStatus;
        public const int EVENT_Match_Started = (int)Codes.MatchStarted;
        public const int EVENT_Match_Completed = (int)Codes.MatchFinished;
        public const int EVENT_Match_Suspended = (int)Codes.MatchSuspended;
        public const int EVENT_Card_Taken_From_CardStack = (int)Codes.CardTakenFromStack;
        public const int EVENT_Card_Discarded = (int)Codes.CardDiscarded;
        public const int EVENT_DiscardSet_Taken = (int)Codes.DiscardSetTaken;
        public const int EVENT_CardStack_Shuffled = (int)Codes.CardStackShuffled;
        public const int EVENT_CardStack_Cutted = (int)Codes.CardStackCutted;
        public const int EVENT_Cards_Distributed = (int)Codes.CardsDistributed;
        public const int EVENT_Pozzetti_Created = (int)Codes.PozzettiMaked;
        public const int EVENT_Player_Setted_Position = (int)Codes.PlayerPositionSet;
        public const int EVENT_Player_TurnedFor = (int)Codes.PlayerTurnedFor;
        public const int EVENT_Player_ReadyToPlay = (int)Codes.PlayerReadyToPlay;
        public const int EVENT_Player_ObservingMatch = (int)Codes.PlayerObservingMatch;
        public const int EVENT_Set_Started = (int)Codes.SetStarted;
        public const int EVENT_Set_Completed = (int)Codes.SetCompleted;
        public const int EVENT_Pozzetto_Taken = (int)Codes.PozzettoTaken;
        public const int EVENT_Poll_Completed = (int)Codes.PollCompleted;
        public const int EVENT_Abandon_Request_Allowed = (int)Codes.AbandonRequestAllowed;
        public const int EVENT_Match_Suspended_Accepted = (int)Codes.SuspensionRequestAllowed;
        public const int EVENT_LastTurnRound = (int)Codes.TurnLastRound;
        public const int EVENT_Technical_Abandon_Request_Allowed = (int)Codes.TechnicalAbandonAllowed;
        public const int COMMAND_Poll_Request = (int)Codes.PollRequest;
        public const int RESPONSE_AbandonRequest = (int)Codes.AbandonRequest;
        public const int RESPONSE_SuspensionRequest = (int)Codes.SuspensionRequest;
        public const int RESPONSE_TechnicalAbandonRequest = (int)Codes.TechnicalAbandonRequest;
        public const int RESPONSE_Tressette_CardSet_PulledDown = (int)Codes.GetCardSetPulledDown;
        public const int Chat_Message = (int)Codes.ChatMessage;

        /// <summary>
        /// No code of the enum is a rejoin: the two take the join codes of a match, the event and
        /// the command, so that they stay apart.
        /// </summary>
        public const int EVENT_MESSAGE_MATCH_REJOIN_REQUEST = (int)Codes.PlayerJoinMatch;
        public const int EVENT_MESSAGE_CHANNEL_REJOIN_REQUEST = (int)Codes.JoinMatch;
        public const int EVENT_MESSAGE_TORNEO_TIMEOUT = (int)Codes.TurnLastRound;
        public const int EVENT_MESSAGE_PLAYER_BLACKLISTED = (int)Codes.BlackListDenied;
        public const int EVENT_MESSAGE_PLAYER_BANNED = (int)Codes.PlayerBanned;
        public const int COMMAND_MESSAGE_SHUFFLING = (int)Codes.Shuffling;
        public const int COMMAND_MESSAGE_REQUEST_CARDS_DISTRIBUTION = (int)Codes.DistributeCards;
        public const int COMMAND_MESSAGE_MAKE_POZZETTI = (int)Codes.MakePozzetti;
        public const int COMMAND_MESSAGE_CUT_CARDSTACK = (int)Codes.CutCardStack;
        public const int COMMAND_MESSAGE_TAKE_CARD_FROM_STACK = (int)Codes.TakeCardFromStack;
        public const int COMMAND_MESSAGE_DISCARD_CARD = (int)Codes.DiscardCard;
        public const int COMMAND_MESSAGE_PULL_DOWN_CARDSET = (int)Codes.PullDownCardSet;
        public const int COMMAND_MESSAGE_TAKE_DISCARD_SET = (int)Codes.TakeDiscardSet;
        public const int COMMAND_MESSAGE_SET_PLAYER_PERSONAL_STATUS = (int)Codes.ChangePlayerStatus;
        public const int COMMAND_MESSAGE_SET_PLAYER_POSITION = (int)Codes.SetPlayerPosition;
        public const int COMMAND_MESSAGE_READY_TO_PLAY = (int)Codes.ReadyToPlay;
        public const int COMMAND_MESSAGE_PLAYER_OBSERVING_MATCH = (int)Codes.ObserveMatch;
        public const int COMMAND_MESSAGE_GET_MATCH_DETAILS = (int)Codes.UpdateMatch;
        public const int COMMAND_MESSAGE_GET_MATCH_DETAILS_FOR_OBSERVER = (int)Codes.UpdateMatchForObserver;
        public const int COMMAND_MESSAGE_ASK_FOR_SUBSTITUTION = (int)Codes.Substitution;
        public const int COMMAND_MESSAGE_ABBANDON_REQUEST = (int)Codes.AbandonRequest;
        public const int COMMAND_MESSAGE_SUSPENSION_REQUEST = (int)Codes.SuspensionRequest;
        public const int COMMAND_MESSAGE_GET_ALL_CARDSTACK = (int)Codes.GetAllCardsStack;
        public const int COMMAND_MESSAGE_GET_MATCH_STEPS = (int)Codes.GetMatchSteps;
        public const int COMMAND_MESSAGE_TECHNICAL_ABBANDON_REQUEST = (int)Codes.TechnicalAbandonRequest;
        public const int COMMAND_MESSAGE_NO_REASON_ABBANDON = (int)Codes.NoReasonAbandon;
        public const int COMMAND_MESSAGE_START_TO_PLAY = (int)Codes.StartToPlay;
        public const int DOCUMENT_MESSAGE_CHAT_MESSAGE = (int)Codes.ChatMessage;
        public const int DOCUMENT_MESSAGE_RESPONSE_POLL = (int)Codes.ResponseToPoll;
    }

    /// <summary>
    /// The poll answers of PollManager as Client/TressetteClientMatch reads them.
    /// </summary>
    public static class PollAnswers
    {
        public const int RESPONSE_POLL_WAIT_FOR_SUBSTITUTION = PollManager.POLL_WAITRETURN;
        public const int RESPONSE_POLL_PLVT = PollManager.POLL_ALLOWANOTHER;
        public const int RESPONSE_POLL_WAIT_USER_IN_MATCH = PollManager.POLL_WAITANOTHER;
        public const int RESPONSE_POLL_COMPLETED_NOT_PLAY = PollManager.POLL_CLOSEMATCH;
        public const int RESPONSE_POLL_REFUSED_NOT_AID = PollManager.POLL_REFUSEABANDON;
        public const int RESPONSE_POLL_REFUSED_NOT_SUSPENSION = PollManager.POLL_REFUSESUSPENSION;
        public const int RESPONSE_POLL_REFUSED_NOT_TECNICAL_AID = PollManager.POLL_REFUSETECHNICALABANDON;

        /// <summary>
        /// PollManager has one answer to close the match; these closings by seat and timeout are
        /// sent by no server here, and follow its last code so that each case stays apart.
        /// </summary>
        public const int RESPONSE_POLL_COMPLETED_NOT_PLAY_NORD_HASNT_TIMOUT = PollManager.POLL_REFUSETECHNICALABANDON + 1;
        public const int RESPONSE_POLL_COMPLETED_NOT_PLAY_EST_HASNT_TIMOUT = PollManager.POLL_REFUSETECHNICALABANDON + 2;
        public const int RESPONSE_POLL_COMPLETED_NOT_PLAY_SUD_HASNT_TIMOUT = PollManager.POLL_REFUSETECHNICALABANDON + 3;
        public const int RESPONSE_POLL_COMPLETED_NOT_PLAY_OVEST_HASNT_TIMOUT = PollManager.POLL_REFUSETECHNICALABANDON + 4;
        public const int RESPONSE_POLL_COMPLETED_NOT_PLAY_NORD_HAS_TIMEOUT = PollManager.POLL_REFUSETECHNICALABANDON + 5;
        public const int RESPONSE_POLL_COMPLETED_NOT_PLAY_EST_HAS_TIMEOUT = PollManager.POLL_REFUSETECHNICALABANDON + 6;
        public const int RESPONSE_POLL_COMPLETED_NOT_PLAY_SUD_HAS_TIMEOUT = PollManager.POLL_REFUSETECHNICALABANDON + 7;
        public const int RESPONSE_POLL_COMPLETED_NOT_PLAY_OVEST_HAS_TIMEOUT = PollManager.POLL_REFUSETECHNICALABANDON + 8;
    }

    /// <summary>
    /// The codes as Server/TressetteServerMatch reads them.
    /// </summary>
    public static class CommandMessageCodes
    {
        public const int TRESSETTE_SHUFFLE_CARD_STACK = (int)Codes.Shuffling;
        public const int TRESSETTE_DISTRIBUTE_CARDS = (int)Codes.DistributeCards;
        public const int TRESSETTE_MAKE_POZZETTI = (int)Codes.MakePozzetti;
        public const int TRESSETTE_CUT_CARD_STACK = (int)Codes.CutCardStack;
        public const int TRESSETTE_TAKE_A_CARD_FROM_STACK = (int)Codes.TakeCardFromStack;
        public const int TRESSETTE_DISCARD_CARD = (int)Codes.DiscardCard;
        public const int TRESSETTE_TAKE_THE_DISCARD_SET = (int)Codes.TakeDiscardSet;
        public const int TRESSETTE_PLAYER_CHANGE_STATUS = (int)Codes.ChangePlayerStatus;
        public const int TRESSETTE_SET_MATCH_POSITION = (int)Codes.SetPlayerPosition;
        public const int TRESSETTE_READY_TO_PLAY = (int)Codes.ReadyToPlay;
        public const int TRESSETTE_OBSERVE_MATCH = (int)Codes.ObserveMatch;
        public const int TRESSETTE_GET_MATCH_DETAILS = (int)Codes.UpdateMatch;
        public const int TRESSETTE_GET_MATCH_DETAILS_FOR_OBSERVER = (int)Codes.UpdateMatchForObserver;
        public const int TRESSETTE_SUBSTITUTION = (int)Codes.Substitution;
        public const int TRESSETTE_ABANDON_REQUEST = (int)Codes.AbandonRequest;
        public const int TRESSETTE_SUSPENSION_REQUEST = (int)Codes.SuspensionRequest;
        public const int TRESSETTE_GET_MATCH_STEPS = (int)Codes.GetMatchSteps;
        public const int TRESSETTE_TECHNICAL_ABANDON_REQUEST = (int)Codes.TechnicalAbandonRequest;
        public const int NO_REASON_ABANDON = (int)Codes.NoReasonAbandon;
        public const int TRESSETTE_GET_WONHANDPLAYERID = (int)Codes.GetPlayerWhoStartHandID;
    }

    public static class DocumentMessageCodes
    {
        public const int NORMAL_CHAT_MESSAGE_RECEIVE = (int)Codes.ChatMessage;
        public const int POLL_RESPONSE = (int)Codes.ResponseToPoll;
    }

    public static class EventMessageCodes
    {
        public const int PLAYER_SET_POSITION = (int)Codes.PlayerPositionSet;
    }
}
