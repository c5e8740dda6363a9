/*
 * Marks a property with a name string, passed to the shared base attribute's PropertyName.
 */
using System;

namespace Zenbetra.Outlook.Objects.Attributes
{
    [AttributeUsage(AttributeTargets.Property)]
    public class RedemptionItemPropertyNameAttribute : RuntimePropertyNameAttribute
    {
        public RedemptionItemPropertyNameAttribute(string propertyName)
            : base(propertyName)
        {
        }
    }
}
