/*
 * Holds match channels in a Hashtable keyed by MatchChannelId, with lookups by id or by name and
 * enumeration over the stored channels. Adding an id that is already present is ignored, so the
 * first channel stored under an id is kept. Removing an unknown id does nothing, and lookups by id
 * return null for an unknown id.
 */
using System;
using System.Collections;

namespace Ixlarix.GameManagement.Types
{
    public class MatchChannelCollection : IEnumerable
    {
        // Por referencia...
        private Hashtable matchChannels;

        public MatchChannelCollection()
        {
            matchChannels = new Hashtable();
        }

        //
        // Administration methods...
        //

        public void AddMatchChannel(IMatchChannel matchChannel)
        {
            // A duplicate id is skipped rather than passed to Hashtable.Add, which would throw.
            if (!ContainsMatchChannel(matchChannel.MatchChannelId))
            {
                matchChannels.Add(matchChannel.MatchChannelId, matchChannel);
            }
        }

        public void AddMatchChannels(ICollection matchChannelCollection)
        {
            foreach (IMatchChannel matchChannel in matchChannelCollection)
            {
                AddMatchChannel(matchChannel);
            }
        }

        public void ClearMatchChannels()
        {
            matchChannels.Clear();
        }

        public void RemoveMatchChannel(Guid matchChannelId)
        {
            if (ContainsMatchChannel(matchChannelId))
            {
                matchChannels.Remove(matchChannelId);
            }
        }

        public void RemoveMatchChannel(IMatchChannel matchChannel)
        {
            RemoveMatchChannel(matchChannel.MatchChannelId);
        }

        public Boolean ContainsMatchChannel(IMatchChannel matchChannel)
        {
            return ContainsMatchChannel(matchChannel.MatchChannelId);
        }

        public Boolean ContainsMatchChannel(Guid matchChannelId)
        {
            return matchChannels.ContainsKey(matchChannelId);
        }

        /// <summary>
        /// Returns the Hashtable's live Values collection, so later adds and removals show through
        /// it.
        /// </summary>
        public ICollection GetMatchChannels()
        {
            return matchChannels.Values;
        }

        public IEnumerator GetEnumerator()
        {
            // Hashtable order is unspecified, so enumeration order is not insertion order.
            return matchChannels.Values.GetEnumerator();
        }

        public IMatchChannel GetMatchChannelById(Guid matchChannelId)
        {
            IMatchChannel matchChannel = null;

            if (ContainsMatchChannel(matchChannelId))
            {
                matchChannel = (IMatchChannel)matchChannels[matchChannelId];
            }


            return matchChannel;
        }

        /// <summary>
        /// Linear, case-sensitive scan by name. Returns Guid.Empty when no name matches; when
        /// several channels share a name, the one found first in hash order wins.
        /// </summary>
        public Guid GetMatchChannelId(String matchChannelName)
        {
            Guid matchChannelId = Guid.Empty;
            foreach (IMatchChannel matchChannel in matchChannels.Values)
            {
                if (matchChannel.MatchChannelName == matchChannelName)
                {
                    matchChannelId = matchChannel.MatchChannelId;
                    break;
                }
            }

            return matchChannelId;
        }
    }
}
