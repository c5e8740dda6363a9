/*
 * Holds one leaf field read from an FDF file, plus a list type that collects these fields. Each
 * flag number starts at long.MaxValue, the same value ReadFlags gives for an absent key, so that
 * value marks a flag that was not present. Value starts as an empty string and Name stays null
 * until it is set.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
	internal class FDFFieldNode
	{
		private string name;
		private PdfCosArray arrayValue;
		private string value = "";
		private long fieldFlags = long.MaxValue;
		private long setFieldFlags = long.MaxValue;
		private long clearFieldFlags = long.MaxValue;
		private long flags = long.MaxValue;
		private long setFlags = long.MaxValue;
		private long clearFlags = long.MaxValue;

		internal FDFFieldNode()
		{
		}

		public string Name
		{
			get { return this.name; }
			internal set { this.name = value; }
		}

		public string Value
		{
			get { return this.value; }
			internal set { this.value = value; }
		}

		internal long FieldFlags
		{
			get { return this.fieldFlags; }
			set { this.fieldFlags = value; }
		}

		internal long SetFieldFlags
		{
			get { return this.setFieldFlags; }
			set { this.setFieldFlags = value; }
		}

		internal long ClearFieldFlags
		{
			get { return this.clearFieldFlags; }
			set { this.clearFieldFlags = value; }
		}

		internal long Flags
		{
			get { return this.flags; }
			set { this.flags = value; }
		}

		internal long SetFlags
		{
			get { return this.setFlags; }
			set { this.setFlags = value; }
		}

		internal long ClearFlags
		{
			get { return this.clearFlags; }
			set { this.clearFlags = value; }
		}

		internal PdfCosArray ArrayValue
		{
			get { return this.arrayValue; }
			set { this.arrayValue = value; }
		}
	}

	/// <summary>
	/// A plain List subclass, so nodes stay in the order the parser added them, which is document
	/// order with leaves named by their full dotted path.
	/// </summary>
	internal class FDFFieldNodeCollection : List<FDFFieldNode>
	{
		internal FDFFieldNodeCollection()
		{
		}
	}
}
