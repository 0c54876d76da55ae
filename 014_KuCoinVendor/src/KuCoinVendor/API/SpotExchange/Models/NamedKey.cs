/*
 * Simple mutable pair of a name and a key, both set by the constructor and reassignable
 * afterwards.
 */
namespace KuCoinVendor.API.SpotExchange.Models
{
    class NamedKey
    {
        string name;

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        string key;

        public string Key
        {
            get { return key; }
            set { key = value; }
        }

        public NamedKey(string name, string key)
        {
            Name = name;
            Key = key;
        }
    }
}
