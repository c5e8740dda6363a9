namespace Zenbetra.Outlook.WPF.Enums
{
    /// <summary>
    /// Members have implicit values 0 to 3; reordering them changes those values.
    /// </summary>
    public enum ButtonStyleEnum
    {
        EmptyRedButtonStyle,
        FullRedButtonStyle,
        FullBlueButtonStyle,
        EmptyGreyButtonStyle,
        // The names the add-in uses for the same styles.
        Primary = FullBlueButtonStyle,
        Secondary = EmptyGreyButtonStyle,
        Negative = FullRedButtonStyle
    }
}
