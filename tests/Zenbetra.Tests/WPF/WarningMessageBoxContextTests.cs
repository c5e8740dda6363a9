/*
 * Tests WarningMessageBoxContext, built from four message keys, a dialog type, a title, flags and
 * preset justifications. They cover the selection each button records, the guardian prompt,
 * failure on a missing key, and how the justification string is chosen. The last two tests show
 * typed text taking precedence over the selected preset, and each preset keeping its own typed
 * text.
 */
using System.Collections.Generic;
using Xunit;
using Zenbetra.Outlook.WPF.Models.PresetJustifications;
using Zenbetra.Outlook.WPF.ViewModels;

namespace Zenbetra.Tests.WPF
{
    // The warning dialog's context as Checker reads it back. Closing the window and the regex
    // validation rule need WPF and are not run here.
    public class WarningMessageBoxContextTests
    {
        /// <summary>
        /// Builds a new dictionary on each call, so a test can remove a key without affecting
        /// others.
        /// </summary>
        private static Dictionary<string, string> Messages() => new Dictionary<string, string>
        {
            ["AlertMessage"] = "{\\rtf1 short}",
            ["AlertDetailedMessage"] = "{\\rtf1 detailed}",
            ["AlertPlaintextMessage"] = "short",
            ["AlertDetailedPlaintextMessage"] = "detailed",
        };

        private static WarningMessageBoxContext Context(string type, bool showJustification, params PresetJustificationEntry[] presets)
            => new WarningMessageBoxContext(Messages(), type, "Zenbetra Warning", true, showJustification,
                                            new List<PresetJustificationEntry>(presets), false, "", "", true);

        [Theory]
        [InlineData("warning", "Yes", "Add", "No")]
        [InlineData("Block", "Yes", "Add", "Ok")]
        public void ButtonsRecordTheUserSelection(string type, string yes, string add, string no)
        {
            // Yes and Add record the same values for both types, but No records "Ok" when the type
            // is "Block".
            var context = Context(type, false);
            context.ResponseYesCommand.Execute(null);
            Assert.Equal(yes, context.UserSelection);
            context.ResponseAddCommand.Execute(null);
            Assert.Equal(add, context.UserSelection);
            context.ResponseNoCommand.Execute(null);
            Assert.Equal(no, context.UserSelection);
        }

        [Fact]
        public void GuardianPromptAddsTheInstructionAndMissingKeysThrow()
        {
            // The "guardian" type appends an instruction, while "warning" keeps the RTF
            // AlertMessage unchanged.
            Assert.EndsWith("Please select what you would have clicked on...", Context("guardian", false).Message);
            Assert.Equal("{\\rtf1 short}", Context("warning", false).Message);

            var messages = Messages();
            messages.Remove("AlertDetailedPlaintextMessage");
            // Removing one key makes construction throw, so every key is read when the context is
            // built.
            Assert.Throws<KeyNotFoundException>(() => new WarningMessageBoxContext(messages, "warning", "", false, false,
                                                                                    new List<PresetJustificationEntry>(), false, "", ""));
        }

        [Fact]
        public void TypedJustificationWinsOverThePreset()
        {
            var context = Context("warning", true, new PresetJustificationEntry { Preset = "Client asked" },
                                                   new PresetJustificationEntry { Preset = "Internal" });
            // With presets shown but none selected, the Add button is disabled and the
            // justification is empty.
            Assert.False(context.AddSendButtonEnabled);
            Assert.Equal(string.Empty, context.GetJustificationString());

            context.SelectedIndex = 1;
            // The selected preset's text is used until something is typed. Typed text then
            // replaces it.
            Assert.Equal("Internal", context.GetJustificationString());
            context.Justification = "Approved by legal";
            Assert.Equal("Approved by legal", context.GetJustificationString());

            context.ShowJustification = false;
            // Hiding the justification returns an empty string even when typed text exists.
            Assert.Equal(string.Empty, context.GetJustificationString());
        }

        [Fact]
        public void EachPresetKeepsItsOwnTypedText()
        {
            var context = Context("warning", true, new PresetJustificationEntry { Preset = "A" },
                                                   new PresetJustificationEntry { Preset = "B" });
            context.SelectedIndex = 0;
            context.Justification = "text for A";
            context.SelectedIndex = 1;
            // Switching preset shows that preset's own text, which is empty for B at first.
            Assert.Equal(string.Empty, context.Justification);
            context.Justification = "text for B";

            context.SelectedIndex = 0;
            Assert.Equal("text for A", context.Justification);
            // Setting -1 is stored as 0, so clearing the selection lands on the first preset.
            context.SelectedIndex = -1;
            Assert.Equal(0, context.SelectedIndex);
            context.SelectedIndex = 1;
            Assert.Equal("text for B", context.Justification);
        }
    }
}
