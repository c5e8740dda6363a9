/*
 * Wraps a rich media activation dictionary. The public constructor builds one with default values,
 * and the internal one adopts a dictionary read from a document. The properties read and write its
 * keys directly, so each change lands in the dictionary that DisconnectDockingPane returns.
 */
using System;


using Mivoza.Pdf;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Annotations;

namespace Mivoza.Pdf.Annotations
{
	public class PdfRichMediaActivation
	{

		#region Private Fields

		/// <summary>
		/// Backing dictionary that the condition and configuration properties write into.
		/// </summary>
		PdfCosDictionary activation;

		PdfRichMediaConfiguration configuration;

		#endregion

		#region Public Constructors

		public PdfRichMediaActivation()
		{
			// Presentation settings start with the navigation pane, context click pass-through,
			// toolbar and transparency all off, and with the embedded style.
			PdfCosDictionary presentationCfg = new PdfCosDictionary();
			presentationCfg[PdfNames.NavigationPane] = PdfCosBoolean.False;
			presentationCfg[PdfNames.PassContextClick] = PdfCosBoolean.False;
			presentationCfg[PdfNames.Toolbar] = PdfCosBoolean.False;
			presentationCfg[PdfNames.Transparent] = PdfCosBoolean.False;
			presentationCfg[PdfNames.Style] = PdfNames.Embedded;

			activation = new PdfCosDictionary();
			activation[PdfNames.Condition] = PdfNames.XA;
			activation[PdfNames.Presentation] = presentationCfg;
			activation[PdfNames.Type] = PdfNames.RichMediaActivation;
		}

		#endregion

		#region Internal Constructors

		/// <summary>
		/// Adopts the given dictionary as is and adds no defaults, so keys it lacks stay absent.
		/// </summary>
		internal PdfRichMediaActivation(PdfCosDictionary dictionary) { activation = dictionary; }

		#endregion

		#region Internal Properties

		internal PdfCosDictionary DisconnectDockingPane
		{
			get { return activation; }
		}

		#endregion

		#region Public Properties

		public PdfRichMediaActivationCondition ActivationCondition
		{
			get
			{
				// Any condition string other than the three known names leaves this starting
				// value, so an unrecognized or missing entry reads as explicit activation.
				PdfRichMediaActivationCondition condition = PdfRichMediaActivationCondition.ExplicitActivation;
				string conditonValue = activation.GetKeyValueAsString("/Condition", "/XA");
				switch (conditonValue)
				{
					case "/XA":
						condition = PdfRichMediaActivationCondition.ExplicitActivation;
						break;
					case "/PO":
						condition = PdfRichMediaActivationCondition.PageOpen;
						break;
					case "/PV":
						condition = PdfRichMediaActivationCondition.PageVisible;
						break;
				}

				return condition;
			}
			set
			{
				// An enum value outside the three cases matches nothing and leaves the stored
				// condition unchanged.
				switch (value)
				{
					case PdfRichMediaActivationCondition.ExplicitActivation:
						activation[PdfNames.Condition] = PdfNames.XA;
						break;
					case PdfRichMediaActivationCondition.PageOpen:
						activation[PdfNames.Condition] = PdfNames.PO;
						break;
					case PdfRichMediaActivationCondition.PageVisible:
						activation[PdfNames.Condition] = PdfNames.PV;
						break;
				}
			}
		}

		public PdfRichMediaConfiguration Configuration
		{
			get
			{
				return configuration;
			}
			set
			{
				configuration = value;
				// Keeps the wrapper field and the dictionary entry in step; a null value assigns
				// null to the key.
				activation[PdfNames.Configuration] = configuration != null ? configuration.CosDictionary : null;
			}
		}

		#endregion

	}
}
