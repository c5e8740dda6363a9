/*
 * Loads Apercu font files embedded in the assembly into one process-wide private font collection
 * and exposes three of its families to the custom controls. On the first read of Instance, the
 * constructor reads each resource into unmanaged memory, adds it to the GDI+ collection and also
 * registers it with GDI. The buffers are kept in a list and freed only by the finalizer, because
 * memory fonts must stay valid while the collection uses them. A font that fails to load is
 * skipped silently.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Text;
using System.IO;
using System.Runtime.InteropServices;
namespace Zenbetra.Windows.Forms
{
    public class Fonts
    {
        private PrivateFontCollection _customFontsCollection;
        /// <summary>
        /// Created lazily by Instance and then reused, so the fonts load only once.
        /// </summary>
        private static Fonts _instance;
        [DllImport("gdi32.dll")]
        private static extern IntPtr AddFontMemResourceEx(IntPtr pbFont, uint cbFont, IntPtr pdv, [In] ref uint pcFonts);
        /// <summary>
        /// Holds every buffer handed to the font APIs so the finalizer can free them.
        /// </summary>
        private List<IntPtr> _memoryAllocated = new List<IntPtr>();
        private Fonts()
        {
            Initialize();
        }
        private void Initialize()
        {
            if (_customFontsCollection == null)
            {
                _customFontsCollection = new PrivateFontCollection();
                AddFontFromResource(_customFontsCollection , "Zenbetra.Windows.Forms.Aprecu_Font_Files.[TDSS][Fonts][AperЗu Std] Bold.otf");
                AddFontFromResource(_customFontsCollection, "Zenbetra.Windows.Forms.Aprecu_Font_Files.[TDSS][Fonts][AperЗu Std] BoldItalic.otf");
                AddFontFromResource(_customFontsCollection, "Zenbetra.Windows.Forms.Aprecu_Font_Files.[TDSS][Fonts][AperЗu Std] Italic.otf");
                AddFontFromResource(_customFontsCollection, "Zenbetra.Windows.Forms.Aprecu_Font_Files.[TDSS][Fonts][AperЗu Std] Light.otf");
                AddFontFromResource(_customFontsCollection, "Zenbetra.Windows.Forms.Aprecu_Font_Files.[TDSS][Fonts][AperЗu Std] LightItalic.otf");
                AddFontFromResource(_customFontsCollection, "Zenbetra.Windows.Forms.Aprecu_Font_Files.[TDSS][Fonts][AperЗu Std] Medium.otf");
                AddFontFromResource(_customFontsCollection, "Zenbetra.Windows.Forms.Aprecu_Font_Files.[TDSS][Fonts][AperЗu Std] MediumItalic.otf");
                AddFontFromResource(_customFontsCollection, "Zenbetra.Windows.Forms.Aprecu_Font_Files.[TDSS][Fonts][AperЗu Std] Regular.otf");
            }
        }
        public static Fonts Instance
        {
            get
            {
                if (_instance == null) { _instance = new Fonts(); }
                return _instance;
            }
        }
        public FontFamily ApprecuLight
        {
            get
            {
                // The three family properties pick a family by position, so they depend on the
                // order in which the collection reports its families. Reading one throws if fewer
                // families were loaded.
                return _customFontsCollection.Families[1];
            }
        }
        public FontFamily ApprecuRegular
        {
            get
            {
                return _customFontsCollection.Families[0];
            }
        }
        public FontFamily ApprecuMedium
        {
            get
            {
                return _customFontsCollection.Families[2];
            }
        }
        private void AddFontFromResource(PrivateFontCollection privateFontCollection, string fontResourceName)
        {
            // Any exception, including a missing resource, is swallowed, so that file is simply
            // left out of the collection.
            try
            {
                // Resources are looked up in the assembly that contains AcceptButton.
                var fontBytes = GetFontResourceBytes(typeof(AcceptButton).Assembly, fontResourceName);

                // The bytes are copied to unmanaged memory because AddMemoryFont takes a pointer.
                // The buffer must outlive the collection, so it is freed only in the finalizer.
                IntPtr fontPtr = Marshal.AllocCoTaskMem(fontBytes.Length);
                _memoryAllocated.Add(fontPtr);
                Marshal.Copy(fontBytes, 0, fontPtr, fontBytes.Length);

                privateFontCollection.AddMemoryFont(fontPtr, fontBytes.Length);

                uint dummy = 0;
                // Registering the same bytes with GDI lets GDI-based text drawing in this process
                // find the font. The returned font count is not used.
                AddFontMemResourceEx(fontPtr, (uint)fontBytes.Length, IntPtr.Zero, ref dummy);
            }
            catch (Exception)
            {
            }
        }
        private byte[] GetFontResourceBytes(System.Reflection.Assembly assembly, string fontResourceName)
        {
            Stream fontStream = assembly
                .GetManifestResourceStream(fontResourceName);

            // A missing resource name gives a null stream. The exception thrown here is caught by
            // AddFontFromResource.
            if (fontStream == null)
                throw new Exception(string.Format("Unable to find font '{0}' in embedded resources.", fontResourceName));

            var fontBytes = new byte[fontStream.Length];
            // Reads the whole resource in one call, sized from the stream's Length.
            fontStream.Read(fontBytes, 0, (int)fontStream.Length);
            fontStream.Close();

            return fontBytes;
        }

        ~Fonts()
        {
            try
            {
                // Frees every buffer when the singleton is collected, and any error during cleanup
                // is ignored.
                foreach (var ptr in _memoryAllocated)
                {
                   Marshal.FreeCoTaskMem(ptr);
                }
            }
            catch(Exception)
            {
            }
        }
    }
}
