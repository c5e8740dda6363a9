using Xunit;
using Zenbetra.Windows.Forms;

namespace Zenbetra.Tests.WindowsForms
{
    public class ControlsTests
    {
        /// <summary>
        /// RichTextMessageBox is left out: its constructor sets Font on a RichTextBox, which measures
        /// it, and libgdiplus cannot measure a family from a PrivateFontCollection.
        /// </summary>
        [Fact]
        public void ButtonsConstructWithTheShippedFonts()
        {
            using (var accept = new AcceptButton())
            using (var cancel = new CancelButton())
            {
                Assert.Equal("Lato", accept.Font.FontFamily.Name);
                Assert.Equal(10f, accept.Font.Size);
                Assert.Equal("Lato", cancel.Font.FontFamily.Name);
                Assert.NotNull(Fonts.Instance.ApprecuLight);
                Assert.NotNull(Fonts.Instance.ApprecuMedium);
            }
        }
    }
}
