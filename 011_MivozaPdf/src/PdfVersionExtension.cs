/*
 * Wraps an extension dictionary and exposes its level and base version as typed properties that
 * are read from and written to that dictionary. The public constructors build a fresh dictionary
 * and fill in defaults, while the internal one wraps an existing dictionary. The developer ID
 * lives in a separate name object created with a fixed value, not in the dictionary.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf
{
	public class PdfVersionExtension
	{
		private PdfCosDictionary extensionDictionary;

		private PdfCosName developerId;

		/// <summary>
		/// Chains to the internal constructor first, so the default level 3 and version 1.7 are
		/// written into the new dictionary.
		/// </summary>
		public PdfVersionExtension() : this(new PdfCosDictionary())
		{
			Level = 3;
			this.PdfVersion = PdfVersion.Version17;
		}

		/// <summary>
		/// Runs the parameterless constructor first, so its defaults are written and then
		/// overwritten by the arguments.
		/// </summary>
		public PdfVersionExtension(string extensionDeveloperID, int level, PdfVersion version) : this()
		{
			ExtensionDeveloperID = extensionDeveloperID;
			Level = level;
			this.PdfVersion = version;
		}

		internal PdfVersionExtension(PdfCosDictionary extensionDictionary)
		{
			this.extensionDictionary = extensionDictionary;
			developerId = new PdfCosName("/ADBE");
		}

		internal PdfCosDictionary DisconnectDockingPane
		{
			get
			{
				return extensionDictionary;
			}
			set
			{
				extensionDictionary = value;
			}
		}

		public string ExtensionDeveloperID
		{
			get
			{
				return developerId.Value;
			}
			set
			{
				developerId.Value = value;
			}
		}

		public int Level
		{
			get
			{
				// Reads with a literal key and returns 0 when the entry is missing.
				return extensionDictionary.GetKeyValueAsInteger("/ExtensionLevel", 0);
			}
			set
			{
				// Negative levels are stored as 0, so setting -2 gives an ExtensionLevel of 0.
				if (value < 0)
				{
					value = 0;
				}
				extensionDictionary[PdfNames.ExtensionLevel] = new PdfCosNumber((double)value);
			}
		}

		public PdfVersion PdfVersion
		{
			get
			{
				PdfVersion version = PdfVersion.Unknown;
				// A missing BaseVersion reads as an empty string, which matches no case and yields
				// Unknown; any unlisted name also yields Unknown.
				string baseVersion = extensionDictionary.GetKeyValueAsString("/BaseVersion", "");
				string key = baseVersion;
				switch (key)
				{
				case "/1.0":
					version = PdfVersion.Version10;
					break;
				case "/1.1":
					version = PdfVersion.Version11;
					break;
				case "/1.2":
					version = PdfVersion.Version12;
					break;
				case "/1.3":
					version = PdfVersion.Version13;
					break;
				case "/1.4":
					version = PdfVersion.Version14;
					break;
				case "/1.5":
					version = PdfVersion.Version15;
					break;
				case "/1.6":
					version = PdfVersion.Version16;
					break;
				case "/1.7":
					version = PdfVersion.Version17;
					break;
				case "/2.0":
					version = PdfVersion.Version20;
					break;
				}
				return version;
			}
			set
			{
				if (value == PdfVersion.Unknown)
				{
					throw new ArgumentOutOfRangeException("PdfVersion", "PdfVersion cannot be set to unknown.");
				}
				// Starts at 1.4, so an enum value without a case below is still written as a name.
				string baseVersion = "/1.4";
				PdfVersion version = value;
				switch (version)
				{
				case PdfVersion.Version10:
					baseVersion = "/1.0";
					break;
				case PdfVersion.Version11:
					baseVersion = "/1.1";
					break;
				case PdfVersion.Version12:
					baseVersion = "/1.2";
					break;
				case PdfVersion.Version13:
					baseVersion = "/1.3";
					break;
				case PdfVersion.Version14:
					baseVersion = "/1.4";
					break;
				case PdfVersion.Version15:
					baseVersion = "/1.5";
					break;
				case PdfVersion.Version16:
					baseVersion = "/1.6";
					break;
				case PdfVersion.Version17:
					baseVersion = "/1.7";
					break;
				case PdfVersion.Version20:
					baseVersion = "/2.0";
					break;
				}
				extensionDictionary[PdfNames.BaseVersion] = new PdfCosName(baseVersion);
			}
		}
	}
}
