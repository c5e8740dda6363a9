/*
 * Wraps a Screen annotation dictionary together with the rendition action stored under its /A key,
 * and exposes movie data, title and display options through that action. The parameterless
 * constructor builds a fresh nested action chain, while the dictionary constructor wraps only what
 * it finds under /A and /MK. Getters for movie values return defaults (null, "", false or -1) when
 * no action exists, and their setters do nothing in that case. CreateAppearance either draws the
 * placeholder form into a new normal appearance or, for an appearance loaded from the file, only
 * refreshes its matrix; the Placeholder setter updates /MK and then calls it.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Annotations
{
	#region PdfScreenAnnotation

	/// <summary>
	/// Represents an media rendition rectangular area that can contain multimedia content.
	/// </summary>
	public class PdfScreenAnnotation : PdfAnnotation
	{
		#region Fields

		/// <summary>
		/// Null when a loaded dictionary has no /A dictionary, which turns every movie property
		/// into a no-op.
		/// </summary>
		private PdfRenditionAction action;
		/// <summary>
		/// Form drawn as the visible appearance, mirrored under /MK /I in the dictionary.
		/// </summary>
		private PdfFormXObject placeholder;

		#endregion // Fields

		#region PdfScreenAnnotation()

		/// <summary>
		/// Initializes new instance of the PdfScreenAnnotation class.
		/// </summary>
		public PdfScreenAnnotation()
			: base()
		{
			base.CosDictionary[PdfNames.Subtype] = PdfNames.Screen;
			annotationType = PdfAnnotationType.Screen;

			// Every level of the nested chain is created here, so the movie property getters and
			// setters can walk the full path without null checks for a new annotation.
			this.action = new PdfRenditionAction();
			// Back-reference from the action to the annotation it belongs to.
			this.action.ScreenAnnotation = this;
			this.action.Rendition = new RenditionDictionary();
			this.action.Rendition.DisconnectEditor = new MediaClipDictionary();
			this.action.Rendition.DisconnectEditor.QuoteOptions = new FileSpecification();
			this.action.Rendition.DisconnectEditor.QuoteOptions.QuoteOptions = new EmbeddedFileDictionary();
			this.action.Rendition.DisconnectEditor.QuoteOptions.QuoteOptions.BuildNode = new EmbeddedFile();

			// Links the action's dictionary into the annotation under /A.
			base.CosDictionary[PdfNames.A] = this.action.CosAction;
		}

		#endregion // PdfScreenAnnotation()

		#region PdfScreenAnnotation(PdfCosDictionary dictionary)

		/// <summary>
		/// Initializes new instance of the PdfScreenAnnotation class.
		/// </summary>
		/// <param name="dictionary"></param>
		internal PdfScreenAnnotation(PdfCosDictionary dictionary)
			: base(dictionary)
		{
			// Anything under /A other than a dictionary is ignored, leaving action null.
			PdfCosDictionary action_cos = dictionary[PdfNames.A] as PdfCosDictionary;

			if (action_cos != null)
			{
				this.action = new PdfRenditionAction(action_cos);
				this.action.ScreenAnnotation = this;
			}

			PdfCosDictionary mk = dictionary[PdfNames.MK] as PdfCosDictionary;

			if (mk != null)
			{
				PdfCosStream streamobj = mk[PdfNames.I] as PdfCosStream;

				// A placeholder is recovered only when /MK /I is a stream.
				if (streamobj != null)
					this.placeholder = new PdfFormXObject(streamobj);
			}

			// An appearance that came with the file is kept as it is; CreateAppearance will then
			// only update its matrix instead of redrawing it.
			if (this.appearance != null)
				this.isStandardAppearance = false;
		}

		#endregion // PdfScreenAnnotation(PdfCosDictionary dictionary)

		#region public string Title - R/W

		/// <summary>
		/// Gets or sets the annotation title.
		/// </summary>
		public string Title
		{
			get
			{
				// Returns an empty string when /T is absent.
				return base.CosDictionary.GetKeyValueAsString("/T", "");
			}
			set
			{
				if (value != null)
					base.CosDictionary[PdfNames.T] = new PdfCosString(value);
				else
					base.CosDictionary[PdfNames.T] = null;
			}
		}

		#endregion // public string Title - R/W

		#region public byte[] MoviePayload - R/W

		/// <summary>
		/// Gets or sets the movie payload.
		/// </summary>
		public byte[] MoviePayload
		{
			get
			{
				byte[] result = null;

				if (this.action != null)
					result = this.action.Rendition.DisconnectEditor.QuoteOptions.QuoteOptions.BuildNode.DisconnectDockingPane;

				return result;
			}
			set
			{
				// Null is rejected even when there is no action to store it in.
				if (value == null)
					throw new ArgumentNullException("MoviePayload", "MoviePayload cannot be null.");

				if (this.action != null)
					this.action.Rendition.DisconnectEditor.QuoteOptions.QuoteOptions.BuildNode.DisconnectDockingPane = value;
			}
		}

		#endregion // public byte[] MoviePayload - R/W

		#region public string MimeType - R/W

		/// <summary>
		/// Gets or sets the movie MimeType.
		/// </summary>
		public string MimeType
		{
			get
			{
				string result = null;

				if (this.action != null)
					result = this.action.Rendition.DisconnectEditor.QuoteOptions.QuoteOptions.BuildNode.BuildNode;

				return result;
			}
			set
			{
				if (string.IsNullOrEmpty(value))
					throw new ArgumentNullException("MimeType", "MimeType cannot be null or empty.");

				if (this.action != null)
				{
					// The MIME type is written to two places in the chain, but the getter reads
					// only the deeper one.
					this.action.Rendition.DisconnectEditor.DisconnectEditor = value;
					this.action.Rendition.DisconnectEditor.QuoteOptions.QuoteOptions.BuildNode.BuildNode = value;
				}
			}
		}

		#endregion // public string MimeType - R/W

		#region public PdfFormXObject Placeholder - R/W

		/// <summary>
		/// Gets or sets the annotation placeholder.
		/// </summary>
		public PdfFormXObject Placeholder
		{
			get
			{
				return this.placeholder;
			}
			set
			{
				// Casting to object forces a reference comparison, so any overloaded equality
				// operator on the form type is bypassed; setting the same instance again does not
				// regenerate the appearance.
				if ((object)this.placeholder != (object)value)
				{
					this.placeholder = value;

					if (this.placeholder != null)
					{
						PdfCosDictionary mk = base.CosDictionary[PdfNames.MK] as PdfCosDictionary;

						if (mk == null)
						{
							mk = new PdfCosDictionary();
							base.CosDictionary[PdfNames.MK] = mk;
						}

						mk[PdfNames.I] = this.placeholder.ContentStreamContainer;
					}
					else
					{
						PdfCosDictionary mk = base.CosDictionary[PdfNames.MK] as PdfCosDictionary;

						if (mk != null)
						{
							mk[PdfNames.I] = null;

							// /MK is removed when clearing the icon leaves it with no entries.
							if (mk.Count == 0)
								base.CosDictionary[PdfNames.MK] = null;
						}
					}

					// Any new or cleared placeholder switches to the generated appearance,
					// replacing one loaded from the file.
					this.isStandardAppearance = true;
					this.CreateAppearance();
				}
			}
		}

		#endregion // public PdfFormXObject Placeholder - R/W

		#region public bool ShowMoviePlayerUserInterface - R/W

		/// <summary>
		/// Gets or sets whether to show movie player user interface.
		/// </summary>
		public bool ShowMoviePlayerUserInterface
		{
			get
			{
				bool result = false;

				if (this.action != null)
					result = this.action.Rendition.QuoteOptions;

				return result;
			}
			set
			{
				if (this.action != null)
					this.action.Rendition.QuoteOptions = value;
			}
		}

		#endregion // public bool ShowMoviePlayerUserInterface - R/W

		#region public double Duration - R/W

		/// <summary>
		/// Gets or sets the movie duration.
		/// </summary>
		public double Duration
		{
			get
			{
				// -1 is the result when there is no action.
				double result = -1;

				if (this.action != null)
					result = this.action.Rendition.ExitDrive;

				return result;
			}
			set
			{
				if (this.action != null)
					this.action.Rendition.ExitDrive = value;
			}
		}

		#endregion // public double Duration - R/W

		#region internal override void CreateAppearance()

		/// <summary>
		/// Regenerates default appearance.
		/// </summary>
		internal override void CreateAppearance()
		{
			if (this.isStandardAppearance)
			{
				if (this.placeholder != null)
				{
					double width = 0;
					double height = 0;

					// Size comes from Rectangle, then VisualRectangle; with neither set the
					// appearance is 0 by 0.
					if (this.Rectangle != null)
					{
						width = this.Rectangle.Width;
						height = this.Rectangle.Height;
					}
					else if (this.VisualRectangle != null)
					{
						width = this.VisualRectangle.Width;
						height = this.VisualRectangle.Height;
					}

					PdfAnnotationAppearance appr = new PdfAnnotationAppearance(width, height);
					// The placeholder is stretched to fill the whole appearance, for example a 200
					// by 150 rectangle scales it to 200 by 150 from the origin.
					appr.Graphics.DrawFormXObject(this.placeholder, 0, 0, appr.Width, appr.Height);
					this.NormalAppearance = appr;
				}
				else
					this.NormalAppearance = null;
			}
			else
			{
				// Only the matrix of the existing appearance is replaced; its content stream is
				// left untouched.
				PdfCosArray matrix = base.CreateMatrix();
				this.appearance.ContentStreamContainer[PdfNames.Matrix] = matrix;
			}
		}

		#endregion // internal override void CreateAppearance()

		#region public string MovieFile - R/W

		/// <summary>
		/// Gets or sets the movie file.
		/// </summary>
		public string MovieFile
		{
			get
			{
				string result = "";

				if (this.action != null)
					result = this.action.Rendition.DisconnectEditor.QuoteOptions.BuildNode;

				return result;
			}
			set
			{
				if (string.IsNullOrEmpty(value))
					throw new ArgumentNullException("MovieFile", "MovieFile cannot be null or empty.");

				if (this.action != null)
				{
					// The same file value is written to three places in the chain; the getter
					// reads only the first.
					string fileid = value;
					this.action.Rendition.DisconnectEditor.QuoteOptions.BuildNode = fileid;
					this.action.Rendition.BuildNode = fileid;
					this.action.Rendition.DisconnectEditor.BuildNode = fileid;
				}
			}
		}

		#endregion // public string MovieFile - R/W
	}

	#endregion // PdfScreenAnnotation
}
