using System;
using System.Windows.Markup;

namespace Zenbetra.Outlook.WPF.Converters
{
    /// <summary>
    /// Lets a converter be written inline in a binding, without a resource entry.
    /// </summary>
    public abstract class BaseConverter : MarkupExtension
    {
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return this;
        }
    }
}
