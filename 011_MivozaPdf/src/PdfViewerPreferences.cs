/*
 * Exposes a viewer preferences dictionary as typed properties. Each getter reads one key and
 * returns a default when it is absent, and each setter writes a new value object under that key.
 * Enum-valued properties translate between fixed names and enum members, and their setters write
 * only when the new value differs from the one currently read. CosDictionary hands out the same
 * dictionary these properties edit, so changes made through either are seen by both.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf
{
	public class PdfViewerPreferences
	{
		private PdfCosDictionary preferences;

		/// <summary>
		/// Starts from an empty dictionary, so every getter returns its default until it is set.
		/// </summary>
		public PdfViewerPreferences() : this(new PdfCosDictionary())
		{
		}

		internal PdfViewerPreferences(PdfCosDictionary preferences)
		{
			this.preferences = preferences;
		}

		public PdfCosDictionary CosDictionary
		{
			get
			{
				return preferences;
			}
		}

		public bool HideToolbar
		{
			get
			{
				return preferences.GetKeyValueAsBool(PdfNames.HideToolbar, false);
			}
			set
			{
				preferences[PdfNames.HideToolbar] = new PdfCosBoolean(value);
			}
		}

		public bool HideMenubar
		{
			get
			{
				return preferences.GetKeyValueAsBool(PdfNames.HideMenubar, false);
			}
			set
			{
				preferences[PdfNames.HideMenubar] = new PdfCosBoolean(value);
			}
		}

		public bool HideWindowUI
		{
			get
			{
				return preferences.GetKeyValueAsBool(PdfNames.HideWindowUI, false);
			}
			set
			{
				preferences[PdfNames.HideWindowUI] = new PdfCosBoolean(value);
			}
		}

		public bool FitWindow
		{
			get
			{
				return preferences.GetKeyValueAsBool(PdfNames.FitWindow, false);
			}
			set
			{
				preferences[PdfNames.FitWindow] = new PdfCosBoolean(value);
			}
		}

		public bool CenterWindow
		{
			get
			{
				return preferences.GetKeyValueAsBool(PdfNames.CenterWindow, false);
			}
			set
			{
				preferences[PdfNames.CenterWindow] = new PdfCosBoolean(value);
			}
		}

		public bool DisplayDocumentTitle
		{
			get
			{
				return preferences.GetKeyValueAsBool(PdfNames.DisplayDocTitle, false);
			}
			set
			{
				preferences[PdfNames.DisplayDocTitle] = new PdfCosBoolean(value);
			}
		}

		public PdfDisplayMode NonFullScreenPageMode
		{
			get
			{
				PdfDisplayMode mode = PdfDisplayMode.UseNone;
				// A missing entry reads as UseNone, and a name not listed below also falls back to
				// UseNone.
				string name = preferences.GetKeyValueAsString(PdfNames.NonFullScreenPageMode, "/UseNone");
				if (name == "/UseNone")
				{
					mode = PdfDisplayMode.UseNone;
				}
				else if (name == "/UseOutlines")
				{
					mode = PdfDisplayMode.UseOutlines;
				}
				else if (name == "/UseThumbs")
				{
					mode = PdfDisplayMode.UseThumbs;
				}
				else if (name == "/FullScreen")
				{
					mode = PdfDisplayMode.FullScreen;
				}
				else if (name == "/UseOC")
				{
					mode = PdfDisplayMode.UseOC;
				}
				else if (name == "/UseAttachments")
				{
					mode = PdfDisplayMode.UseAttachments;
				}
				return mode;
			}
			set
			{
				// The stored name is "/" plus the enum member's name, so UseOutlines becomes
				// /UseOutlines. Reading first skips the write when nothing changes, which includes
				// setting UseNone on a missing entry.
				if (NonFullScreenPageMode != value)
				{
					preferences[PdfNames.NonFullScreenPageMode] = new PdfCosName("/" + value.ToString());
				}
			}
		}

		public PdfPrintScaling PrintScaling
		{
			get
			{
				PdfPrintScaling scaling = PdfPrintScaling.AppDefault;
				// Only AppDefault and None are recognised; any other stored name reads as
				// AppDefault.
				string name = preferences.GetKeyValueAsString(PdfNames.PrintScaling, "/AppDefault");
				if (name == "/AppDefault")
				{
					scaling = PdfPrintScaling.AppDefault;
				}
				else if (name == "/None")
				{
					scaling = PdfPrintScaling.None;
				}
				return scaling;
			}
			set
			{
				if (PrintScaling != value)
				{
					preferences[PdfNames.PrintScaling] = new PdfCosName("/" + value.ToString());
				}
			}
		}

		public PdfDuplexPrinting DuplexPrinting
		{
			get
			{
				PdfDuplexPrinting duplex = PdfDuplexPrinting.None;
				string name = preferences.GetKeyValueAsString(PdfNames.Duplex, "/None");
				if (name == "/None")
				{
					duplex = PdfDuplexPrinting.None;
				}
				else if (name == "/Simplex")
				{
					duplex = PdfDuplexPrinting.Simplex;
				}
				else if (name == "/DuplexFlipLongEdge")
				{
					duplex = PdfDuplexPrinting.DuplexFlipLongEdge;
				}
				else if (name == "/DuplexFlipShortEdge")
				{
					duplex = PdfDuplexPrinting.DuplexFlipShortEdge;
				}
				return duplex;
			}
			set
			{
				if (DuplexPrinting != value)
				{
					// None is not written as a name; the entry is assigned null instead. The check
					// above means this happens only when a different mode is stored.
					if (value == PdfDuplexPrinting.None)
					{
						preferences[PdfNames.Duplex] = null;
						return;
					}
					preferences[PdfNames.Duplex] = new PdfCosName("/" + value.ToString());
				}
			}
		}

		public bool PickTrayByPdfSize
		{
			get
			{
				return preferences.GetKeyValueAsBool(PdfNames.PickTrayByPDFSize, false);
			}
			set
			{
				preferences[PdfNames.PickTrayByPDFSize] = new PdfCosBoolean(value);
			}
		}

		public int[] PrintPageRange
		{
			get
			{
				int[] range = null;
				// Returns null when the entry is absent or is not an array.
				PdfCosArray rangeArray = preferences[PdfNames.PrintPageRange] as PdfCosArray;
				if (rangeArray != null)
				{
					range = rangeArray.ToIntArray();
				}
				return range;
			}
			set
			{
				if (value == null)
				{
					preferences[PdfNames.PrintPageRange] = null;
					return;
				}
				// Values are taken as pairs, so the length must be even: [1, 3, 5, 7] gives two
				// pairs, while [1, 3, 5] throws.
				if (value.Length % 2 == 1)
				{
					throw new System.ArgumentException("PrintPageRange array must have an even number of elements.");
				}
				preferences[PdfNames.PrintPageRange] = new PdfCosArray(value);
			}
		}

		public int NumberOfCopies
		{
			get
			{
				// A missing entry reads as one copy. The getter uses a literal key, while the
				// setter uses the named constant.
				return preferences.GetKeyValueAsInteger("/NumCopies", 1);
			}
			set
			{
				preferences[PdfNames.NumCopies] = new PdfCosNumber((double)value);
			}
		}
	}
}
