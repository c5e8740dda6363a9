namespace Zenbetra.Common.Logging
{
    /// <summary>
    /// The add-in's logger object. Its callers only create it (ThisAddIn.Methods.vb) and import its
    /// name; entries are written through createLogEntry with a <see cref="LogEntryType"/>.
    /// </summary>
    public class Logger
    {
    }
}
