// Stands in for Office core (Microsoft.Office.Core): the COM add-ins list and the language settings of the
// host application, held in memory and filled by the stand-in Outlook.
using System.Collections.Generic;

namespace Microsoft.Office.Core
{
    public enum MsoAppLanguageID
    {
        msoLanguageIDUI = 2
    }

    public class LanguageSettings
    {
        private readonly Dictionary<MsoAppLanguageID, int> _ids = new Dictionary<MsoAppLanguageID, int>();

        /// <summary>Starts every language as the given LCID (1033 is en-US).</summary>
        public LanguageSettings(int lcid = 1033)
        {
            _ids[MsoAppLanguageID.msoLanguageIDUI] = lcid;
        }

        public int LanguageID(MsoAppLanguageID id) => _ids[id];
    }

    public class COMAddIn
    {
        public string ProgId { get; set; }

        public string Description { get; set; }

        public string Guid { get; set; }

        public bool Connect { get; set; }

        public int Creator { get; set; }
    }

    /// <summary>The add-ins registered with the host; Item is 1-based or takes a ProgId.</summary>
    public class COMAddIns
    {
        private readonly List<COMAddIn> _list = new List<COMAddIn>();

        public int Count => _list.Count;

        public COMAddIn Item(object index) => index is string progId ? _list.Find(a => a.ProgId == progId) : _list[System.Convert.ToInt32(index) - 1];

        public void Add(COMAddIn addIn) => _list.Add(addIn);
    }
}
