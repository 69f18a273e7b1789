/*
 * Event data that holds one read-only emoticon string, which is empty when built with no argument
 * and otherwise set to the value given.
 */
using System;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    public class EmoticonSelectedEventArgs:EventArgs
    {
        #region members

        string selectedEmoticon;

        #endregion

        #region properties

        public string SelectedEmoticon { get { return selectedEmoticon; } }

        #endregion

        #region constructors

        public EmoticonSelectedEventArgs() 
            : base() { selectedEmoticon = string.Empty; }
        /// <summary>
        /// The value is stored exactly as passed, including null.
        /// </summary>
        public EmoticonSelectedEventArgs(string selectedEmoticon)
            : base() { this.selectedEmoticon = selectedEmoticon; }

        #endregion
    }
}
