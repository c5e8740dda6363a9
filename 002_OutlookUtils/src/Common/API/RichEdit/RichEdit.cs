using System;
using System.Runtime.InteropServices;

namespace Common.API.RichEdit
{
    internal static class Messages
    {
        internal const uint EM_GETOLEINTERFACE = 0x0400 + 60; // WM_USER + 60
    }

    internal enum ObjectOptions : uint
    {
        REO_GETOBJ_POLEOBJ = 0x00000001
    }

    [StructLayout(LayoutKind.Sequential)]
    internal struct REOBJECT
    {
        public uint cbStruct;
        public int cp;
        public Guid clsid;
        [MarshalAs(UnmanagedType.IUnknown)]
        public object poleobj;
        public IntPtr pstg;
        public IntPtr polesite;
        public int sizelX;
        public int sizelY;
        public uint dvaspect;
        public uint dwFlags;
        public uint dwUser;
    }

    // In the COM interfaces below, members without parameters that nothing calls only hold their
    // vtable slots, so that the used members sit where the control expects them.

    [ComImport, Guid("00020D00-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IRichEditOle
    {
        void GetClientSite();
        [PreserveSig]
        int GetObjectCount();
        void GetLinkCount();
        void GetObject(int iob, ref REOBJECT lpreobject, ObjectOptions dwFlags);
    }

    [ComImport, Guid("8CC497C0-A1DF-11CE-8098-00AA0047BE5D"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    internal interface ITextDocument
    {
        void GetName();
        void GetSelection();
        void GetStoryCount();
        void GetStoryRanges();
        void GetSaved();
        void SetSaved();
        void GetDefaultTabStop();
        void SetDefaultTabStop();
        void New();
        void Open();
        void Save();
        void Freeze();
        void Unfreeze();
        void BeginEditCollection();
        void EndEditCollection();
        void Undo();
        void Redo();
        ITextRange Range(int cpFirst, int cpLim);
    }

    [ComImport, Guid("8CC497C2-A1DF-11CE-8098-00AA0047BE5D"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    internal interface ITextRange
    {
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetText();
        void SetText([MarshalAs(UnmanagedType.BStr)] string bstr);
        void GetChar();
        void SetChar();
        void GetDuplicate();
        void GetFormattedText();
        void SetFormattedText();
        void GetStart();
        void SetStart(int cpFirst);
        int GetEnd();
        void SetEnd();
        void GetFont();
        void SetFont();
        void GetPara();
        void SetPara();
        void GetStoryLength();
        void GetStoryType();
        void Collapse();
        void Expand();
        void GetIndex();
        void SetIndex();
        void SetRange();
        void InRange();
        void InStory();
        void IsEqual();
        void Select();
        void StartOf();
        void EndOf();
        void Move();
        void MoveStart();
        void MoveEnd();
        void MoveWhile();
        void MoveStartWhile();
        void MoveEndWhile();
        void MoveUntil();
        void MoveStartUntil();
        void MoveEndUntil();
        void FindText();
        void FindTextStart();
        void FindTextEnd();
        int Delete(int unit, int count);
    }
}
