using System.Collections.Specialized;
using System.Configuration;

namespace Ixlarix.GameManagement.Gateways
{
    /// <summary>
    /// The section the gateways read their database and game name from:
    /// <code>
    /// &lt;section name="gameConfiguration" type="Ixlarix.GameManagement.Gateways.GameConfiguration, Ixlarix.GameManagement" /&gt;
    /// &lt;gameConfiguration defaultProvider="BurracoGameDataGateway"&gt;
    ///   &lt;providers&gt;
    ///     &lt;add name="BurracoGameDataGateway" connectionString="..." gameName="Burraco" /&gt;
    ///     &lt;add name="TresetteGameDataGateway" connectionString="..." gameName="Tressette" /&gt;
    ///   &lt;/providers&gt;
    /// &lt;/gameConfiguration&gt;
    /// </code>
    /// </summary>
    public class GameConfiguration : ConfigurationSection
    {
        /// <summary>
        /// Null when the configuration file has no gameConfiguration section.
        /// </summary>
        public static GameConfiguration GetConfig()
        {
            return (GameConfiguration)ConfigurationManager.GetSection("gameConfiguration");
        }

        [ConfigurationProperty("defaultProvider")]
        public string DefaultProvider
        {
            get { return (string)base["defaultProvider"]; }
        }

        [ConfigurationProperty("providers")]
        public ProviderList Providers
        {
            get { return (ProviderList)base["providers"]; }
        }
    }

    /// <summary>
    /// The providers by name; an unknown name gives null.
    /// </summary>
    [ConfigurationCollection(typeof(Provider))]
    public class ProviderList : ConfigurationElementCollection
    {
        public new Provider this[string name]
        {
            get { return (Provider)BaseGet(name); }
        }

        protected override ConfigurationElement CreateNewElement()
        {
            return new Provider();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((Provider)element).Name;
        }
    }

    /// <summary>
    /// One provider: its name, and every other attribute as text in Attributes.
    /// </summary>
    public class Provider : ConfigurationElement
    {
        private NameValueCollection attributes = new NameValueCollection();

        [ConfigurationProperty("name", IsRequired = true, IsKey = true)]
        public string Name
        {
            get { return (string)base["name"]; }
        }

        public NameValueCollection Attributes
        {
            get { return attributes; }
        }

        /// <summary>
        /// A copy of an element (Mono's System.Web configuration copies those it reads) keeps the
        /// attributes too.
        /// </summary>
        protected override void Reset(ConfigurationElement parentElement)
        {
            base.Reset(parentElement);
            if (parentElement != null)
                attributes = new NameValueCollection(((Provider)parentElement).attributes);
        }

        protected override bool OnDeserializeUnrecognizedAttribute(string name, string value)
        {
            attributes[name] = value;
            return true;
        }
    }
}
