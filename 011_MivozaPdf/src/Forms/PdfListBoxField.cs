/*
 * Builds list-box choice fields, either new from a name or around an existing field dictionary. It
 * also applies imported FDF data, including the sort and commit-on-selection flags.
 */
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Forms
{
	public class PdfListBoxField : PdfListField
	{
		/// <summary>
		/// A new field is one merged field-and-widget dictionary: choice type, a 0 0 1 1
		/// placeholder rectangle, /F 4, an empty /Opt and a 1-point border. Its first widget gets
		/// 10-point Helvetica in black.
		/// </summary>
		public PdfListBoxField(string name)
			: base(name)
		{
			CheckFieldNamePartValidity(name);

			Type = PdfFieldType.ListBox;

			FieldDictionary[PdfNames.FT] = PdfNames.Ch;
			FieldDictionary[PdfNames.Type] = PdfNames.Annot;
			FieldDictionary[PdfNames.Subtype] = PdfNames.Widget;

			FieldDictionary[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
			FieldDictionary[PdfNames.F] = new PdfCosNumber(4);// print
			FieldDictionary[PdfNames.T] = new PdfCosString(name);//name
			FieldDictionary[PdfNames.Opt] = new PdfCosArray();//options

			PdfCosDictionary borderDictionary = new PdfCosDictionary();
			borderDictionary[PdfNames.S] = PdfNames.S;
			borderDictionary[PdfNames.W] = new PdfCosNumber(1);
			FieldDictionary[PdfNames.BS] = borderDictionary;//border style

			ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);

			InitializeField();
			this.Widgets[0].Font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
			this.Widgets[0].TextColor = new PdfRgbColor(0, 0, 0);
		}

		internal PdfListBoxField(string fullName, PdfCosDictionary fieldRoot, bool isRoot) : base(fullName)
		{
			Type=PdfFieldType.ListBox;
			// An existing dictionary without /Opt gets an empty array, so option handling never
			// meets a missing key.
			PdfCosArray options = fieldRoot[PdfNames.Opt]as PdfCosArray;
			if (options == null)
			{
				options = new PdfCosArray();
				fieldRoot[PdfNames.Opt]=options;
			}
			this.FieldDictionary=fieldRoot;

			if (isRoot)
			{
				this.name=fullName;
				this.ParentField=FieldDictionaryHelper.ExitDrive(FieldDictionary);
			}
			InitializeField();
			PopulateField();
		}

		internal override void ApplyFieldDetail(FDFFieldNode field)
		{
			// ReadOnly is set to false for the AttachPane assignment and then put back.
			bool readOnly = this.ReadOnly;
			this.ReadOnly = false;
			AttachPane = field.Value;
			this.ReadOnly = readOnly;

			base.ApplyFieldDetail(field);
			// long.MaxValue is the value tested as meaning not given. A full /Ff replaces both
			// flags: 1<<19 (524288) for Sort, 1<<26 (67108864) for CommitOnSelectionChange.
			if (field.FieldFlags != long.MaxValue)
			{
				Sort = (field.FieldFlags & (1 << 19)) == (1 << 19);
				CommitOnSelectionChange = (field.FieldFlags & (1 << 26)) == (1 << 26);
			}
			else
			{
				if (field.SetFieldFlags != long.MaxValue)
				{
					// Set-flag bits can only turn a flag on.
					Sort = Sort || (field.SetFieldFlags & (1 << 19)) == (1 << 19);
					CommitOnSelectionChange = CommitOnSelectionChange || (field.SetFieldFlags & (1 << 26)) == (1 << 26);
				}
				// A bit given in the clear mask clears its flag; the other flag is kept.
				if (field.ClearFieldFlags!= long.MaxValue)
				{
					// For example, if Sort is true and the clear mask is 524288, Sort becomes
					// false.
					Sort = Sort && (field.ClearFieldFlags & (1 << 19)) != (1 << 19);
					CommitOnSelectionChange = CommitOnSelectionChange && (field.ClearFieldFlags & (1 << 26)) != (1 << 26);
				}
			}
		}
	}
}
