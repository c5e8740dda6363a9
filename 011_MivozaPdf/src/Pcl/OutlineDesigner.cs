/*
 * Declares an internal contract extending MethodService: two integer properties, one method
 * building a DialogContext from two integers, and two methods with identical MemorySet-returning
 * signatures.
 */
namespace Mivoza.Pdf.Pcl
{
    internal interface OutlineDesigner : MethodService
    {
        int RebuildSelection { get; }
        int DetachBuilder { get; }
        DialogContext PrintCommand(int logID, int childWindow);
        MemorySet DisablePlugin(int logID, int childWindow, int optionsMap, DialogContext fontInitialized, MemorySet currentHandler);
        MemorySet AttachSymbol(int logID, int childWindow, int optionsMap, DialogContext fontInitialized, MemorySet currentHandler);
    }
}
