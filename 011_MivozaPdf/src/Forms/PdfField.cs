/*
 * Wraps an interactive form field's PDF dictionary, with a check box specialisation built on top
 * of it. PdfField reads and writes keys directly on that dictionary. The /T names up the /Parent
 * chain give the full dotted name, /Ff holds the read-only, required and no-export bits, /V and
 * /DV hold the values, and /AA holds the keystroke, format, validate and calculate JavaScript
 * actions. Those actions are cached when the dictionary is assigned and written back on each set.
 * Widgets come from the field dictionary itself or from its /Kids and are typed by the field's
 * Type, so Type must be set before InitializeField runs. PdfCheckBoxField maps values onto widget
 * checked states and export values, and both classes apply FDF and XFDF data through the same
 * Value and flag properties.
 */
#region using directives

using System;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;
using System.Collections.Generic;

#endregion

namespace Mivoza.Pdf.Forms
{
/// <summary>
/// Base for the field kinds; Value and DefaultValue always route through the protected virtual get
/// and set methods, which derived classes override.
/// </summary>
public class PdfField
    {
        /// <summary>
        /// The field's own dictionary; every name, flag, value and action member reads and writes
        /// it directly, so replacing it through FieldDictionary changes what they all see.
        /// </summary>
        private PdfCosDictionary _Dictionary;
        private PdfCosDictionary _ParentField;
        /// <summary>
        /// Backing store for IsUpdating; in this file only that property reads or writes it.
        /// </summary>
        protected bool updateInProgress = false;
        private PdfForm _Form;
        private PdfFieldWidgetCollection _Widgets;
        private PdfFieldType _Type;
        protected string name;
        protected object value;
        protected object defaultValue;
        /// <summary>
        /// Cached wrappers of /AA entries; LoadFieldActions fills them from the dictionary, and the
        /// action setters write them back.
        /// </summary>
        private PdfJavaScriptAction _KeyPressAction;
        private PdfJavaScriptAction _FormatAction;
        private PdfJavaScriptAction _ValidateAction;
        private PdfJavaScriptAction _CalculateAction;
        /// <summary>
        /// Starts with an empty dictionary and the Unknown type; derived constructors set Type and
        /// the dictionary keys afterwards.
        /// </summary>
        internal PdfField(string name)
        {
            this.name = name;
            _Widgets = new PdfFieldWidgetCollection(this);
            _Type = PdfFieldType.Unknown;
            _Dictionary = new PdfCosDictionaryContainer();
        }
        internal PdfCosDictionary FieldDictionary
        {
            get
            {
                return _Dictionary;
            }
            // Besides storing the dictionary, rebuilds name from the /T values up the /Parent
            // chain, with the innermost part last: a kid with /T city under address under form
            // gives form.address.city. The walk ends at a missing /Parent, and it then reloads the
            // cached /AA actions.
            set
            {
                _Dictionary = value;
                string fieldName = "";
                PdfCosDictionary fieldDictionary = _Dictionary;
                bool firstIteration = true;
                while(true)
                {
                    string partialFieldName = fieldDictionary.GetKeyValueAsString("/T", "");
                    // An empty /T only stops the walk past the first level, so a widget kid with
                    // no /T still takes its ancestors' name.
                    if(partialFieldName == "" && !firstIteration)
                    {
                        break;
                    }
                    // Prepending makes the part just read the leftmost segment; while fieldName is
                    // still empty, the part is taken as it is.
                    if(fieldName != "")
                    {
                        fieldName = partialFieldName + "." + fieldName;
                    }
                    else
                    {
                        fieldName = partialFieldName;
                    }
                    PdfCosDictionary parentDictionary = fieldDictionary[PdfNames.Parent] as PdfCosDictionary;
                    firstIteration = false;
                    if(parentDictionary == null)
                    {
                        break;
                    }
                    fieldDictionary = parentDictionary;
                }
                name = fieldName;
                LoadFieldActions();
            }
        }
        internal PdfCosDictionary ParentField
        {
            get
            {
                return _ParentField;
            }
            set
            {
                _ParentField = value;
            }
        }
        /// <summary>
        /// Lists dictionaries from the topmost ancestor down to this field, inserting each at index
        /// 0 as the walk climbs /Parent. A parent holding a /Fields array stops the walk and is
        /// left out. Self under P under G, with G having no parent, gives [G, P, self].
        /// </summary>
        internal List<PdfCosDictionary> FieldPath
        {
            get
            {
                List<PdfCosDictionary> list = new List<PdfCosDictionary>();
                list.Add(_Dictionary);
                PdfCosDictionary itemDictionary = _Dictionary;
                while(true)
                {
                    PdfCosDictionary parentDictionary = itemDictionary[PdfNames.Parent] as PdfCosDictionary;
                    if(parentDictionary == null)
                    {
                        break;
                    }
                    itemDictionary = parentDictionary;
                    PdfCosArray fieldsArray = itemDictionary[PdfNames.Fields] as PdfCosArray;
                    if(fieldsArray != null)
                    {
                        break;
                    }
                    list.Insert(0, itemDictionary);
                }
                return list;
            }
        }
        /// <summary>
        /// The /Ff field flags, or 0 when the key is absent; the setter always writes a number,
        /// even 0.
        /// </summary>
        internal int FieldFlags
        {
            get
            {
                return _Dictionary.GetKeyValueAsInteger("/Ff", 0);
            }
            set
            {
                _Dictionary[PdfNames.Ff] = new PdfCosNumber(value);
            }
        }
        internal bool IsUpdating
        {
            get
            {
                return updateInProgress;
            }
            set
            {
                updateInProgress = value;
            }
        }
        public PdfForm Form
        {
            get
            {
                return _Form;
            }
            internal set
            {
                _Form = value;
            }
        }
        public PdfFieldWidgetCollection Widgets
        {
            get
            {
                return _Widgets;
            }
        }
        public PdfFieldType Type
        {
            get
            {
                return _Type;
            }
            internal set
            {
                _Type = value;
            }
        }
        /// <summary>
        /// Checks the name first, so an invalid value throws before the form or the dictionary is
        /// touched.
        /// </summary>
        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                CheckFieldNamePartValidity(value);
                // The field leaves the form before /T changes and is added back afterwards under
                // the new value, so the form's lookup follows the rename.
                if(Form != null)
                {
                    // The ExitDrive calls on the form's and each page's Fields happen only when
                    // the form already holds a field under the new name.
                    if(Form.Fields[value] != null)
                    {
                        Form.Fields.ExitDrive(this);
                        for(int i = 0;i < Form.Owner.Pages.Count;i++)
                        {
                            Form.Owner.Pages[i].Fields.ExitDrive(this);
                        }
                    }
                    Form.RemoveFieldFromForm(this);
                }
                // The whole value, dots included, is written as this dictionary's /T.
                FieldDictionary[Mivoza.Pdf.Core.PdfNames.T] = new Mivoza.Pdf.Core.Cos.PdfCosString(value);
                ParentField = FieldDictionaryHelper.ExitDrive(_Dictionary);
                if(Form != null)
                {
                    Form.AddFieldToForm(this, value);
                }
                // The cached name is updated last, after the form has taken the field back.
                name = value;
            }
        }
        /// <summary>
        /// Routed through the virtual GetFieldValue and SetFieldValue, so each derived field type
        /// decides how the value is stored.
        /// </summary>
        public object Value
        {
            get
            {
                return GetFieldValue();
            }
            set
            {
                SetFieldValue(value);
            }
        }
        public object DefaultValue
        {
            get
            {
                return GetFieldDefaultValue();
            }
            set
            {
                SetFieldDefaultValue(value);
            }
        }
        /// <summary>
        /// Reads /TU, null when absent. Setting the current value writes nothing, and setting null
        /// assigns null to the key instead of writing a string.
        /// </summary>
        public virtual string AlternateName
        {
            get
            {
                return _Dictionary.GetKeyValueAsString("/TU", null);
            }
            set
            {
                if(value != AlternateName)
                {
                    if(value != null)
                    {
                        _Dictionary[PdfNames.TU] = new PdfCosString(value);
                    }
                    else
                    {
                        _Dictionary[PdfNames.TU] = null;
                    }
                }
            }
        }
        /// <summary>
        /// Same pattern as AlternateName, applied to /TM.
        /// </summary>
        public string MappingName
        {
            get
            {
                return _Dictionary.GetKeyValueAsString("/TM", null);
            }
            set
            {
                if(value != MappingName)
                {
                    if(value != null)
                    {
                        _Dictionary[PdfNames.TM] = new PdfCosString(value);
                    }
                    else
                    {
                        _Dictionary[PdfNames.TM] = null;
                    }
                }
            }
        }
        /// <summary>
        /// Bit 1 (value 1) of /Ff. The setter reads all flags, changes only this bit and writes
        /// them back, so the other bits survive. Flags 5 gives true.
        /// </summary>
        public bool ReadOnly
        {
            get
            {
                int flags = FieldFlags;
                bool readOnly = ((flags & 0x00000001) == 0x00000001);
                return readOnly;
            }
            set
            {
                int flags = FieldFlags;
                if(value)
                {
                    flags |= 0x00000001;
                }
                else
                {
                    flags &= ~0x00000001;
                }
                FieldFlags = flags;
            }
        }
        /// <summary>
        /// Bit 2 (value 2) of /Ff, kept the same way as ReadOnly; flags 5 gives false.
        /// </summary>
        public bool Required
        {
            get
            {
                int flags = FieldFlags;
                bool required = ((flags & 0x00000002) == 0x00000002);
                return required;
            }
            set
            {
                int flags = FieldFlags;
                if(value)
                {
                    flags |= 0x00000002;
                }
                else
                {
                    flags &= ~0x00000002;
                }
                FieldFlags = flags;
            }
        }
        /// <summary>
        /// Inverts bit 3 (value 4), the no-export flag: Export is true while the bit is clear, so
        /// flags 5 gives false, and setting true clears the bit.
        /// </summary>
        public bool Export
        {
            get
            {
                int flags = FieldFlags;
                bool noExport = ((flags & 0x00000004) == 0x00000004);
                return !noExport;
            }
            set
            {
                int flags = FieldFlags;
                if(value)
                {
                    flags &= ~0x00000004;
                }
                else
                {
                    flags |= 0x00000004;
                }
                FieldFlags = flags;
            }
        }
        /// <summary>
        /// Each action setter caches the action and writes it under its /AA key (/K here, then /F,
        /// /V and /C below), which are the keys LoadFieldActions reads back. Setting null drops the
        /// entry.
        /// </summary>
        public PdfJavaScriptAction KeyPressAction
        {
            get
            {
                return _KeyPressAction;
            }
            set
            {
                _KeyPressAction = value;
                SetFieldAction("/K", _KeyPressAction);
            }
        }
        public PdfJavaScriptAction FormatAction
        {
            get
            {
                return _FormatAction;
            }
            set
            {
                _FormatAction = value;
                SetFieldAction("/F", _FormatAction);
            }
        }
        public PdfJavaScriptAction ValidateAction
        {
            get
            {
                return _ValidateAction;
            }
            set
            {
                _ValidateAction = value;
                SetFieldAction("/V", _ValidateAction);
            }
        }
        public PdfJavaScriptAction CalculateAction
        {
            get
            {
                return _CalculateAction;
            }
            set
            {
                _CalculateAction = value;
                SetFieldAction("/C", _CalculateAction);
            }
        }
        /// <summary>
        /// The base value is /V read as a string, empty when absent.
        /// </summary>
        protected virtual object GetFieldValue()
        {
            return _Dictionary.GetKeyValueAsString("/V", "");
        }
        /// <summary>
        /// null is stored as an empty string; any other value is stored through ToString.
        /// </summary>
        protected virtual void SetFieldValue(object value)
        {
            if(value != Value)
            {
                string fieldValue = (value != null ? value.ToString() : "");
                _Dictionary[PdfNames.V] = new PdfCosString(fieldValue);
            }
        }
        /// <summary>
        /// The base default is /DV read as a string, empty when absent.
        /// </summary>
        protected virtual object GetFieldDefaultValue()
        {
            return _Dictionary.GetKeyValueAsString("/DV", "");
        }
        protected virtual void SetFieldDefaultValue(object value)
        {
            if(value != DefaultValue)
            {
                string fieldValue = (value != null ? value.ToString() : "");
                _Dictionary[PdfNames.DV] = new PdfCosString(fieldValue);
            }
        }
        /// <summary>
        /// Does nothing in the base class.
        /// </summary>
        protected internal virtual void CreateAppearance()
        {
        }
        /// <summary>
        /// Only handles a field whose dictionary is also its widget. The first widget's index in
        /// its page's Annotations is taken before the swap. The object from
        /// CreateFormRenderingObject then replaces both the widget's CosDict and the matching
        /// /Annots slot. A null result leaves everything unchanged.
        /// </summary>
        internal void FlattenField()
        {
            string subtype = _Dictionary.GetKeyValueAsString("/Subtype", "");
            if(subtype == "/Widget")
            {
                // Stays -1 when the widget has no page or annotation list, and then the /Annots
                // array is not touched.
                int widgetIndex = -1;
                if(_Widgets[0].Page != null && _Widgets[0].Page.Annotations != null)
                {
                    widgetIndex = _Widgets[0].Page.Annotations.IndexOf(_Widgets[0]);
                }
                PdfCosDictionary formXObjectReference = FormFlattening.CreateFormRenderingObject(_Dictionary);
                if(formXObjectReference != null)
                {
                    _Widgets[0].CosDict = formXObjectReference;
                    if(widgetIndex != -1)
                    {
                        PdfCosArray pageAnnotations = _Widgets[0].Page.ContentStreamContainer[PdfNames.Annots] as PdfCosArray;
                        pageAnnotations[widgetIndex] = formXObjectReference;
                    }
                }
            }
        }
        /// <summary>
        /// Both null and an empty string throw ArgumentNullException. Otherwise each dot-separated
        /// part must hold a non-blank character: a.b passes, while a..b, .a, a. and a. .b throw
        /// ArgumentException.
        /// </summary>
        internal void CheckFieldNamePartValidity(string name)
        {
            if(string.IsNullOrEmpty(name))
            {
                throw new ArgumentNullException("name", "Name cannot be null or empty.");
            }
            string[] nameParts = name.Split('.');
            foreach(string part in nameParts)
            {
                if(part.Trim() == "")
                {
                    throw new ArgumentException("Invalid field name \"" + name + "\". Empty string is not allowed between dots (.)", "name");
                }
            }
        }
        /// <summary>
        /// A dictionary that is itself a widget yields one widget over that same dictionary.
        /// Otherwise there is one widget per /Kids entry, or none when /Kids is missing. Widget
        /// classes come from CreateWidget, so Type must already be set.
        /// </summary>
        internal void InitializeField()
        {
            string subtype = _Dictionary.GetKeyValueAsString("/Subtype", "");
            if(subtype == "/Widget")
            {
                PdfFieldWidget fieldWidget = CreateWidget(_Dictionary);
                _Widgets.Add(fieldWidget);
            }
            else
            {
                PdfCosArray kids = _Dictionary[PdfNames.Kids] as PdfCosArray;
                if(kids != null)
                {
                    for(int i = 0;i < kids.Length;i++)
                    {
                        PdfCosDictionary widgetDictionary = kids[i] as PdfCosDictionary;
                        PdfFieldWidget fieldWidget = CreateWidget(widgetDictionary);
                        _Widgets.Add(fieldWidget);
                    }
                }
            }
        }
        /// <summary>
        /// A field that is its own widget is split before widgets are added or removed: the widget
        /// keys move to a new kid under /Kids, which the first widget and its /Annots slot take.
        /// </summary>
        internal void PrintMethod()
        {
            // Applies only to a merged field and widget; a field that already has /Kids is left
            // alone.
            if(_Dictionary[PdfNames.Kids] == null && _Dictionary.GetKeyValueAsString("/Subtype", "") == "/Widget")
            {
                PdfCosDictionary widgetDictionary = FieldDictionaryHelper.ShowTemplate(_Dictionary);
                // The first widget is moved onto the new dictionary only while it still wraps the
                // field dictionary.
                if(_Widgets.Count > 0 && _Widgets[0].CosDict == _Dictionary)
                {
                    if(_Widgets[0].Page != null)
                    {
                        PdfCosArray pageAnnotations = _Widgets[0].Page.ContentStreamContainer[PdfNames.Annots] as PdfCosArray;
                        // A missing /Annots array, or a dictionary not listed in it, leaves the
                        // page untouched, but the widget is still repointed below.
                        int widgetIndex = pageAnnotations != null ? pageAnnotations.IndexOf(_Dictionary) : -1;
                        if(widgetIndex != -1)
                        {
                            pageAnnotations[widgetIndex] = widgetDictionary;
                        }
                    }
                    _Widgets[0].CosDict = widgetDictionary;
                }
            }
        }
        /// <summary>
        /// Picks the widget class from _Type; any value outside the listed cases returns null.
        /// </summary>
        private PdfFieldWidget CreateWidget(PdfCosDictionary widgetDictionary)
        {
            PdfFieldWidget widget = null;
            switch(_Type)
            {
                case PdfFieldType.TextBox:
                    widget = new PdfTextBoxWidget(widgetDictionary);
                    break;
                case PdfFieldType.PushButton:
                    widget = new PdfPushButtonWidget(widgetDictionary);
                    break;
                case PdfFieldType.CheckBox:
                    widget = new PdfCheckBoxWidget(widgetDictionary);
                    break;
                case PdfFieldType.RadioButton:
                    widget = new PdfRadioButtonWidget(widgetDictionary);
                    break;
                case PdfFieldType.ComboBox:
                    widget = new PdfComboBoxWidget(widgetDictionary);
                    break;
                case PdfFieldType.ListBox:
                    widget = new PdfListBoxWidget(widgetDictionary);
                    break;
                case PdfFieldType.Signature:
                    widget = new PdfSignatureWidget(widgetDictionary);
                    break;
                case PdfFieldType.Unknown:
                    widget = new PdfFieldWidget(widgetDictionary);
                    break;
            }
            return widget;
        }
        /// <summary>
        /// Reads /C, /F, /V and /K from /AA into the cached actions. Keys that are missing or are
        /// not dictionaries leave the cached value as it was.
        /// </summary>
        private void LoadFieldActions()
        {
            PdfCosDictionary actions = _Dictionary[PdfNames.AA] as PdfCosDictionary;
            if(actions != null)
            {
                PdfCosDictionary calculateActionDictionary = actions[PdfNames.C] as PdfCosDictionary;
                if(calculateActionDictionary != null)
                {
                    _CalculateAction = new PdfJavaScriptAction(calculateActionDictionary);
                }
                PdfCosDictionary formatActionDictionary = actions[PdfNames.F] as PdfCosDictionary;
                if(formatActionDictionary != null)
                {
                    _FormatAction = new PdfJavaScriptAction(formatActionDictionary);
                }
                PdfCosDictionary validateActionDictionary = actions[PdfNames.V] as PdfCosDictionary;
                if(validateActionDictionary != null)
                {
                    _ValidateAction = new PdfJavaScriptAction(validateActionDictionary);
                }
                PdfCosDictionary keyPressActionDictionary = actions[PdfNames.K] as PdfCosDictionary;
                if(keyPressActionDictionary != null)
                {
                    _KeyPressAction = new PdfJavaScriptAction(keyPressActionDictionary);
                }
            }
        }
        /// <summary>
        /// Creates /AA on first use. For null, assigns null to the key, and when the action
        /// dictionary's Count is then zero, assigns null to /AA as well.
        /// </summary>
        private void SetFieldAction(string actionType, PdfAction action)
        {
if(action != null)
            {
                PdfCosDictionary fieldActions = _Dictionary[PdfNames.AA] as PdfCosDictionary;
                if(fieldActions == null)
                {
                    fieldActions = new PdfCosDictionary();
                    _Dictionary[PdfNames.AA] = fieldActions;
                }
                fieldActions[actionType] = action.CosAction;
            }
            else
            {
                PdfCosDictionary fieldActions = _Dictionary[PdfNames.AA] as PdfCosDictionary;
                if(fieldActions != null)
                {
                    fieldActions[actionType] = null;
                    if(fieldActions.Count == 0)
                    {
                        _Dictionary[PdfNames.AA] = null;
                    }
                }
            }
        }
        /// <summary>
        /// long.MaxValue marks an FDF entry as absent. Flags, when present, sets all three bits
        /// outright and returns, so SetFlags and ClearFlags are then ignored. Flags 4 gives
        /// ReadOnly false, Required false and Export false. Otherwise SetFlags can only turn bits
        /// on and ClearFlags can only turn them off, with bit 3 inverted through Export.
        /// </summary>
        internal virtual void ApplyFieldDetail(FDFFieldNode detail)
        {
if(detail.Flags != long.MaxValue)
            {
                ReadOnly = ((detail.Flags & 0x00000001L) == 0x00000001L);
                Required = ((detail.Flags & 0x00000002L) == 0x00000002L);
                Export = !((detail.Flags & 0x00000004L) == 0x00000004L);
                return;
            }
            if(detail.SetFlags != long.MaxValue)
            {
                ReadOnly = ReadOnly || ((detail.SetFlags & 0x00000001L) == 0x00000001L);
                Required = Required || ((detail.SetFlags & 0x00000002L) == 0x00000002L);
                Export = Export && !((detail.SetFlags & 0x00000004L) == 0x00000004L);
            }
            // This runs after SetFlags, so when both are present ClearFlags decides the final
            // state of every bit it names.
            if(detail.ClearFlags != long.MaxValue)
            {
                ReadOnly = ReadOnly && !((detail.ClearFlags & 0x00000001L) == 0x00000001L);
                Required = Required && !((detail.ClearFlags & 0x00000002L) == 0x00000002L);
                Export = Export || ((detail.ClearFlags & 0x00000004L) == 0x00000004L);
            }
        }
        /// <summary>
        /// XFDF data goes through Value so that the derived value handling applies.
        /// </summary>
        internal virtual void ApplyFieldData(XfdfField manager)
        {
Value = manager.Value;
        }
        /// <summary>
        /// A plain string value also goes through Value and its virtual setter.
        /// </summary>
        internal virtual void ApplyFieldValue(string value)
        {
Value = value;
        }
    }
    /// <summary>
    /// A check box whose Value is the export value of its first checked widget, and whose checked
    /// state is shared across all its widgets.
    /// </summary>
    public class PdfCheckBoxField : PdfField
    {
        /// <summary>
        /// Builds a new check box as a merged field and widget dictionary. It is button type /Btn
        /// with subtype /Widget and invert highlighting, has /AS and /V at /Off, a 1 by 1 /Rect at
        /// the origin, and annotation flags 4 (print). It also gets a 1-wide /S border and an /AP
        /// /N dictionary whose /Yes entry holds the null object.
        /// </summary>
        public PdfCheckBoxField(string name) : base(name)
        {
CheckFieldNamePartValidity(name);
            // Type is set before InitializeField so that CreateWidget makes a PdfCheckBoxWidget,
            // which the casts below depend on.
            Type = PdfFieldType.CheckBox;
            FieldDictionary[Mivoza.Pdf.Core.PdfNames.FT] = Mivoza.Pdf.Core.PdfNames.Btn;
            FieldDictionary[Mivoza.Pdf.Core.PdfNames.Type] = Mivoza.Pdf.Core.PdfNames.Annot;
            FieldDictionary[Mivoza.Pdf.Core.PdfNames.Subtype] = Mivoza.Pdf.Core.PdfNames.Widget;
            FieldDictionary[Mivoza.Pdf.Core.PdfNames.H] = Mivoza.Pdf.Core.PdfNames.I;
            FieldDictionary[Mivoza.Pdf.Core.PdfNames.AS] = Mivoza.Pdf.Core.PdfNames.Off;
            FieldDictionary[Mivoza.Pdf.Core.PdfNames.V] = Mivoza.Pdf.Core.PdfNames.Off;
            FieldDictionary[Mivoza.Pdf.Core.PdfNames.Rect] = new Mivoza.Pdf.Core.Cos.PdfCosArray(new double[]
{0,0,1,1});
            FieldDictionary[Mivoza.Pdf.Core.PdfNames.F] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(4);
            FieldDictionary[PdfNames.T] = new PdfCosString(name);
            PdfCosDictionary borderSettings = new PdfCosDictionary();
            borderSettings[PdfNames.S] = PdfNames.S;
            borderSettings[PdfNames.W] = new PdfCosNumber(1);
            FieldDictionary[PdfNames.BS] = borderSettings;
            PdfCosDictionary appearanceSubDictionary = new PdfCosDictionary();
            appearanceSubDictionary[PdfNames.Yes] = Mivoza.Pdf.Core.Cos.PdfCosNull.Null;
            PdfCosDictionary appearanceDictionary = new PdfCosDictionary();
            appearanceDictionary[PdfNames.N] = appearanceSubDictionary;
            FieldDictionary[PdfNames.AP] = appearanceDictionary;
            ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);
            // With /Subtype /Widget and no /Kids, this adds exactly one widget over
            // FieldDictionary, so Widgets[0] exists for the lines after it.
            this.InitializeField();
            Widgets[0].Font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
            Widgets[0].TextColor = new PdfRgbColor(0, 0, 0);
            (Widgets[0] as PdfCheckBoxWidget).CheckedStateNormalAppearance = new PdfAnnotationAppearance(1, 1);
            (Widgets[0] as PdfCheckBoxWidget).UncheckedStateNormalAppearance = new PdfAnnotationAppearance(1, 1);
        }
        /// <summary>
        /// Wraps an existing dictionary, and the FieldDictionary setter derives the name from the
        /// /T chain and loads the /AA actions. When initializeField is true, that name is replaced
        /// by the given one and ParentField is recomputed. Widgets are built either way.
        /// </summary>
        internal PdfCheckBoxField(string name, Mivoza.Pdf.Core.Cos.PdfCosDictionary fieldDictionary, bool initializeField) : base(name)
        {
            Type = PdfFieldType.CheckBox;
            FieldDictionary = fieldDictionary;
            if(initializeField)
            {
                this.name = name;
                ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);
            }
            InitializeField();
        }
        /// <summary>
        /// True if any widget is checked, and false when there are no widgets; the setter gives
        /// every widget the same state.
        /// </summary>
        public bool Checked
        {
            get
            {
                bool isChecked = false;
                for(int i = 0;i < Widgets.Count;i++)
                {
                    PdfCheckBoxWidget checkboxWidget = Widgets[i] as PdfCheckBoxWidget;
                    isChecked = isChecked || checkboxWidget.Checked;
                }
                return isChecked;
            }
            set
            {
                for(int i = 0;i < Widgets.Count;i++)
                {
                    PdfCheckBoxWidget checkboxWidget = Widgets[i] as PdfCheckBoxWidget;
                    checkboxWidget.Checked = value;
                }
            }
        }
        /// <summary>
        /// Returns the export value of the first checked widget, or an empty string when none is
        /// checked.
        /// </summary>
        protected override object GetFieldValue()
        {
for(int i = 0;i < Widgets.Count;i++)
            {
                PdfCheckBoxWidget checkboxWidget = Widgets[i] as PdfCheckBoxWidget;
                if(checkboxWidget.Checked)
                {
                    return checkboxWidget.ExportValue;
                }
            }
            return "";
        }
        /// <summary>
        /// null unchecks all widgets, and a bool sets all of them. Any other value is matched by
        /// ToString against the widgets' export values: all are cleared first, then only the first
        /// match is checked. With exports A and B, the value B checks the second widget, and an
        /// unknown value leaves all unchecked.
        /// </summary>
        protected override void SetFieldValue(object value)
        {
if(value == null)
            {
                Checked = false;
                return;
            }
            if(value.GetType() == typeof(bool))
            {
                Checked = (bool)value;
                return;
            }
            string checkedStateName = value.ToString();
            Checked = false;
for(int i = 0;i < Widgets.Count;i++)
            {
                PdfCheckBoxWidget checkboxWidget = Widgets[i] as PdfCheckBoxWidget;
                if(checkboxWidget.ExportValue == checkedStateName)
                {
                    checkboxWidget.Checked = true;
                    break;
                }
            }
        }
        /// <summary>
        /// Unlike the base class, stores /DV as a name object, the same kind of object the public
        /// constructor writes to /V.
        /// </summary>
        protected override void SetFieldDefaultValue(object value)
        {
if(value != DefaultValue)
            {
                string fieldDefaultValue = (value != null ? value.ToString() : "");
                FieldDictionary[PdfNames.DV] = new PdfCosName(fieldDefaultValue);
            }
        }
        /// <summary>
        /// ReadOnly is cleared while the value is written and restored before the base call, so the
        /// FDF flags are applied last. A leading slash is dropped, so /Yes becomes Yes, and an
        /// empty value writes nothing.
        /// </summary>
        internal override void ApplyFieldDetail(FDFFieldNode detail)
        {
bool readOnly = ReadOnly;
ReadOnly = false;
if(detail.Value.Length > 0)
            {
                int offset = 0;
                if(detail.Value.StartsWith("/"))
                {
                    offset = 1;
                }
                Value = detail.Value.Substring(offset);
            }
            ReadOnly = readOnly;
            base.ApplyFieldDetail(detail);
        }
        /// <summary>
        /// Uses the same ReadOnly save and restore around the value write; XFDF data changes no
        /// flags here.
        /// </summary>
        internal override void ApplyFieldData(XfdfField manager)
        {
bool readOnly = ReadOnly;
ReadOnly = false;
Value = manager.Value;
ReadOnly = readOnly;
        }
    }
}
