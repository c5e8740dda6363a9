/*
 * Internal contract of twelve read-only integer properties and methods mostly mapping integers to
 * integers, plus members taking or returning MenuItemSet and MemorySet values.
 */
namespace Mivoza.Pdf.Pcl
{
    internal interface ViewLayout
    {
        int CloseNode { get; }
        int ResolveAssembly { get; }
        int DeletePackage { get; }
        int JoinDirectory { get; }
        int OpenNode { get; }
        int CopyView { get; }
        int ClearControl { get; }
        int OpenPage { get; }
        int CleanStore { get; }
        int ToggleActivity { get; }
        int NavigateTextFile { get; }
        int ExtractBitmap { get; }
        int RegisterMenu(int logID);
        int FindMenuItem(int logID);
        int FormatResource(int logID, int childWindow);
        int SortWindow(int logID, int childWindow);
        int CopyConnection(int logID);
        int ReduceClient(int logID);
        int ConnectPackage(int logID);
        /// <summary>
        /// LoadPane and PrintToolbar are the only members returning nothing.
        /// </summary>
        void LoadPane(int logID, int childWindow);
        void PrintToolbar();
        MenuItemSet CloneMenu(MenuItemSet logID);
        int CopyPackage(int logID);
        int SplitDisk(int logID);
        /// <summary>
        /// ReplaceQueue is overloaded: this form maps a MenuItemSet to a MenuItemSet; the next
        /// takes no argument and returns an int.
        /// </summary>
        MenuItemSet ReplaceQueue(MenuItemSet logID);
        int ReplaceQueue();
        int CleanStream(int logID);
        /// <summary>
        /// CopyDialog and DeleteDialog share the same (MemorySet, int) to MemorySet signature.
        /// </summary>
        MemorySet CopyDialog(MemorySet logID, int childWindow);
        MemorySet DeleteDialog(MemorySet logID, int childWindow);
    }
}
