// Stand-in for Outlook's windows (_Explorer/Explorer, Explorers, _Inspector/Inspector, Inspectors,
// Selection): the explorers and inspectors the stand-in Outlook runner opens, with the folder shown, the
// items selected or the item open in each; closing an inspector raises its item's Close.
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Outlook
{
    public partial interface _Explorer
    {
        MAPIFolder CurrentFolder { get; set; }
        Selection Selection { get; }
    }

    public partial class Explorer : _Explorer
    {
        public Explorer(MAPIFolder currentFolder)
        {
            CurrentFolder = currentFolder;
        }

        public string Caption => CurrentFolder.Name + " - Outlook";

        public MAPIFolder CurrentFolder { get; set; }

        public Selection Selection { get; } = new Selection();

        /// <summary>The reply or forward being written in the reading pane, or Nothing.</summary>
        public object ActiveInlineResponse { get; set; }

        public void ClearSelection() => Selection.List.Clear();
    }

    public partial class Selection : IEnumerable
    {
        internal List<object> List { get; } = new List<object>();

        public int Count => List.Count;

        /// <summary>The selected item at a 1-based position.</summary>
        public object this[object Index] => List[System.Convert.ToInt32(Index) - 1];

        public void Add(object item) => List.Add(item);

        public IEnumerator GetEnumerator() => new List<object>(List).GetEnumerator();
    }

    public partial interface _Inspector
    {
        object CurrentItem { get; }
    }

    public partial class Inspector : _Inspector
    {
        public Inspector(object currentItem)
        {
            CurrentItem = currentItem;
        }

        public string Caption => (string)((dynamic)CurrentItem).Subject + " - Message";

        public object CurrentItem { get; }

        /// <summary>Closes the inspector, saving its item first with olSave; the item's Close goes first to its connected event sinks.</summary>
        public void Close(OlInspectorClose SaveMode)
        {
            var e = new AddinExpress.MSO.ADXCancelEventArgs();
            foreach (var sink in AddinExpress.MSO.ADXOutlookItemEvents.SinksOf(CurrentItem))
            {
                sink.ProcessClose(e);
            }
            if (e.Cancel)
            {
                return;
            }
            if (SaveMode == OlInspectorClose.olSave)
            {
                ((dynamic)CurrentItem).Save();
            }
            Closed?.Invoke(this);
        }

        /// <summary>The inspector was closed: the runner takes it off the open windows.</summary>
        public event System.Action<Inspector> Closed;
    }

    /// <summary>The open explorers or inspectors, 1-based.</summary>
    public partial class Explorers : IEnumerable
    {
        internal List<Explorer> List { get; } = new List<Explorer>();

        public int Count => List.Count;

        public Explorer this[object Index] => List[System.Convert.ToInt32(Index) - 1];

        public IEnumerator GetEnumerator() => new List<Explorer>(List).GetEnumerator();
    }

    public partial class Inspectors : IEnumerable
    {
        internal List<Inspector> List { get; } = new List<Inspector>();

        public int Count => List.Count;

        public Inspector this[object Index] => List[System.Convert.ToInt32(Index) - 1];

        public IEnumerator GetEnumerator() => new List<Inspector>(List).GetEnumerator();
    }
}
