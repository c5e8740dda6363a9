using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
		/// <summary>
		/// Represents the PDF 3D annotation.
		/// </summary>
		/// <remarks>This class is defined in the PDF 32000-2008 specification.</remarks>
		public class Pdf3DAnnotation : PdfAnnotation
		{
				private Pdf3DStream activeQuery;
				private Pdf3DActivation handlerLength;

				#region Constructors

				public Pdf3DAnnotation()
				{
						CosDictionary[PdfNames.Subtype] = PdfNames._3D;
						annotationType = PdfAnnotationType._3D;
				}

				/// <summary>
				/// The base constructor has already loaded appearance and actions; this adds the
				/// 3DD stream and 3DA activation when they are dictionaries.
				/// </summary>
				internal Pdf3DAnnotation(PdfCosDictionary cosDictionary)
						: base(cosDictionary)
				{
						//Load 3D stream.
						var icPropertiesDictionary = CosDictionary[PdfNames._3DD] as PdfCosDictionary;
						if (icPropertiesDictionary != null)
						{
								activeQuery = new Pdf3DStream(icPropertiesDictionary);
						}

						//Load activation dictionary.
						var colorantsDictionary = CosDictionary[PdfNames._3DA] as PdfCosDictionary;
						if (colorantsDictionary != null)
						{
								handlerLength = new Pdf3DActivation(colorantsDictionary);
						}

						annotationType = PdfAnnotationType._3D;
				}

				#endregion Constructors

				#region Public properties

				/// <summary>
				/// Gets or sets the 3D stream to be displayed when the annotation is activated.
				/// </summary>
				public Pdf3DStream Stream
				{
						get
						{
								return activeQuery;
						}
						// Null removes 3DD from the dictionary instead of storing an empty entry.
						set
						{
								activeQuery = value;
								if (activeQuery != null)
								{
										CosDictionary[PdfNames._3DD] = activeQuery.QuoteOptions;
								}
								else
								{
										CosDictionary[PdfNames._3DD] = null;
								}
						}
				}

				/// <summary>
				/// Gets or sets the rendering and interactive properties of the annotation.
				/// </summary>
				public Pdf3DActivation Activation
				{
						get
						{
								return handlerLength;
						}
						// Null removes 3DA; otherwise the activation's dictionary is stored
						// directly.
						set
						{
								handlerLength = value;
								if (handlerLength != null)
								{
										CosDictionary[PdfNames._3DA] = handlerLength.DisableActivator;
								}
								else
								{
										CosDictionary[PdfNames._3DA] = null;
								}
						}
				}

				#endregion Public properties
		}
}
