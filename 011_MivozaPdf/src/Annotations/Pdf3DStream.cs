/*
 * Wraps a 3D stream object, meaning the compressed model data plus its views, default view,
 * animation and instantiation script. Views is a live collection backed by the VA array inside the
 * stream dictionary, so adding or removing views edits that array. Each object-valued setter
 * writes the child's underlying dictionary into this one, and a null value clears the key. The
 * default view can be stored as a view, an index or a name, and all three share the single DV key.
 */
using System;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.CosMap;
using Mivoza.Pdf.Pcl;
namespace Mivoza.Pdf.Annotations
{
	public class Pdf3DStream
	{
		private PdfCosDictionary dictionary;
		private PdfJavaScriptBlock onInstantiate;
		private Pdf3DViewCollection views;
		private Pdf3DView defaultView;
		private Pdf3DAnimation animation;
		public Pdf3DStream()
		{
			// A stream rather than a plain dictionary is needed because Content casts to
			// PdfCosStream to reach the data.
			dictionary = new PdfCosStream();
			dictionary[PdfNames.Type] = PdfNames._3D;
			dictionary[PdfNames.Subtype] = PdfNames.U3D;
			PdfCosArray pdfCosArray = new PdfCosArray();
			dictionary[PdfNames.VA] = pdfCosArray;
			views = new Pdf3DViewCollection(pdfCosArray);
		}
		internal Pdf3DStream(PdfCosDictionary dictionary)
		{
			this.dictionary = dictionary;
			// Makes sure VA exists before the collection binds to it, so later view edits always
			// land in the stored array.
			PdfCosArray pdfCosArray = dictionary[PdfNames.VA] as PdfCosArray;
			if (pdfCosArray == null)
			{
				pdfCosArray = new PdfCosArray();
				dictionary[PdfNames.VA] = pdfCosArray;
			}
			views = new Pdf3DViewCollection(pdfCosArray);
			// Only the animation is rebuilt from the dictionary here; OnInstantiate and
			// DefaultView return only what has been assigned through this object.
			PdfCosDictionary pdfCosDictionary = dictionary[PdfNames.AN] as PdfCosDictionary;
			if (pdfCosDictionary != null)
			{
				animation = new Pdf3DAnimation(pdfCosDictionary);
			}
		}
		internal PdfCosDictionary QuoteOptions
		{
			get
			{
				return dictionary;
			}
			set
			{
				dictionary = value;
			}
		}
		public byte[] Content
		{
			get
			{
				return ((dictionary as PdfCosStream).DecodedStream as PdfBlockStream).ToArray();
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("Content", "Content canot be null.");
				}
				(dictionary as PdfCosStream).InternalStream = StreamFilters.FlateEncode(new MemoryStream(value));
				dictionary[PdfNames.Filter] = PdfNames.FlateDecode;
			}
		}
		public PdfJavaScriptBlock OnInstantiate
		{
			get
			{
				return onInstantiate;
			}
			set
			{
				onInstantiate = value;
				if (onInstantiate != null)
				{
					// Stores only the JS entry of the script block's dictionary, not the block
					// itself.
					PdfCosDictionary pdfCosDictionary = onInstantiate.DisconnectDockingPane[PdfNames.JS] as PdfCosDictionary;
					dictionary[PdfNames.OnInstantiate] = pdfCosDictionary;
					return;
				}
				dictionary[PdfNames.OnInstantiate] = null;
			}
		}
		public Pdf3DViewCollection Views
		{
			get
			{
				return views;
			}
		}
		public Pdf3DView DefaultView
		{
			get
			{
				return defaultView;
			}
			set
			{
				defaultView = value;
				if (defaultView != null)
				{
					// DefaultView, DefaultViewIndex and DefaultViewName all write DV, so whichever
					// is set last replaces the others.
					dictionary[PdfNames.DV] = defaultView.CleanWindow;
					return;
				}
				dictionary[PdfNames.DV] = null;
			}
		}
		public int DefaultViewIndex
		{
			get
			{
				// Returns -1 when DV is missing.
				return dictionary.GetKeyValueAsInteger("/DV", -1);
			}
			set
			{
				dictionary[PdfNames.DV] = new PdfCosNumber((double)value);
			}
		}
		public string DefaultViewName
		{
			get
			{
				return dictionary.GetKeyValueAsString("/DV", null);
			}
			set
			{
				if (value != null)
				{
					dictionary[PdfNames.DV] = new PdfCosString(value);
					return;
				}
				dictionary[PdfNames.DV] = null;
			}
		}
		public Pdf3DAnimation Animation
		{
			get
			{
				return animation;
			}
			set
			{
				animation = value;
				if (animation != null)
				{
					dictionary[PdfNames.AN] = animation.DisableActivator;
					return;
				}
				dictionary[PdfNames.AN] = null;
			}
		}
	}
}
