namespace Zenbetra.Outlook.WPF.Models.PresetJustifications
{
    /// <summary>
    /// One preset of the justification dropdown, as the check-email response lists it. An empty
    /// ValidationRegex means any text is accepted.
    /// </summary>
    public class PresetJustificationEntry
    {
        public string Preset { get; set; }
        public string ValidationRegex { get; set; }
        public string ValidationMessage { get; set; }
    }
}
