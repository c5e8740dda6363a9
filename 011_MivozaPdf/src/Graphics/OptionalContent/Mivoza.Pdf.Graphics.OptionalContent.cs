using System;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics.OptionalContent
{
	/// <summary>
	/// Represents the node of the optional content presentation tree.
	/// </summary>
	public class PdfOptionalContentDisplayTreeNode
	{
		/// <summary>
		/// Label and group are mutually exclusive. Each setter clears the other field, so a node is
		/// either a labelled branch or a group node, never both.
		/// </summary>
		string m_label;
		PdfOptionalContentGroup m_group;
		PdfOptionalContentDisplayTreeNodeCollection m_nodes;

		/// <summary>
		/// Creates a new node with a specified optional content group.
		/// </summary>
		/// <param name="group">Optional content group for new node.</param>
		public PdfOptionalContentDisplayTreeNode(PdfOptionalContentGroup group)
		{
			Group = group;
			m_label = null;
			m_nodes = new PdfOptionalContentDisplayTreeNodeCollection();
		}

		/// <summary>
		/// Creates a new node with a specified label.
		/// </summary>
		/// <param name="label">Label of new node.</param>
		public PdfOptionalContentDisplayTreeNode(string label)
		{
			Label = label;
			m_group = null;
			m_nodes = new PdfOptionalContentDisplayTreeNodeCollection();
		}

		/// <summary>
		/// Gets or sets the label for this node of the optional content presentation tree.
		/// </summary>
		public string Label
		{
			get
			{
				return m_label;
			}
			set
			{
				if(value == null)
				{
					throw new ArgumentNullException("Label");
				}

				m_label = value;
				m_group = null;
			}
		}

		/// <summary>
		/// Gets or sets the optional content group for this node of the optional content presentation tree.
		/// </summary>
		public PdfOptionalContentGroup Group
		{
			get
			{
				return m_group;
			}
			set
			{
				if(value == null)
				{
					throw new ArgumentNullException("Group");
				}

				m_group = value;
				m_label = null;
			}
		}

		/// <summary>
		/// Gets or sets a collection of nodes from the optional content presentation tree.
		/// </summary>
		public PdfOptionalContentDisplayTreeNodeCollection Nodes
		{
			get
			{
				return m_nodes;
			}
			internal set
			{
				m_nodes = value;
			}
		}

		/// <summary>
		/// Returns an array whose elements the parent splices in one by one, not the array itself.
		/// A group node gives its dictionary, then its child array if it has children. A label with
		/// children gives one nested array [label, child...]. A label without children gives the
		/// nested array [label], so that it is not read as the label of the array it sits in.
		/// </summary>
		internal PdfCosArray BuildOrderEntries()
		{
			PdfCosArray template = new PdfCosArray();

			if(m_group != null)
			{
				// The group is written as its dictionary object, so the entry matches the same
				// object in the OCGs array and the parsing constructor can resolve it.
				template.Add(m_group.CosDictionary);

				if(m_nodes.Count > 0)
				{
					// In the Order layout, children of a group follow it as a separate array, e.g.
					// [groupA [groupB groupC]].
					template.Add(m_nodes.BuildOrderArray());
				}
			}
			else
			{
				if(m_nodes.Count > 0)
				{
					// A labelled branch puts the label first in its own array, e.g. ["Layers"
					// groupA groupB], matching the check for a string at index 0 when parsing.
					PdfCosArray branch = new PdfCosArray();
					branch.Add(new PdfCosString(m_label));

					PdfCosArray sub = m_nodes.BuildOrderArray();
					for(int i = 0; i < sub.Length; i++)
					{
						branch.Add(sub[i]);
					}

					template.Add(branch);
				}
				else
				{
					PdfCosArray branch = new PdfCosArray();
					branch.Add(new PdfCosString(m_label));
					template.Add(branch);
				}
			}

			return template;
		}
	}

	/// <summary>
	/// Represents a collection of nodes from the optional content presentation tree.
	/// </summary>
	public class PdfOptionalContentDisplayTreeNodeCollection : Collection<PdfOptionalContentDisplayTreeNode>
	{
		/// <summary>
		/// Creates a new instance of the PdfOptionalContentDisplayTreeNodeCollection class.
		/// </summary>
		public PdfOptionalContentDisplayTreeNodeCollection()
			: base()
		{
		}

		/// <summary>
		/// Rebuilds nodes from an Order array. Dictionaries not found in ocgList and elements that
		/// are neither dictionaries, strings nor arrays are skipped.
		/// </summary>
		internal PdfOptionalContentDisplayTreeNodeCollection(PdfCosArray cosOrder, PdfOptionalContentGroupList ocgList)
			: this()
		{
			PdfOptionalContentDisplayTreeNodeCollection nodes = this;
			PdfOptionalContentDisplayTreeNode currentNode = null;
			for(int i = 0; i < cosOrder.Length; i++)
			{
				PdfCosDictionaryContainer cosDictionaryContainer = cosOrder[i] as PdfCosDictionaryContainer;
				if(cosDictionaryContainer != null)
				{
					PdfOptionalContentGroup ocg = ocgList.GetOptionalContentGroupForCosObject(cosDictionaryContainer);
					if(ocg != null)
					{
						currentNode = new PdfOptionalContentDisplayTreeNode(ocg);
						nodes.Add(currentNode);
					}
				}

				PdfCosString cosString = cosOrder[i] as PdfCosString;
				if(cosString != null)
				{
					currentNode = new PdfOptionalContentDisplayTreeNode(cosString.Value);
					nodes.Add(currentNode);

					// A string at index 0 marks this array as a labelled branch. Every later
					// element becomes a child of that label instead of a sibling.
					if(i == 0)
					{
						// Assume the following branch array is a child list of the current label.
						nodes = currentNode.Nodes;
					}
				}

				PdfCosArray cosBranch = cosOrder[i] as PdfCosArray;
				// An array led by a label is a labelled node of this level. Any other array belongs
				// to the node just before it; one appearing before any node has nowhere to attach
				// and is dropped.
				if(cosBranch != null && cosBranch.Length > 0 && cosBranch[0] is PdfCosString)
				{
					nodes.Add(new PdfOptionalContentDisplayTreeNodeCollection(cosBranch, ocgList)[0]);
				}
				else if(cosBranch != null && currentNode != null)
				{
					// Replaces the node's children outright and recurses, so a second array after
					// the same node overwrites the first.
					currentNode.Nodes = new PdfOptionalContentDisplayTreeNodeCollection(cosBranch, ocgList);
				}
			}
		}

		protected override void InsertItem(int index, PdfOptionalContentDisplayTreeNode newItem)
		{
			// Adding a node already in the collection does nothing. Reference equality applies, so
			// two distinct nodes with the same label are both kept.
			if(this.IndexOf(newItem) == -1)
			{
				base.InsertItem(index, newItem);
			}
		}

		protected override void SetItem(int index, PdfOptionalContentDisplayTreeNode newItem)
		{
			base.SetItem(index, newItem);
		}

		protected override void RemoveItem(int index)
		{
			base.RemoveItem(index);
		}

		protected override void ClearItems()
		{
			base.ClearItems();
		}

		/// <summary>
		/// Concatenates each node's spliced elements into one array, producing the Order array
		/// contents for this level.
		/// </summary>
		internal PdfCosArray BuildOrderArray()
		{
			PdfCosArray template = new PdfCosArray();

			for(int i = 0; i < this.Count; i++)
			{
				PdfCosArray node = this[i].BuildOrderEntries();
				for(int ni = 0; ni < node.Length; ni++)
				{
					template.Add(node[ni]);
				}
			}

			return template;
		}
	}

	/// <summary>
	/// Represents an optional content group.
	/// </summary>
	public class PdfOptionalContentGroup
	{
		PdfCosDictionary m_dictionary;
		string m_resourceName;
		PdfOptionalContentGroupDefaultState m_defaultState;
		bool m_locked;

		/// <summary>
		/// Creates a new instance of the PdfOptionalContentGroup class.
		/// </summary>
		public PdfOptionalContentGroup()
		{
			// The "N" format gives 32 hex digits with no hyphens, so each new group gets a
			// distinct resource name.
			m_resourceName = "/OCG_" + System.Guid.NewGuid().ToString("N");
			m_dictionary = new PdfCosDictionaryContainer();
			m_dictionary[PdfNames.Type] = PdfNames.OCG;

			m_defaultState = PdfOptionalContentGroupDefaultState.On;
			m_locked = false;
		}

		internal PdfOptionalContentGroup(PdfCosDictionary cosOCGDictionary)
		{
			m_dictionary = cosOCGDictionary;

			// Loaded groups start as None. The properties constructor then sets On or Off from the
			// document's ON/OFF arrays. Locked keeps its false default until the Locked array is
			// checked.
			m_defaultState = PdfOptionalContentGroupDefaultState.None;
		}

		internal PdfCosDictionary CosDictionary
		{
			get
			{
				return m_dictionary;
			}
			set
			{
				m_dictionary = value;
			}
		}

		internal string ResourceName
		{
			get
			{
				return m_resourceName;
			}
			set
			{
				m_resourceName = value;
			}
		}

		/// <summary>
		/// Gets or sets the name of the optional content group.
		/// </summary>
		public string Name
		{
			get
			{
				// Returns null when the dictionary has no Name entry.
				return m_dictionary.GetKeyValueAsString("/Name", null);
			}
			set
			{
				// An empty string is rejected too, though the exception is still
				// ArgumentNullException.
				if(string.IsNullOrEmpty(value))
				{
					throw new ArgumentNullException("Name");
				}

				m_dictionary[PdfNames.Name] = new PdfCosString(value);
			}
		}

		/// <summary>
		/// Gets or sets the visibility state of the group as specified when the document is opened.
		/// </summary>
		public PdfOptionalContentGroupDefaultState DefaultState
		{
			get
			{
				return m_defaultState;
			}
			set
			{
				m_defaultState = value;
			}
		}

		/// <summary>
		/// Gets or sets whether the group is locked in its visibility state.
		/// </summary>
		public bool Locked
		{
			get
			{
				return m_locked;
			}
			set
			{
				m_locked = value;
			}
		}

		/// <summary>
		/// Gets or sets whether the group is visible in the viewer user interface.
		/// </summary>
		public PdfOptionalContentGroupVisibilityState VisibilityState
		{
			get
			{
				// A missing Usage or View dictionary, or a ViewState other than ON or OFF, reads
				// as VisibleWhenOn.
				PdfOptionalContentGroupVisibilityState getVisibilityState = PdfOptionalContentGroupVisibilityState.VisibleWhenOn;

				PdfCosDictionary cosDictUsage = m_dictionary[PdfNames.Usage] as PdfCosDictionary;
				if(cosDictUsage != null)
				{
					PdfCosDictionary cosDictUsageView = cosDictUsage[PdfNames.View] as PdfCosDictionary;
					if(cosDictUsageView != null)
					{
						string viewState = cosDictUsageView.GetKeyValueAsString("/ViewState", "");

						if(viewState == "/ON")
						{
							getVisibilityState = PdfOptionalContentGroupVisibilityState.AlwaysVisible;
						}
						else if(viewState == "/OFF")
						{
							getVisibilityState = PdfOptionalContentGroupVisibilityState.NeverVisible;
						}
					}
				}

				return getVisibilityState;
			}
			set
			{
				// Equal values are skipped so no empty Usage dictionary is created. When they
				// differ and Usage is missing, the current state must be VisibleWhenOn, so the new
				// value is one of the two that create Usage.
				if(value != this.VisibilityState)
				{
					PdfCosDictionary cosDictUsage = m_dictionary[PdfNames.Usage] as PdfCosDictionary;
					if(cosDictUsage == null)
					{
						if(value == PdfOptionalContentGroupVisibilityState.AlwaysVisible || value == PdfOptionalContentGroupVisibilityState.NeverVisible)
						{
							cosDictUsage = new PdfCosDictionary();
							m_dictionary[PdfNames.Usage] = cosDictUsage;
						}
					}

					if(value == PdfOptionalContentGroupVisibilityState.VisibleWhenOn)
					{
						// Removing View returns the group to the default state. Usage itself
						// stays, possibly empty.
						cosDictUsage[PdfNames.View] = null;
					}
					else
					{
						PdfCosDictionary cosDictUsageView = cosDictUsage[PdfNames.View] as PdfCosDictionary;
						if(cosDictUsageView == null)
						{
							cosDictUsageView = new PdfCosDictionary();
							cosDictUsage[PdfNames.View] = cosDictUsageView;
						}

						cosDictUsageView[PdfNames.ViewState] = value == PdfOptionalContentGroupVisibilityState.AlwaysVisible ? (PdfCosObject)PdfNames.ON : PdfNames.OFF;
					}
				}
			}
		}

		/// <summary>
		/// Gets or sets whether the group is printable when PDF document is printed.
		/// </summary>
		public PdfOptionalContentGroupPrintState PrintState
		{
			get
			{
				// Reads like VisibilityState: anything but an explicit ON or OFF PrintState is
				// PrintWhenVisible.
				PdfOptionalContentGroupPrintState getPrintState = PdfOptionalContentGroupPrintState.PrintWhenVisible;

				PdfCosDictionary cosDictUsage = m_dictionary[PdfNames.Usage] as PdfCosDictionary;
				if(cosDictUsage != null)
				{
					PdfCosDictionary cosDictUsagePrint = cosDictUsage[PdfNames.Print] as PdfCosDictionary;
					if(cosDictUsagePrint != null)
					{
						string printState = cosDictUsagePrint.GetKeyValueAsString("/PrintState", "");

						if(printState == "/ON")
						{
							getPrintState = PdfOptionalContentGroupPrintState.AlwaysPrint;
						}
						else if(printState == "/OFF")
						{
							getPrintState = PdfOptionalContentGroupPrintState.NeverPrint;
						}
					}
				}

				return getPrintState;
			}
			set
			{
				// Same rule as the VisibilityState setter: a missing Usage is created only for
				// AlwaysPrint or NeverPrint.
				if(value != this.PrintState)
				{
					PdfCosDictionary cosDictUsage = m_dictionary[PdfNames.Usage] as PdfCosDictionary;
					if(cosDictUsage == null)
					{
						if(value == PdfOptionalContentGroupPrintState.AlwaysPrint || value == PdfOptionalContentGroupPrintState.NeverPrint)
						{
							cosDictUsage = new PdfCosDictionary();
							m_dictionary[PdfNames.Usage] = cosDictUsage;
						}
					}

					if(value == PdfOptionalContentGroupPrintState.PrintWhenVisible)
					{
						cosDictUsage[PdfNames.Print] = null;
					}
					else
					{
						PdfCosDictionary cosDictUsagePrint = cosDictUsage[PdfNames.Print] as PdfCosDictionary;
						if(cosDictUsagePrint == null)
						{
							cosDictUsagePrint = new PdfCosDictionary();
							cosDictUsage[PdfNames.Print] = cosDictUsagePrint;
						}

						cosDictUsagePrint[PdfNames.PrintState] = value == PdfOptionalContentGroupPrintState.AlwaysPrint ? (PdfCosObject)PdfNames.ON : PdfNames.OFF;
					}
				}
			}
		}

		/// <summary>
		/// Gets or sets whether the group should be exported with the rest of the document when an export operation is performed.
		/// </summary>
		public PdfOptionalContentGroupExportState ExportState
		{
			get
			{
				// Reads like VisibilityState: anything but an explicit ON or OFF ExportState is
				// ExportWhenVisible.
				PdfOptionalContentGroupExportState getExportState = PdfOptionalContentGroupExportState.ExportWhenVisible;

				PdfCosDictionary cosDictUsage = m_dictionary[PdfNames.Usage] as PdfCosDictionary;
				if(cosDictUsage != null)
				{
					PdfCosDictionary cosDictUsageExport = cosDictUsage[PdfNames.Export] as PdfCosDictionary;
					if(cosDictUsageExport != null)
					{
						string exportState = cosDictUsageExport.GetKeyValueAsString("/ExportState", "");

						if(exportState == "/ON")
						{
							getExportState = PdfOptionalContentGroupExportState.AlwaysExport;
						}
						else if(exportState == "/OFF")
						{
							getExportState = PdfOptionalContentGroupExportState.NeverExport;
						}
					}
				}

				return getExportState;
			}
			set
			{
				// Same rule as the VisibilityState setter: a missing Usage is created only for
				// AlwaysExport or NeverExport.
				if(value != this.ExportState)
				{
					PdfCosDictionary cosDictUsage = m_dictionary[PdfNames.Usage] as PdfCosDictionary;
					if(cosDictUsage == null)
					{
						if(value == PdfOptionalContentGroupExportState.AlwaysExport || value == PdfOptionalContentGroupExportState.NeverExport)
						{
							cosDictUsage = new PdfCosDictionary();
							m_dictionary[PdfNames.Usage] = cosDictUsage;
						}
					}

					if(value == PdfOptionalContentGroupExportState.ExportWhenVisible)
					{
						cosDictUsage[PdfNames.Export] = null;
					}
					else
					{
						PdfCosDictionary cosDictUsageExport = cosDictUsage[PdfNames.Export] as PdfCosDictionary;
						if(cosDictUsageExport == null)
						{
							cosDictUsageExport = new PdfCosDictionary();
							cosDictUsage[PdfNames.Export] = cosDictUsageExport;
						}

						cosDictUsageExport[PdfNames.ExportState] = value == PdfOptionalContentGroupExportState.AlwaysExport ? (PdfCosObject)PdfNames.ON : PdfNames.OFF;
					}
				}
			}
		}
	}

	/// <summary>
	/// Represents a collection of optional content groups in the PDF document.
	/// </summary>
	public class PdfOptionalContentGroupCollection : Collection<PdfOptionalContentGroup>
	{
		/// <summary>
		/// Insert and set work only while AllowChanges is true. Removal and clearing always
		/// throw, whatever the flag.
		/// </summary>
		bool m_allowChanges;

		internal PdfOptionalContentGroupCollection()
			: base()
		{
			m_allowChanges = false;
		}

		internal bool AllowChanges
		{
			get
			{
				return m_allowChanges;
			}
			set
			{
				m_allowChanges = value;
			}
		}

		protected override void InsertItem(int index, PdfOptionalContentGroup item)
		{
			if(m_allowChanges == false)
			{
				throw new NotSupportedException("Optional content groups cannot be inserted in the collection.");
			}

			base.InsertItem(index, item);
		}

		protected override void SetItem(int index, PdfOptionalContentGroup item)
		{
			if(m_allowChanges == false)
			{
				throw new NotSupportedException("Optional content groups cannot be inserted in the collection.");
			}

			base.SetItem(index, item);
		}

		protected override void ClearItems()
		{
			throw new NotSupportedException("Optional content groups cannot be removed.");
		}

		protected override void RemoveItem(int index)
		{
			throw new NotSupportedException("Optional content groups cannot be removed.");
		}
	}

	/// <summary>
	/// Keeps this list and CosOCGArray in step, so the group at index i is the dictionary at index
	/// i.
	/// </summary>
	internal class PdfOptionalContentGroupList : Collection<PdfOptionalContentGroup>
	{
		PdfCosArray m_cosOCGArray;

		internal PdfOptionalContentGroupList()
		{
			m_cosOCGArray = new PdfCosArray();
		}

		internal PdfOptionalContentGroupList(PdfCosDictionary cosOCPropertiesDictionary)
		{
			m_cosOCGArray = cosOCPropertiesDictionary[PdfNames.OCGs] as PdfCosArray;
			if(m_cosOCGArray == null)
			{
				m_cosOCGArray = new PdfCosArray();
				cosOCPropertiesDictionary[PdfNames.OCGs] = m_cosOCGArray;
			}

			for(int i = 0; i < m_cosOCGArray.Length; i++)
			{
				PdfCosDictionary cosDictOCG = m_cosOCGArray[i] as PdfCosDictionary;
				if(cosDictOCG != null)
				{
					PdfOptionalContentGroup ocg = new PdfOptionalContentGroup(cosDictOCG);
					// Calls the base insert directly, because the dictionaries are already in the
					// array and the override would try to insert them again.
					base.InsertItem(this.Count, ocg);
				}
			}
		}

		internal PdfCosArray CosOCGArray
		{
			get
			{
				return m_cosOCGArray;
			}
			set
			{
				m_cosOCGArray = value;
			}
		}

		protected override void InsertItem(int index, PdfOptionalContentGroup newItem)
		{
			// An existing group is not added twice, but its dictionary is still placed in the
			// array below if missing.
			if(this.IndexOf(newItem) == -1)
			{
				base.InsertItem(index, newItem);
			}
			if(m_cosOCGArray.IndexOf(newItem.CosDictionary) == -1)
			{
				// Appends when the index is past the array end rather than failing in Insert.
				if(index > m_cosOCGArray.Length)
				{
					m_cosOCGArray.Add(newItem.CosDictionary);
					return;
				}
				m_cosOCGArray.Insert(index, newItem.CosDictionary);
			}
		}

		protected override void SetItem(int index, PdfOptionalContentGroup newItem)
		{
			base.SetItem(index, newItem);
			m_cosOCGArray[index] = newItem.CosDictionary;
		}

		protected override void RemoveItem(int index)
		{
			base.RemoveItem(index);
			m_cosOCGArray.RemoveAt(index);
		}

		protected override void ClearItems()
		{
			base.ClearItems();
			m_cosOCGArray.Clear();
		}

		internal PdfOptionalContentGroup GetOptionalContentGroupForCosObject(PdfCosObject cosOCG)
		{
			PdfOptionalContentGroup ocg = null;
			// Matches by the array position of the object, then uses that position to index this
			// list.
			int index = m_cosOCGArray.IndexOf(cosOCG);
			if(index != -1)
			{
				ocg = this[index];
			}

			return ocg;
		}
	}

	/// <summary>
	/// Represents optional content presentation properties.
	/// </summary>
	public class PdfOptionalContentProperties
	{
		PdfCosDictionary m_dictionary;

		PdfOptionalContentGroupList m_ocgList;
		PdfOptionalContentGroupList m_onList;
		PdfOptionalContentGroupList m_offList;
		PdfOptionalContentGroupList m_lockedList;

		PdfOptionalContentDisplayTree m_displayTree;

		/// <summary>
		/// Creates a new instance of the PdfOptionalContentProperties class.
		/// </summary>
		public PdfOptionalContentProperties()
		{
			m_dictionary = new PdfCosDictionaryContainer();

			m_ocgList = new PdfOptionalContentGroupList();
			m_dictionary[PdfNames.OCGs] = m_ocgList.CosOCGArray;

			// D is the default configuration holding the ON, OFF and Locked arrays. Each list
			// shares its array with D, so list edits appear in the document.
			PdfCosDictionary dD = new PdfCosDictionary();
			dD[PdfNames.Name] = new PdfCosString("MIVOZA.PDF:OptionalContent");

			m_onList = new PdfOptionalContentGroupList();
			dD[PdfNames.ON] = m_onList.CosOCGArray;

			m_offList = new PdfOptionalContentGroupList();
			dD[PdfNames.OFF] = m_offList.CosOCGArray;

			m_lockedList = new PdfOptionalContentGroupList();
			dD[PdfNames.Locked] = m_lockedList.CosOCGArray;

			m_dictionary[PdfNames.D] = dD;

			m_displayTree = new PdfOptionalContentDisplayTree();
		}

		internal PdfOptionalContentProperties(PdfCosDictionary cosDictionary)
		{
			m_dictionary = cosDictionary;

			m_ocgList = new PdfOptionalContentGroupList(cosDictionary);

			PdfCosDictionary dD = cosDictionary[PdfNames.D] as PdfCosDictionary;
			if(dD == null)
			{
				dD = new PdfCosDictionary();
				cosDictionary[PdfNames.D] = dD;
			}

			// With no ON array in the file, every group is treated as on by default.
			bool generate = false;
			PdfCosArray cosArray = dD[PdfNames.ON] as PdfCosArray;
			if(cosArray == null)
			{
				cosArray = new PdfCosArray();
				dD[PdfNames.ON] = cosArray;
				generate = true;
			}
			m_onList = new PdfOptionalContentGroupList();
			m_onList.CosOCGArray = cosArray;

			cosArray = dD[PdfNames.OFF] as PdfCosArray;
			if(cosArray == null)
			{
				cosArray = new PdfCosArray();
				dD[PdfNames.OFF] = cosArray;
			}
			m_offList = new PdfOptionalContentGroupList();
			m_offList.CosOCGArray = cosArray;

			cosArray = dD[PdfNames.Locked] as PdfCosArray;
			if(cosArray == null)
			{
				cosArray = new PdfCosArray();
				dD[PdfNames.Locked] = cosArray;
			}
			m_lockedList = new PdfOptionalContentGroupList();
			m_lockedList.CosOCGArray = cosArray;

			for(int i = 0; i < m_ocgList.Count; i++)
			{
				// A group listed in both ON and OFF ends up Off, because the OFF check runs
				// second. It is added to both lists.
				if(m_onList.CosOCGArray.IndexOf(m_ocgList[i].CosDictionary) != -1 || generate)
				{
					m_ocgList[i].DefaultState = PdfOptionalContentGroupDefaultState.On;
					// The dictionary is already in the shared array, so Add only adds the group to
					// the list and does not duplicate the array entry.
					m_onList.Add(m_ocgList[i]);
				}
				if(m_offList.CosOCGArray.IndexOf(m_ocgList[i].CosDictionary) != -1)
				{
					m_ocgList[i].DefaultState = PdfOptionalContentGroupDefaultState.Off;
					m_offList.Add(m_ocgList[i]);
				}
				if(m_lockedList.CosOCGArray.IndexOf(m_ocgList[i].CosDictionary) != -1)
				{
					m_ocgList[i].Locked = true;
					m_lockedList.Add(m_ocgList[i]);
				}
			}

			PdfCosArray cosOrder = dD[PdfNames.Order] as PdfCosArray;
			// A missing Order is created empty, giving an empty display tree that is written back
			// into D.
			if(cosOrder == null)
			{
				cosOrder = new PdfCosArray();
				dD[PdfNames.Order] = cosOrder;
			}

			// Tree nodes resolve Order entries against m_ocgList, so groups not in OCGs never
			// appear in the tree.
			m_displayTree = new PdfOptionalContentDisplayTree(cosOrder, m_ocgList);
		}

		internal PdfCosDictionary CosDictionary
		{
			get
			{
				return m_dictionary;
			}
			set
			{
				m_dictionary = value;
			}
		}

		internal PdfOptionalContentGroupList OcgList
		{
			get
			{
				return m_ocgList;
			}
		}

		internal PdfOptionalContentGroupList OnList
		{
			get
			{
				return m_onList;
			}
		}

		internal PdfOptionalContentGroupList OffList
		{
			get
			{
				return m_offList;
			}
		}

		internal PdfOptionalContentGroupList LockedList
		{
			get
			{
				return m_lockedList;
			}
		}

		/// <summary>
		/// Gets the optional content presentation tree.
		/// </summary>
		public PdfOptionalContentDisplayTree DisplayTree
		{
			get
			{
				return m_displayTree;
			}
		}
	}
}
