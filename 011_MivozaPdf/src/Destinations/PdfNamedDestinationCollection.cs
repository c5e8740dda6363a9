using System.Collections.Generic;
using System.Collections.ObjectModel;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Destinations {
	/// <summary>
	/// The named destinations of a document, read from the /Dests name tree of the catalog's /Names
	/// dictionary and written back as one flat /Names array.
	/// </summary>
	public class PdfNamedDestinationCollection : Collection<PdfNamedDestination> {
		private PdfCosArray namesArray = new PdfCosArray();
		private Dictionary<string, PdfNamedDestination> lookup;

		public PdfNamedDestinationCollection() {
		}

		/// <summary>
		/// Reads the name tree; with enableFastLookup names are found through a map.
		/// </summary>
		internal PdfNamedDestinationCollection(PdfCosDictionary catalog, bool enableFastLookup) {
			if (enableFastLookup) {
				this.lookup = new Dictionary<string, PdfNamedDestination>();
			}

			PdfCosDictionary names = catalog[PdfNames.Names] as PdfCosDictionary;
			PdfCosDictionary dests = names != null ? names[PdfNames.Dests] as PdfCosDictionary : null;
			if (dests != null) {
				this.CollectNames(dests, new List<PdfCosDictionary>());
			}
		}

		private void CollectNames(PdfCosDictionary node, List<PdfCosDictionary> visited) {
			if (node == null || visited.Contains(node)) {
				return;
			}

			visited.Add(node);
			PdfCosArray pairs = node[PdfNames.Names] as PdfCosArray;
			if (pairs != null) {
				for (int i = 0; i + 1 < pairs.Length; i += 2) {
					PdfCosString name = pairs[i] as PdfCosString;
					PdfCosArray array = pairs[i + 1] as PdfCosArray;
					PdfCosDictionary dictionary = pairs[i + 1] as PdfCosDictionary;
					if (array == null && dictionary != null) {
						array = dictionary[PdfNames.D] as PdfCosArray;
					}

					if (name != null && array != null) {
						PdfNamedDestination destination = new PdfNamedDestination();
						destination.CleanWindow = name;
						destination.Destination = array[0] is PdfCosNumber ? (PdfDestination)new PdfPageNumberDestination(array) : new PdfPageDirectDestination(array);
						this.Add(destination);
					}
				}
			}

			PdfCosArray kids = node[PdfNames.Kids] as PdfCosArray;
			if (kids != null) {
				for (int i = 0; i < kids.Length; i++) {
					this.CollectNames(kids[i] as PdfCosDictionary, visited);
				}
			}
		}

		/// <summary>
		/// The destination with the given name, or null.
		/// </summary>
		public PdfNamedDestination this[string name] {
			get {
				PdfNamedDestination result;
				if (this.lookup != null) {
					return this.lookup.TryGetValue(name, out result) ? result : null;
				}

				foreach (PdfNamedDestination destination in this) {
					if (destination.Name == name) {
						return destination;
					}
				}

				return null;
			}
		}

		protected override void InsertItem(int index, PdfNamedDestination item) {
			base.InsertItem(index, item);
			if (this.lookup != null && item.Name != null) {
				this.lookup[item.Name] = item;
			}
		}

		/// <summary>
		/// The /Names array built by UpdateCosDictionary.
		/// </summary>
		internal PdfCosArray Dictionary {
			get {
				return this.namesArray;
			}
		}

		/// <summary>
		/// Rebuilds the /Names array: name, destination array, pairs sorted by name as name trees
		/// require.
		/// </summary>
		internal void UpdateCosDictionary() {
			List<PdfNamedDestination> sorted = new List<PdfNamedDestination>(this);
			sorted.Sort((a, b) => string.CompareOrdinal(a.Name, b.Name));
			this.namesArray = new PdfCosArray();
			foreach (PdfNamedDestination destination in sorted) {
				if (destination.CleanWindow != null && destination.Destination != null) {
					this.namesArray.Add(destination.CleanWindow);
					this.namesArray.Add(destination.Destination.DestinationArray);
				}
			}
		}
	}
}
