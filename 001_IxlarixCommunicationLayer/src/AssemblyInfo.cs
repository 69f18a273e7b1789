using System;
using System.Reflection;
using System.Runtime.InteropServices;
using log4net;

// Le informazioni generali relative a un gruppo sono controllate dal seguente
// insieme di attributi. Modificare i valori di questi attributi per alterare
// le informazioni associate a un gruppo.
[assembly: AssemblyTitle("Ixlarix.CommunicationLayer.Server")]
[assembly: AssemblyDescription("Communication layer server side assembly.")]
[assembly: AssemblyCompany("Ixlarix ")]
[assembly: AssemblyProduct("Common.Server")]
[assembly: AssemblyCopyright("Ixlarix 2008-2009")]
[assembly: AssemblyTrademark("Ixlarix 2008-2009")]
[assembly: AssemblyCulture("")]

// Se l'assembly è visibile all'exterior, impostare questo attributo su TRUE.
[assembly: ComVisible(false)]

// Il seguente GUID viene utilizzato per l'ID della libreria sui tipi se questo progetto esporrà dei tipi su COM
[assembly: Guid("4088eb93-98cc-436e-bab3-2cd4a93abc67")]

// Informazioni sulla versione di un assembly sono costituite dai seguenti quattro valori:
//
//      Versione principale
//      Versione secondaria 
//      Numero di build
//      Revisione
//
[assembly: AssemblyVersion("1.0.5000.10")]
[assembly: AssemblyFileVersion("1.0.5000.10")]
[assembly: log4net.Config.XmlConfigurator(ConfigFileExtension = "config", Watch = true)]
