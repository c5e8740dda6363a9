/*
 * Reads an FDF stream into a flat list of field names and values. Load creates the object, and
 * Parse rebuilds the object structure from the stream's current position, decrypts it, resolves
 * references and builds the catalog before it reads the /FDF dictionary. The /Fields tree is
 * walked recursively: each leaf field gets a dotted full name, its /V value and six flag numbers,
 * and /F is kept as the target file. The stream is disposed after parsing only when a non-empty
 * path was given, so the stream-only overload leaves it open for the caller.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
	internal class FDFDataDOM
	{
		private string path;
		private FDFFieldNodeCollection fields;
		private string targetFile;
		
		protected FDFDataDOM()
		{
			this.path = "";
			fields = new FDFFieldNodeCollection();
		}

		internal string File
		{
			get { return this.path; }
			set { this.path = value; }
		}

		public FDFFieldNodeCollection Fields
		{
			get { return this.fields; }
		}

		internal string TargetFile
		{
			get { return this.targetFile; }
		}

		internal static FDFDataDOM Load(Stream stream)
		{
			return Load("", stream);
		}

		internal static FDFDataDOM Load(string path, Stream stream)
		{
			FDFDataDOM dom = new FDFDataDOM();
			dom.File = path;
			try
			{
				dom.Parse(stream);
			}
			catch
			{
				throw;
			}
			finally
			{
				if (path != null)
					dom.CloseFile();		
			}
			return dom;
		}

		internal void CloseFile()
		{
		}

		private void Parse(Stream stream)
		{
			long start = stream.Position;

			PdfAdvFileReader parser = new PdfAdvFileReader(stream);
			parser.Rebuild(start);
			parser.DecryptAll();
			parser.ResolveAllReferences();
			parser.CreateCatalog();

			PdfCosDictionary cosFdf = parser.Catalog[PdfNames.FDF] as PdfCosDictionary;
			if (cosFdf != null)
			{
				PdfCosArray cosFields = cosFdf[PdfNames.Fields] as PdfCosArray;
				if (cosFields != null)
				{
					ParseArrayOfFields(cosFields, "", this.fields);
				}

				this.targetFile = cosFdf.GetKeyValueAsString("/F", "");
			}

			if (this.path != "")
			{
				stream.Dispose();
			}
		}

		internal void ParseArrayOfFields(PdfCosArray arr, string str, FDFFieldNodeCollection col)
		{
			ParseArrayOfFields(arr, str, col, new List<PdfCosDictionary>());
		}

		/// <summary>
		/// Compares by identity, so only the very same dictionary object counts, not one that
		/// merely looks equal.
		/// </summary>
		private static bool ContainsReference(List<PdfCosDictionary> parents, PdfCosDictionary dict)
		{
			foreach (PdfCosDictionary parent in parents)
			{
				if (object.ReferenceEquals(parent, dict))
					return true;
			}
			return false;
		}

		// A missing key gives long.MaxValue; read as a double, long.MaxValue does not cast back to it.
		private static long ReadFlags(PdfCosDictionary dict, string key)
		{
			PdfCosNumber number = dict[key] as PdfCosNumber;
			return number != null ? (long)number.Value : long.MaxValue;
		}

		/// <summary>
		/// Walks one Kids level. A dictionary with a non-empty Kids array only contributes its name
		/// as a prefix, so parent /T "a" and child /T "b" give "a.b"; a field with no Kids, or an
		/// empty Kids array, becomes a node. parents holds just the current ancestor chain, so a
		/// dictionary that refers back to an ancestor is skipped instead of recursing forever,
		/// while one shared by two branches is read in both.
		/// </summary>
		private void ParseArrayOfFields(PdfCosArray arr, string str, FDFFieldNodeCollection col, List<PdfCosDictionary> parents)
		{
			for (int j = 0; j < arr.Length; j++)
			{
				PdfCosDictionary fieldDict = arr[j] as PdfCosDictionary;
				if (fieldDict == null || ContainsReference(parents, fieldDict))
					continue;

				string name = fieldDict.GetKeyValueAsString("/T", "");
				if (str != "")
					name = str + "." + name;

				PdfCosArray rArray = fieldDict[PdfNames.Kids] as PdfCosArray;
				bool hasKids = rArray != null && rArray.Length != 0;
				if (hasKids)
				{
					parents.Add(fieldDict);
					ParseArrayOfFields(rArray, name, col, parents);
					parents.RemoveAt(parents.Count - 1);
				}
				else
				{
					FDFFieldNode node = new FDFFieldNode();
					node.Name = name;
					node.Value = fieldDict.GetKeyValueAsString("/V", "");
					node.FieldFlags = ReadFlags(fieldDict, "/Ff");
					node.SetFieldFlags = ReadFlags(fieldDict, "/SetFf");
					node.ClearFieldFlags = ReadFlags(fieldDict, "/ClrFf");
					node.Flags = ReadFlags(fieldDict, "/F");
					node.SetFlags = ReadFlags(fieldDict, "/SetF");
					node.ClearFlags = ReadFlags(fieldDict, "/ClrF");
					col.Add(node);
				}
			}
		}
	}
}
