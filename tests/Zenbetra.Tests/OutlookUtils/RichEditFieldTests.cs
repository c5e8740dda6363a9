using System;
using System.Reflection;
using OutlookUtils;
using Xunit;

namespace Zenbetra.Tests.OutlookUtilsParts
{
    /// <summary>
    /// Only the label mapping runs under Mono: everything else in RichEditField goes through user32
    /// and the RichEdit COM object of a live inspector.
    /// </summary>
    public class RichEditFieldTests
    {
        [Theory]
        [InlineData("To", 1)]
        [InlineData("Кому", 1)]
        [InlineData("cc", 2)]
        [InlineData("Копия", 2)]
        [InlineData("BCC", 3)]
        [InlineData("ск", 3)]
        [InlineData("Subject", 0)]
        public void MapsTheFieldLabelToTheRecipientType(string label, int type)
        {
            var field = Activator.CreateInstance(typeof(RichEditField), BindingFlags.NonPublic | BindingFlags.Instance, null, new object[] { IntPtr.Zero, 16 }, null);
            var getRecipientType = typeof(RichEditField).GetMethod("GetRecipientType", BindingFlags.NonPublic | BindingFlags.Instance);
            Assert.Equal(type, getRecipientType.Invoke(field, new object[] { label }));
        }

    }
}
