/*
 * Tallies votes for a poll. The constructor registers each allowed response code with a count of
 * zero, and AddResponse adds votes. IsCompleted reports when enough responses have arrived, and
 * GetWinnerResponseCode picks the code with the most votes, with ties going to the default code.
 */
using System.Collections.Generic;

using log4net;

using VelveMex.Debug;

namespace Ixlarix.GameManagement
{
    public class PollManager
    {
        public const int POLL_WAITRETURN         = 0;
        public const int POLL_ALLOWANOTHER       = 1;
        public const int POLL_WAITANOTHER        = 2;
        public const int POLL_CLOSEMATCH         = 3;
        public const int POLL_ALLOWABANDON       = 4;
        public const int POLL_REFUSEABANDON      = 5;
        public const int POLL_ALLOWSUSPENSION    = 6;
        public const int POLL_REFUSESUSPENSION   = 7;
        public const int POLL_ALLOWTECHNICALABANDON  = 8;
        public const int POLL_REFUSETECHNICALABANDON = 9;

        /// <summary>
        /// Vote count for each allowed response code. Its keys are fixed by the constructor, and
        /// only the counts change afterwards.
        /// </summary>
        private Dictionary<int, int>         pollResponses;
        private int                          defaultResponse;
        private int                          requiredResponses;
        private int                          receivedResponses;

        private ILog                         logger;

        public int                           RequiredResponses { get { return requiredResponses; } }
        public int                           ReceivedResponses { get { return receivedResponses; } }

        public PollManager(SortedList<int, string> allowedResponses, int defaultResponseCode, int requiredResponses)
        {
            pollResponses = new Dictionary<int, int>();
            foreach (KeyValuePair<int, string> response in allowedResponses)
            {
                pollResponses.Add(response.Key, 0);
            }
            defaultResponse = defaultResponseCode;
            this.requiredResponses = requiredResponses;
            receivedResponses = 0;

            logger = LogManager.GetLogger(GetType());
        }

        /// <summary>
        /// Every call counts toward completion, but only the first requiredResponses calls that
        /// carry an allowed code add a vote. An unknown code uses up a slot without voting.
        /// </summary>
        public void AddResponse(int responseCode)
        {
            receivedResponses++;
            if (receivedResponses <= requiredResponses)
            {
                if (pollResponses.ContainsKey(responseCode))
                {
                    pollResponses[responseCode]++;
                }
            }
        }

        public bool IsCompleted()
        {
            bool toReturn = false;
            if (receivedResponses >= requiredResponses)
            {
                toReturn = true;
            }
            return toReturn;
        }

        /// <summary>
        /// Existing counts are kept. Lowering the target to ReceivedResponses or below makes
        /// IsCompleted true at once.
        /// </summary>
        public void ChangeRequiredResponses(int requiredResponses)
        {
            this.requiredResponses = requiredResponses;
        }

        public int GetWinnerResponseCode()
        {
            int responses = 0;
            return GetWinnerResponseCode(out responses);
        }

        public int GetWinnerResponseCode(out int responses)
        {
            // Starting at a count of -1 lets the first entry win even with zero votes; an empty
            // poll returns -1 with responses set to -1.
            KeyValuePair<int, int> winner = new KeyValuePair<int, int>(-1, -1);
            responses = 0;
            foreach (KeyValuePair<int, int> response in pollResponses)
            {
                if (response.Value > winner.Value)
                {
                    winner = new KeyValuePair<int, int>(response.Key, response.Value);
                }
                else if (response.Value == winner.Value)
                {
                    // A tie replaces the leader only when the challenger is the default code, so
                    // the default wins any tie it is part of, and other ties keep whichever code
                    // the dictionary enumerated first. Example with default 1 and counts 0→2, 1→2,
                    // 2→1: the winner is 1 with 2 votes.
                    if (response.Key == defaultResponse)
                    {
                        winner = new KeyValuePair<int, int>(response.Key, response.Value);
                    }
                }
            }

            responses = winner.Value;
            return winner.Key;
        }
    }
}
