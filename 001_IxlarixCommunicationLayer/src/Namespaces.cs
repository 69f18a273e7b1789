// Namespaces the files name in their using lines; they hold no types of their own.
namespace Ixlarix.CommunicationLayer.Messaging { }
namespace Ixlarix.CommunicationLayer.Interfaces { }
namespace Ixlarix.CommunicationLayer.DataEngine { }
namespace Ixlarix.CommunicationLayer.Collections { }
namespace Ixlarix.Common.Log { }
