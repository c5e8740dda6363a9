/*
 * Holds a property name for a property; the protected constructor means only derived attributes,
 * like OutlookPropertyNameAttribute, can be applied.
 */
using System;

namespace Zenbetra.Outlook.Objects.Attributes
{
    [AttributeUsage(AttributeTargets.Property)]
    public class RuntimePropertyNameAttribute : Attribute
    {
        protected RuntimePropertyNameAttribute(string propertyName)
        {
            PropertyName = propertyName;
        }

        public string PropertyName { get; }
    }
}
