/*
 * Wraps an output intent dictionary, mapping its subtype and condition strings to properties that
 * read and write the dictionary directly. The destination ICC profile is the exception. It is held
 * as a PdfIccColorSpace, built when an existing dictionary is wrapped and written back from that
 * object when set.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf
{
	public class PdfOutputIntent
	{
			/// <summary>
		/// Cos dictionary.
		/// </summary>
		PdfCosDictionary _outputIntentDictionary;
        		
		/// <summary>
		/// Color space.
		/// </summary>
		PdfIccColorSpace _destOutputProfile;
		
		public PdfOutputIntent() : this(new PdfCosDictionaryContainer())
		{
			// A new intent gets its /Type and a default identifier, because the identifier setter
			// refuses null or empty values and the getter would otherwise return null.
			_outputIntentDictionary[PdfNames.Type] = PdfNames.OutputIntent;
			this.OutputConditionIdentifier = "Custom";
		}

		internal PdfOutputIntent(PdfCosDictionary dictionary)
		{
			_outputIntentDictionary = dictionary;

			// The profile stream dictionary is wrapped in an [/ICCBased profile] array because
			// PdfIccColorSpace is built from such an array. The setter reverses this by storing
			// element 1.
			PdfCosDictionary destDic = _outputIntentDictionary[PdfNames.DestOutputProfile] as PdfCosDictionary;

			if(destDic != null)
			{
				PdfCosArray arr = new PdfCosArray();

				arr.Add(PdfNames.ICCBased);

				arr.Add(destDic);

				_destOutputProfile = new PdfIccColorSpace(arr);
			}
		}
		
		internal PdfCosDictionary OutputIntentDictionary
		{
			get
			{
				return _outputIntentDictionary;
			}
			set
			{
				_outputIntentDictionary = value;
			}
		}
				
		public PdfOutputIntentType Type
		{
			get
			{
				PdfOutputIntentType val = PdfOutputIntentType.Unknown;

				string strVal = _outputIntentDictionary.GetKeyValueAsString("/S", "");
                 
                // Only the two names below are recognized; a missing or different /S reads as
                // Unknown.
                switch(strVal)
                {
                    case "/GTS_PDFX":
                        val = PdfOutputIntentType.PdfX;
                        break;
                    case "/GTS_PDFA1":
                        val = PdfOutputIntentType.PdfA1;
                        break;                    
                }

				return val;
			}

			set
			{
				// Unknown throws, and a value matching neither case below writes nothing, leaving
				// /S as it was.
				if (value == PdfOutputIntentType.Unknown)
                {
                    throw new ArgumentOutOfRangeException("Type", "Output intent type cannot be unknown.");
				}

			    switch(value)
			    {
				    case PdfOutputIntentType.PdfA1:
					    _outputIntentDictionary[PdfNames.S] = PdfNames.GTS_PDFA1;
					    break;
				    case PdfOutputIntentType.PdfX:
			            _outputIntentDictionary[PdfNames.S] = PdfNames.GTS_PDFX;
						break;
                }
			}
		}
		
		public string OutputCondition
		{
			get
			{
				return _outputIntentDictionary.GetKeyValueAsString("/OutputCondition", null);
			}
			set
			{
				if (value == null)
				{
					_outputIntentDictionary[PdfNames.OutputCondition] = null;
				}
				else
				{
					_outputIntentDictionary[PdfNames.OutputCondition] = new PdfCosString(value);
				}
			}
		}

		public string OutputConditionIdentifier
		{
			get
			{
				return _outputIntentDictionary.GetKeyValueAsString("/OutputConditionIdentifier", null);
			}
			set
			{
				// Throws for both null and empty strings, so this entry cannot be cleared through
				// the property.
				if(string.IsNullOrEmpty(value))
				{
					throw new ArgumentNullException("OutputConditionIdentified");
				}
				_outputIntentDictionary[PdfNames.OutputConditionIdentifier] = new PdfCosString(value);
			}
		}

		public string RegistryName
		{
			get
			{
                return _outputIntentDictionary.GetKeyValueAsString("/RegistryName", null);
            }
			set
			{
				if (value == null)
				{
					_outputIntentDictionary[PdfNames.RegistryName] = null;
				}
				else
				{
					_outputIntentDictionary[PdfNames.RegistryName] = new PdfCosString(value);
				}
			}
		}
		
		public string Info
		{
			get
			{
				return _outputIntentDictionary.GetKeyValueAsString("/Info", null);
            }
			set
			{
				if (value == null)
				{
					_outputIntentDictionary[PdfNames.Info] = null;
				}
				else
				{
					_outputIntentDictionary[PdfNames.Info] = new PdfCosString(value);
				}
			}
		}
		
		public PdfIccColorSpace DestinationOutputProfile
		{
			get
			{
				return _destOutputProfile;
			}
			set
			{
				_destOutputProfile = value;
				
				if(_destOutputProfile == null)
				{
					_outputIntentDictionary[PdfNames.DestOutputProfile] = null;
				}
				else
				{
					// Element 1 of the colour space array is the profile dictionary, the element
					// after the /ICCBased name.
					_outputIntentDictionary[PdfNames.DestOutputProfile] = _destOutputProfile.CosArray[1];
				}
			}
		}		
	}
}
