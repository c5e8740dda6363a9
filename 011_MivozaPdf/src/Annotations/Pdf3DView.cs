/*
 * Wraps a single 3D view dictionary, covering its names, camera matrix or U3D path, orbit centre,
 * and linked projection, background, render-mode and lighting objects. The cross-section and node
 * collections are built on the same dictionary, so they read and write it directly. The internal
 * constructor wraps child dictionaries already present under P, BG, RM and LS. Their setters store
 * each child's own dictionary, which keeps parent and child sharing one object. Pdf3DStream and
 * Pdf3DViewCollection reach the dictionary through CleanWindow.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.CosMap;
namespace Mivoza.Pdf.Annotations
{
	public class Pdf3DView
	{
		private PdfCosDictionary dictionary;
		private Pdf3DProjection projection;
		private Pdf3DBackground background;
		private Pdf3DRendering renderMode;
		private Pdf3DLightingScheme lightingScheme;
		private Pdf3DCrossSectionCollection crossSections;
		private Pdf3DNodeCollection nodes;
		public Pdf3DView()
		{
			dictionary = new PdfCosDictionaryContainer();
			dictionary[PdfNames.Type] = PdfNames._3DView;
			// Both collections receive this dictionary rather than an array of their own, so they
			// manage their own keys inside it.
			crossSections = new Pdf3DCrossSectionCollection(dictionary);
			nodes = new Pdf3DNodeCollection(dictionary);
		}
		internal Pdf3DView(PdfCosDictionary dictionary)
		{
			this.dictionary = dictionary;
			crossSections = new Pdf3DCrossSectionCollection(dictionary);
			nodes = new Pdf3DNodeCollection(dictionary);
			// A child wrapper is created only when its key holds a dictionary; any other value
			// leaves the property null.
			PdfCosDictionary pdfCosDictionary = dictionary[PdfNames.P] as PdfCosDictionary;
			if (pdfCosDictionary != null)
			{
				projection = new Pdf3DProjection(pdfCosDictionary);
			}
			PdfCosDictionary pdfCosDictionary2 = dictionary[PdfNames.BG] as PdfCosDictionary;
			if (pdfCosDictionary2 != null)
			{
				background = new Pdf3DBackground(pdfCosDictionary2);
			}
			PdfCosDictionary pdfCosDictionary3 = dictionary[PdfNames.RM] as PdfCosDictionary;
			if (pdfCosDictionary3 != null)
			{
				renderMode = new Pdf3DRendering(pdfCosDictionary3);
			}
			PdfCosDictionary pdfCosDictionary4 = dictionary[PdfNames.LS] as PdfCosDictionary;
			if (pdfCosDictionary4 != null)
			{
				lightingScheme = new Pdf3DLightingScheme(pdfCosDictionary4);
			}
		}
		/// <summary>
		/// Lets the view collection and the stream's DV entry refer to this exact dictionary
		/// object.
		/// </summary>
		internal PdfCosDictionary CleanWindow
		{
			get
			{
				return dictionary;
			}
		}
		public string ExternalName
		{
			get
			{
				return dictionary.GetKeyValueAsString("/XN", null);
			}
			set
			{
				// Null and empty are both rejected, and the key cannot be cleared through this
				// setter.
				if (string.IsNullOrEmpty(value))
				{
					throw new ArgumentNullException("ExternalName", "ExternalName cannot be null or empty.");
				}
				dictionary[PdfNames.XN] = new PdfCosString(value);
			}
		}
		public string InternalName
		{
			get
			{
				return dictionary.GetKeyValueAsString("/IN", null);
			}
			set
			{
				if (string.IsNullOrEmpty(value))
				{
					throw new ArgumentNullException("InternalName", "InternalName cannot be null or empty.");
				}
				dictionary[PdfNames.IN] = new PdfCosString(value);
			}
		}
		public double[] CameraToWorldMatrix
		{
			get
			{
				double[] result = null;
				PdfCosArray pdfCosArray = dictionary[PdfNames.C2W] as PdfCosArray;
				if (pdfCosArray != null)
				{
					result = pdfCosArray.ReadArrayData();
				}
				return result;
			}
			set
			{
				if (value != null)
				{
					// The matrix must have exactly 12 numbers, and a wrong length throws before
					// anything is written.
					if (value.Length != 12)
					{
						throw new ArgumentOutOfRangeException("CameraToWorldMatrix", "CameraToWorldMatrix array must have 12 elements.");
					}
					PdfCosArray value2 = new PdfCosArray(value);
					dictionary[PdfNames.C2W] = value2;
					// MS is set to M to mark the matrix as the camera source; U3DPath sets the
					// same key to U3D, so whichever is set last decides MS while the other entry
					// stays.
					dictionary[PdfNames.MS] = PdfNames.M;
					return;
				}
				// Clearing the matrix also clears MS, even if MS had been set by U3DPath.
				dictionary[PdfNames.C2W] = null;
				dictionary[PdfNames.MS] = null;
			}
		}
		public string U3DPath
		{
			get
			{
				return dictionary.GetKeyValueAsString("/U3DPath", null);
			}
			set
			{
				// An empty or null path clears both U3DPath and MS.
				if (string.IsNullOrEmpty(value))
				{
					dictionary[PdfNames.U3DPath] = null;
					dictionary[PdfNames.MS] = null;
					return;
				}
				dictionary[PdfNames.U3DPath] = new PdfCosString(value);
				dictionary[PdfNames.MS] = PdfNames.U3D;
			}
		}
		public double CenterOfOrbit
		{
			get
			{
				// Returns 0 when CO is absent.
				return dictionary.GetKeyValueAsNumber("/CO", 0.0);
			}
			set
			{
				dictionary[PdfNames.CO] = new PdfCosNumber(value);
			}
		}
		public Pdf3DProjection Projection
		{
			get
			{
				return projection;
			}
			set
			{
				projection = value;
				if (projection != null)
				{
					// Links the projection's own dictionary, so later edits to that object show up
					// in this view.
					dictionary[PdfNames.P] = projection.DisableActivator;
					return;
				}
				dictionary[PdfNames.P] = null;
			}
		}
		public Pdf3DBackground Background
		{
			get
			{
				return background;
			}
			set
			{
				background = value;
				if (background != null)
				{
					dictionary[PdfNames.BG] = background.DisableActivator;
					return;
				}
				dictionary[PdfNames.BG] = null;
			}
		}
		public Pdf3DRendering RenderMode
		{
			get
			{
				return renderMode;
			}
			set
			{
				renderMode = value;
				if (renderMode != null)
				{
					dictionary[PdfNames.RM] = renderMode.DisableActivator;
					return;
				}
				dictionary[PdfNames.RM] = null;
			}
		}
		public Pdf3DLightingScheme LightingScheme
		{
			get
			{
				return lightingScheme;
			}
			set
			{
				lightingScheme = value;
				if (lightingScheme != null)
				{
					dictionary[PdfNames.LS] = lightingScheme.DisableActivator;
					return;
				}
				dictionary[PdfNames.LS] = null;
			}
		}
		public Pdf3DCrossSectionCollection CrossSections
		{
			get
			{
				return crossSections;
			}
		}
		public Pdf3DNodeCollection Nodes
		{
			get
			{
				return nodes;
			}
		}
		public bool ResetNodes
		{
			get
			{
				// Returns false when NR is absent.
				return dictionary.GetKeyValueAsBool("/NR", false);
			}
			set
			{
				dictionary[PdfNames.NR] = new PdfCosBoolean(value);
			}
		}
	}
}
