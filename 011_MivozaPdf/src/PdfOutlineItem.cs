/*
 * Wraps one outline (bookmark) dictionary and exposes its title, colour, style, open state and
 * target as properties that read and write the dictionary directly. The internal constructor
 * parses an existing /A and /Dest once into fields. From then on, the Action and Destination
 * setters keep those fields and entries in step, and setting either one clears the other. Children
 * live in a PdfOutlineItemCollection owned by the item, which relinks the sibling and parent
 * entries whenever items are added or removed.
 */
using System;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Destinations;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf
{
	public class PdfOutlineItem
	{
			/// <summary>
		/// Outline item collection.
		/// </summary>
		PdfOutlineItemCollection _ownerCollection;

		/// <summary>
		/// Cos outline dictionary.
		/// </summary>
		PdfCosDictionary _outlineDictionary;

		/// <summary>
		/// Parent outline
		/// </summary>
		PdfOutlineItem _parent;

		/// <summary>
		/// Action. 
		/// </summary>
		PdfAction _action;

		/// <summary>
		/// Destination.
		/// </summary>
		PdfDestination _destination;

		/// <summary>
		/// Chains to the parsing constructor with an empty dictionary, so no action or destination
		/// is found and both fields stay null.
		/// </summary>
		public PdfOutlineItem() : this(new PdfCosDictionaryContainer())
		{
			// A new item starts with Count 0, so Expanded reads true, and stays so as children are added.
			_outlineDictionary[PdfNames.Count] = new PdfCosNumber(0);
		}
		
		internal PdfOutlineItem(PdfCosDictionary dic) 
		{
			// Every item owns its child collection, created with this item as the parent that
			// inserted children receive.
			_ownerCollection = new PdfOutlineItemCollection(this);

			_outlineDictionary = dic;

			if(_outlineDictionary[PdfNames.A] != null)
			{
				// /A and /Dest are parsed independently, so a dictionary holding both leaves both
				// fields set until a setter clears one.
				_action = PdfAction.CreateAction(_outlineDictionary[PdfNames.A] as PdfCosDictionary);
			}

			if(_outlineDictionary[PdfNames.Dest] != null)
			{
				PdfCosArray arr = _outlineDictionary[PdfNames.Dest] as PdfCosArray;
                
				if(arr != null)
				{
					// An explicit destination array starts with its page. A number, as in [2
					// /Fit], gives a page-number destination; anything else is taken as a direct
					// page reference.
					if(arr[0] is PdfCosNumber)
					{
						_destination = new PdfPageNumberDestination(arr);
					}
					else
					{
						_destination = new PdfPageDirectDestination(arr);
					}
				}
				else
				{
					// A string or name /Dest refers to a named destination; a name is turned into
					// a string so both forms are stored the same way.
					PdfCosString strVal = _outlineDictionary[PdfNames.Dest] as PdfCosString;

					if(strVal != null)
					{
						_destination = new PdfNamedDestination();

						(_destination as PdfNamedDestination).CleanWindow = strVal;
					}					
					else
					{
						PdfCosName strName = _outlineDictionary[PdfNames.Dest] as PdfCosName;

						if(strName != null)
						{
							_destination = new PdfNamedDestination();

							(_destination as PdfNamedDestination).CleanWindow = new PdfCosString(strName.Value);
						}
					}
				}
			}
		}
		
		internal PdfCosDictionary OutlineDictionary
		{
			get
			{
				return _outlineDictionary;
			}

			set
			{
				_outlineDictionary = value;
			}
		}

		public PdfCosDictionary CosDictionary
		{
			
			get 
			{
				return _outlineDictionary;
			}
		}
		
		public string Title
		{
            get
            {
                return _outlineDictionary.GetKeyValueAsString("/Title", null);
            }

            set
            {
                if (value == null)
                {
                    _outlineDictionary[PdfNames.Title] = null;
                }
                else
                {
                    _outlineDictionary[PdfNames.Title] = new PdfCosString(value);
                }
            }
        }

		public PdfOutlineItem Parent
		{
			get
			{
				return _parent;
			}

			internal set
			{
				// Besides the field, /Parent receives the parent's dictionary, so the written tree
				// has its upward links.
				if (value != _parent)
				{
					_parent = value;

					if (_parent != null)
					{
						_outlineDictionary[PdfNames.Parent] = _parent.OutlineDictionary;
					}
					else
					{
						_outlineDictionary[PdfNames.Parent] = null;
					}
				}
			}
		}
		
		public PdfOutlineItemCollection Items
		{
			get
			{
				return _ownerCollection;
			}
		}
		
		public PdfRgbColor Color
		{
			get
			{
				PdfCosArray arr = _outlineDictionary[PdfNames.C] as PdfCosArray;

                // Components are read in the range 0..1 and scaled to bytes with +0.5 rounding;
                // for example, 0.5 gives 127.5 + 0.5 = 128. A missing array, or one of another
                // length, reads as black.
                if (arr != null && arr.Length == 3)
                {
                    double[] components = arr.ReadArrayData();

                    return new PdfRgbColor((byte)((255.0 * components[0]) + 0.5), (byte)((255.0 * components[1]) + 0.5), (byte)((255.0 * components[2]) + 0.5));
                }

                return new PdfRgbColor(0, 0, 0);
            }
			set
			{
				if (value != null)
				{
					_outlineDictionary[PdfNames.C] = new PdfCosArray(value.Components);
				}
				else
				{
					_outlineDictionary[PdfNames.C] = null;
				}
			}
		}
		
		public PdfOutlineItemVisualStyle VisualStyle
		{
			get
			{
				int val = _outlineDictionary.GetKeyValueAsInteger("/F", 0);

				// Values above 3 fall back to 0. The setter also maps anything outside 0..3 to 0,
				// and it writes nothing when the value already matches, so an absent /F stays
				// absent when set to 0.
				if (val > 3)
				{
					val = 0;
				}

				return (PdfOutlineItemVisualStyle)val;
			}
			set
			{
				if (value != this.VisualStyle)
				{
					int val = (int)value;

					if (val < 0 || val > 3)
					{
						val = 0;
					}

					_outlineDictionary[PdfNames.F] = new PdfCosNumber(val);
				}
			}
		}
		
		public PdfAction Action
		{
			get
			{
				return _action;
			}
			set
			{
				if (_action != value)
				{
					_action = value;

					if (_action == null)
					{
						_outlineDictionary[PdfNames.A] = null;
					}
					else
					{
						// Setting an action removes any destination, both the /Dest entry and the
						// field.
						_outlineDictionary[PdfNames.A] = _action.CosAction;
						_outlineDictionary[PdfNames.Dest] = null;
						_destination = null;
					}
				}
			}
		}
		
		public PdfDestination Destination
		{
			get
			{
				return _destination;
			}
			set
			{
				if (_destination != value)
				{
					_destination = value;

					if (_destination == null)
					{
						_outlineDictionary[PdfNames.Dest] = null;
					}
					else
					{
						// A named destination is stored as its string, and any other kind as its
						// array; setting one also clears the action.
						PdfNamedDestination nd = value as PdfNamedDestination;

						if (nd != null)
						{
							_outlineDictionary[PdfNames.Dest] = nd.CleanWindow;
						}
						else
						{
							_outlineDictionary[PdfNames.Dest] = _destination.DestinationArray;
						}

						_outlineDictionary[PdfNames.A] = null;
						_action = null;
					}
				}
			}
		}
		
		public bool Expanded
		{
			get
			{
				// The open state is the sign of /Count: collapsing negates it, so 3 becomes -3.
				// With a Count of 0, negation leaves 0, so the item still reads as expanded.
				return this.Count >= 0;
			}
			set
			{
				if(value != this.Expanded)
				{
					this.Count = -this.Count;
				}
			}
		}
		
		#region Internal

		internal int Count
		{
			get
			{
				return _outlineDictionary.GetKeyValueAsInteger("/Count", 0);
			}
            set
            {
                if (value != this.Count)
                {
                    _outlineDictionary[PdfNames.Count] = new PdfCosNumber(value);
                }
            }
		}

		#endregion

		public override string ToString()
		{
			// May return null when the item has no title.
			return Title;
		}
	}
}
