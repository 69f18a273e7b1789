/*
 * Event payload for the two sides of a poll. One form holds a question with its allowed responses
 * keyed by an integer code. The other form holds the winning response code with a message.
 */
using System;
using System.Collections.Generic;

namespace Ixlarix.GameManagement
{
    [Serializable]
    public class PollEventArgs : EventArgs
    {
        // Inner fields
        private string question;
        /// <summary>
        /// Kept ordered by code. Because SortedList.Add throws ArgumentException on an existing
        /// key, adding the same code twice fails.
        /// </summary>
        private SortedList<int, string> allowedResponses;
        private int winnerResponseCode;
        private string responseMessage;

        // Properties
        public string Question
        {
            get { return question; }
        }
        public SortedList<int, string> AllowedResponses
        {
            get { return allowedResponses; }
        }
        public int WinnerResponseCode
        {
            get { return winnerResponseCode; }
        }
        public string ResponseMessage
        {
            get { return responseMessage; }
        }

        // Constructors
        public PollEventArgs(string question)
        {
            this.allowedResponses = new SortedList<int,string>();
            this.question = question;
            // -1 marks that no winner has been chosen in the question form.
            this.winnerResponseCode = -1;
            this.responseMessage = String.Empty;
        }

        /// <summary>
        /// In the result form, the question is empty and the response list starts empty.
        /// </summary>
        public PollEventArgs(int winnerResponseCode, string responseMessage)
        {
            this.allowedResponses = new SortedList<int, string>();
            this.question = String.Empty;
            this.winnerResponseCode = winnerResponseCode;
            this.responseMessage = responseMessage;
        }

        public void AddAllowedResponse(int code, string response)
        {
            allowedResponses.Add(code, response);
        }

        public void ClearAllowedResponses()
        {
            allowedResponses.Clear();
        }
    }
}
