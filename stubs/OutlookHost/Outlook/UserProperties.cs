// Stand-in for Outlook's UserProperties and UserProperty: the user-defined properties of an opened item,
// the same ones Redemption's RDOUserProperties shows for the message.
using System.Collections;
using System.Linq;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class UserProperties : IEnumerable
    {
        private readonly RDOUserProperties _properties;

        internal UserProperties(RDOUserProperties properties)
        {
            _properties = properties;
        }

        public int Count => _properties.Count;

        /// <summary>
        /// This stub ignores Custom, while Outlook's Find uses it to choose between custom
        /// properties (true, the default) and system properties.
        /// </summary>
        public UserProperty Find(string Name, object Custom = null)
        {
            var property = _properties.Find(Name);
            return property == null ? null : new UserProperty(property);
        }

        public IEnumerator GetEnumerator() =>
            _properties.Cast<RDOUserProperty>().Select(p => new UserProperty(p)).ToList().GetEnumerator();
    }

    public partial class UserProperty
    {
        private readonly RDOUserProperty _property;

        internal UserProperty(RDOUserProperty property)
        {
            _property = property;
        }

        public string Name => _property.Name;

        public dynamic Value
        {
            get => _property.Value;
            set => _property.Value = value;
        }
    }
}
