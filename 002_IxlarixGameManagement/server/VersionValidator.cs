using System;
using Ixlarix.CommunicationLayer.Networking;
using Ixlarix.CommunicationLayer.Server;

namespace Ixlarix.LorraNor.Server
{
    /// <summary>
    /// Judges the client's version string against the current version and the lowest accepted
    /// one of the server's settings.
    /// </summary>
    public class VersionValidator : IVersionValidator
    {
        private Version current;
        private Version lowest;

        public VersionValidator(string current, string lowest)
        {
            this.current = new Version(current);
            this.lowest = new Version(lowest);
        }

        public ValidatorResponse Validate(String version)
        {
            Version client;
            if (!Version.TryParse(version, out client))
                return ValidatorResponse.Error;
            if (client >= current)
                return ValidatorResponse.OK;
            if (client >= lowest)
                return ValidatorResponse.UpdateRecommended;
            return ValidatorResponse.UpdateMandatory;
        }
    }
}
