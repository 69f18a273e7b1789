using System;
using Ixlarix.GameManagement.Server;

/// <summary>
/// The profile class that ASP.NET builds for a web site from the profile section (its "inherits"
/// type plus the properties): Mono's ProfileBase.Create makes a "ProfileCommon", and a program
/// that is not a web site has none to build, so the server holds it; Program resolves the name.
/// </summary>
public class ProfileCommon : ServerPlayerProfile
{
}
