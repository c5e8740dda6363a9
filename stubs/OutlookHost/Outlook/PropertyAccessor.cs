// Stand-in for Outlook's PropertyAccessor: reads and writes the MAPI properties of an item, attachment or
// address entry by proptag or DASL name; reading a property the object does not have is an error, as in
// Outlook.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class PropertyAccessor
    {
        private readonly Func<object, object> _get;
        private readonly Action<object, object> _set;

        internal PropertyAccessor(Func<object, object> get, Action<object, object> set)
        {
            _get = get;
            _set = set;
        }

        public object GetProperty(string SchemaName)
        {
            return _get(SchemaName)
                ?? throw new COMException("The property \"" + SchemaName + "\" is unknown or cannot be found.", unchecked((int)0x8004010F));
        }

        public void SetProperty(string SchemaName, object Value) => _set(SchemaName, Value);
    }
}
