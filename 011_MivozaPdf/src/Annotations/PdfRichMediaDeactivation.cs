/*
 * Wraps a rich media deactivation dictionary in the same way as the activation class: either a
 * default dictionary or an adopted one. Its condition property maps enum values to and from the
 * names stored in that dictionary.
 */
using System;


using Mivoza.Pdf;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Annotations;

namespace Mivoza.Pdf.Annotations
{
	public class PdfRichMediaDeactivation
	{

		#region Private Fields

		PdfCosDictionary items;

		#endregion

		#region Public Constructors

		public PdfRichMediaDeactivation()
		{
			// New dictionaries start with the explicit deactivation condition and the deactivation
			// type.
			items = new PdfCosDictionary();
			items[PdfNames.Condition] = PdfNames.XD;
			items[PdfNames.Type] = PdfNames.RichMediaDeactivation;
		}

		#endregion

		#region Internal Constructors

		internal PdfRichMediaDeactivation(PdfCosDictionary dictionary) { items = dictionary; }

		#endregion

		#region Internal Properties

		internal PdfCosDictionary DisableActivator
		{
			get { return items; }
		}

		#endregion

		#region Public Properties

		public PdfRichMediaDeactivationCondition DeactivationCondition
		{
			get
			{
				// Unknown or missing condition strings fall through the switch and read as
				// explicit deactivation.
				PdfRichMediaDeactivationCondition condition = PdfRichMediaDeactivationCondition.ExplicitDeactivation;
				string conditonValue = items.GetKeyValueAsString("/Condition", "/XD");
				switch (conditonValue)
				{
					case "/XD":
						condition = PdfRichMediaDeactivationCondition.ExplicitDeactivation;
						break;
					case "/PC":
						condition = PdfRichMediaDeactivationCondition.PageClose;
						break;
					case "/PI":
						condition = PdfRichMediaDeactivationCondition.PageInvisible;
						break;
				}

				return condition;
			}
			set
			{
				// Values outside the three enum members leave the dictionary unchanged.
				switch (value)
				{
					case PdfRichMediaDeactivationCondition.ExplicitDeactivation:
						items[PdfNames.Condition] = PdfNames.XD;
						break;
					case PdfRichMediaDeactivationCondition.PageClose:
						items[PdfNames.Condition] = PdfNames.PC;
						break;
					case PdfRichMediaDeactivationCondition.PageInvisible:
						items[PdfNames.Condition] = PdfNames.PI;
						break;
				}
			}
		}

		#endregion

	}
}
