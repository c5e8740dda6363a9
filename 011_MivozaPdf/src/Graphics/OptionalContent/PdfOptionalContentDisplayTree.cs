using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics.OptionalContent
{
	/// <summary>
	/// Display tree of optional content groups and labels, built from the document's order array.
	/// </summary>
	public class PdfOptionalContentDisplayTree
	{
		private PdfOptionalContentDisplayTreeNodeCollection nodes;

		public PdfOptionalContentDisplayTree()
		{
			nodes = new PdfOptionalContentDisplayTreeNodeCollection();
		}

		internal PdfOptionalContentDisplayTree(PdfCosArray items, PdfOptionalContentGroupList groups)
			: this()
		{
			PdfOptionalContentDisplayTreeNode currentNode = null;
			// A group dictionary or string label starts a new top-level node; a following array
			// becomes the children of the latest node, unless a label leads it.
			for (int i = 0; i < items.Length; i++)
			{
				var groupDictionary = items[i] as PdfCosDictionaryContainer;
				if (groupDictionary != null)
				{
					// Dictionaries that match no known group are skipped and do not become the
					// current node.
					var group = groups.GetOptionalContentGroupForCosObject(groupDictionary);
					if (group != null)
					{
						currentNode = new PdfOptionalContentDisplayTreeNode(group);
						nodes.Add(currentNode);
					}
				}
				var label = items[i] as PdfCosString;
				if (label != null)
				{
					currentNode = new PdfOptionalContentDisplayTreeNode(label.Value);
					nodes.Add(currentNode);
				}
				var childItems = items[i] as PdfCosArray;
				if (childItems != null)
				{
					// A nested array replaces any children the current node already has; an array
					// led by a label is a labelled node of its own.
					if (currentNode != null && !(childItems.Length > 0 && childItems[0] is PdfCosString))
					{
						currentNode.Nodes = new PdfOptionalContentDisplayTreeNodeCollection(childItems, groups);
					}
					else
					{
						// A labelled array, or an array with no preceding node, contributes only its
						// first resulting node; the rest are dropped.
						var childNodes = new PdfOptionalContentDisplayTreeNodeCollection(childItems, groups);
						if (childNodes.Count > 0)
						{
							nodes.Add(childNodes[0]);
						}
					}
				}
			}
		}

		public PdfOptionalContentDisplayTreeNodeCollection Nodes
		{
			get { return nodes; }
		}

		internal PdfCosArray BuildOrderArray()
		{
			return nodes.BuildOrderArray();
		}
	}
}
