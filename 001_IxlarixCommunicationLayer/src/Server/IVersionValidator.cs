/*
 * A version validator maps a client version string to a ValidatorResponse.
 */
using System;
using Ixlarix.CommunicationLayer.Networking;
namespace Ixlarix.CommunicationLayer.Server
{
    public interface IVersionValidator
    {
        ValidatorResponse Validate(String version);
    }

}
