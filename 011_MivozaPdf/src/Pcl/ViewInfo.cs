/*
 * Implements ViewLayout by handing every call to a wrapped layout held in valuesPosition. The
 * twelve properties, LoadPane, PrintToolbar, CloneMenu and both ReplaceQueue overloads forward
 * directly. The other twelve members go through internal virtual methods whose bodies also
 * forward, so a subclass changes what callers see through the interface by overriding only those
 * methods.
 */
namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Base of the ViewLayout wrappers (AddinDictionary, ReferenceDictionary): every member is
    /// forwarded to the wrapped layout valuesPosition as it is; subclasses override the members
    /// whose indices they convert through logToken.
    /// </summary>
    internal abstract class ViewInfo : ViewLayout
    {
        /// <summary>
        /// Every forwarded call reads this field when it is made; the constructor does not check
        /// it, so a null layout fails only at the first member used.
        /// </summary>
        protected ViewLayout valuesPosition;
        protected SelectionInvoker logToken;

        /// <summary>
        /// The first argument becomes valuesPosition and the second becomes logToken; the parameter
        /// names do not match the field names.
        /// </summary>
        protected ViewInfo(ViewLayout logID, SelectionInvoker childWindow)
        {
            this.valuesPosition = logID;
            this.logToken = childWindow;
        }

        /// <summary>
        /// Nothing is cached: each property read goes to the wrapped layout, so its changes show at
        /// once.
        /// </summary>
        int ViewLayout.CloseNode { get { return valuesPosition.CloseNode; } }
        int ViewLayout.ResolveAssembly { get { return valuesPosition.ResolveAssembly; } }
        int ViewLayout.DeletePackage { get { return valuesPosition.DeletePackage; } }
        int ViewLayout.JoinDirectory { get { return valuesPosition.JoinDirectory; } }
        int ViewLayout.OpenNode { get { return valuesPosition.OpenNode; } }
        int ViewLayout.CopyView { get { return valuesPosition.CopyView; } }
        int ViewLayout.ClearControl { get { return valuesPosition.ClearControl; } }
        int ViewLayout.OpenPage { get { return valuesPosition.OpenPage; } }
        int ViewLayout.CleanStore { get { return valuesPosition.CleanStore; } }
        int ViewLayout.ToggleActivity { get { return valuesPosition.ToggleActivity; } }
        int ViewLayout.NavigateTextFile { get { return valuesPosition.NavigateTextFile; } }
        int ViewLayout.ExtractBitmap { get { return valuesPosition.ExtractBitmap; } }

        /// <summary>
        /// These members have no virtual hook, so a subclass cannot alter them by overriding, and
        /// they reach the wrapped layout unchanged.
        /// </summary>
        void ViewLayout.LoadPane(int logID, int childWindow) { valuesPosition.LoadPane(logID, childWindow); }
        void ViewLayout.PrintToolbar() { valuesPosition.PrintToolbar(); }
        MenuItemSet ViewLayout.CloneMenu(MenuItemSet logID) { return valuesPosition.CloneMenu(logID); }
        MenuItemSet ViewLayout.ReplaceQueue(MenuItemSet logID) { return valuesPosition.ReplaceQueue(logID); }
        /// <summary>
        /// The parameterless ReplaceQueue is a separate overload from the MemuItemSet one and is
        /// forwarded on its own.
        /// </summary>
        int ViewLayout.ReplaceQueue() { return valuesPosition.ReplaceQueue(); }

        /// <summary>
        /// Each explicit member calls the internal virtual method of the same name, so dispatch
        /// reaches the most derived override even when the object is used through ViewLayout.
        /// </summary>
        int ViewLayout.RegisterMenu(int logID) { return RegisterMenu(logID); }
        int ViewLayout.FindMenuItem(int logID) { return FindMenuItem(logID); }
        int ViewLayout.FormatResource(int logID, int childWindow) { return FormatResource(logID, childWindow); }
        int ViewLayout.SortWindow(int logID, int childWindow) { return SortWindow(logID, childWindow); }
        int ViewLayout.CopyConnection(int logID) { return CopyConnection(logID); }
        int ViewLayout.ReduceClient(int logID) { return ReduceClient(logID); }
        int ViewLayout.ConnectPackage(int logID) { return ConnectPackage(logID); }
        int ViewLayout.CopyPackage(int logID) { return CopyPackage(logID); }
        int ViewLayout.SplitDisk(int logID) { return SplitDisk(logID); }
        int ViewLayout.CleanStream(int logID) { return CleanStream(logID); }
        MemorySet ViewLayout.CopyDialog(MemorySet logID, int childWindow) { return CopyDialog(logID, childWindow); }
        MemorySet ViewLayout.DeleteDialog(MemorySet logID, int childWindow) { return DeleteDialog(logID, childWindow); }

        /// <summary>
        /// The default bodies pass arguments and results through unchanged; an override can call
        /// base to get the wrapped layout's answer and then adjust it.
        /// </summary>
        internal virtual int RegisterMenu(int logID) { return valuesPosition.RegisterMenu(logID); }
        internal virtual int FindMenuItem(int logID) { return valuesPosition.FindMenuItem(logID); }
        internal virtual int FormatResource(int logID, int childWindow) { return valuesPosition.FormatResource(logID, childWindow); }
        internal virtual int SortWindow(int logID, int childWindow) { return valuesPosition.SortWindow(logID, childWindow); }
        internal virtual int CopyConnection(int logID) { return valuesPosition.CopyConnection(logID); }
        internal virtual int ReduceClient(int logID) { return valuesPosition.ReduceClient(logID); }
        internal virtual int ConnectPackage(int logID) { return valuesPosition.ConnectPackage(logID); }
        internal virtual int CopyPackage(int logID) { return valuesPosition.CopyPackage(logID); }
        internal virtual int SplitDisk(int logID) { return valuesPosition.SplitDisk(logID); }
        internal virtual int CleanStream(int logID) { return valuesPosition.CleanStream(logID); }
        /// <summary>
        /// The MemorySet argument is passed on as it is, and the wrapped layout's result is
        /// returned directly.
        /// </summary>
        internal virtual MemorySet CopyDialog(MemorySet logID, int childWindow) { return valuesPosition.CopyDialog(logID, childWindow); }
        internal virtual MemorySet DeleteDialog(MemorySet logID, int childWindow) { return valuesPosition.DeleteDialog(logID, childWindow); }
    }
}
