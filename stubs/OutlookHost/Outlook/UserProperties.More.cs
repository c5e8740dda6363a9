// Stand-in for Outlook's UserProperties.Add: adds (or replaces) a user property of the opened item, the
// same one Redemption's RDOUserProperties shows.
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class UserProperties
    {
        public UserProperty Add(string Name, OlUserPropertyType Type, object AddToFolderFields = null, object DisplayFormat = null) =>
            new UserProperty(_properties.Add(Name, (rdoUserPropertyType)(int)Type));
    }
}
