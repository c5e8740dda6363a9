/*
 * Marks a property with a name string, which the base attribute exposes as PropertyName.
 */
using System;

namespace Zenbetra.Outlook.Objects.Attributes
{
    [AttributeUsage(AttributeTargets.Property)]
    public class OutlookPropertyNameAttribute : RuntimePropertyNameAttribute
    {
        public OutlookPropertyNameAttribute(string propertyName)
            : base(propertyName)
        {
        }
    }
}
