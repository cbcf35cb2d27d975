// Stand-in for the configuration classes of Microsoft's Enterprise Library (EnterpriseLibrary.Common),
// which no registry here serves: only what the monitor services use, built on System.Configuration.
using System.Collections.Generic;
using System.Configuration;

namespace Microsoft.Practices.EnterpriseLibrary.Common.Configuration
{
    /// <summary>
    /// A configuration element keyed by its "name" attribute.
    /// </summary>
    public class NamedConfigurationElement : ConfigurationElement
    {
        [ConfigurationProperty("name", IsKey = true, IsRequired = true)]
        public string Name
        {
            get { return (string)this["name"]; }
            set { this["name"] = value; }
        }
    }

    public class SerializableConfigurationSection : ConfigurationSection
    {
    }

    /// <summary>
    /// The elements read from &lt;add name="..." .../&gt;, keyed by Name.
    /// </summary>
    public class NamedElementCollection<T> : ConfigurationElementCollection, IEnumerable<T>
        where T : NamedConfigurationElement, new()
    {
        public T Get(int index)
        {
            return (T)BaseGet(index);
        }

        public T Get(string name)
        {
            return (T)BaseGet(name);
        }

        public new IEnumerator<T> GetEnumerator()
        {
            for (int i = 0; i < Count; i++)
            {
                yield return Get(i);
            }
        }

        protected override ConfigurationElement CreateNewElement()
        {
            return new T();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((T)element).Name;
        }
    }
}
