/*
 * Keeps a list of form fields in one of two roles, chosen by whether a page is set: with no page
 * it is the document-level list tied to a PdfForm, otherwise it is a page's list. Adding a field
 * to a page list puts its widgets on the page, merges it into any same-named field already on the
 * page or in the document, and registers new fields with the document list through QuoteOptions.
 * Removal works in reverse: a page removal drops that page's widgets and, once a field has none
 * left, removes it from the document list; a document removal strips every widget from its page
 * and drops the field from the form. ExitDrive, CleanWindow and ListAspect change the list without
 * these steps.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Core.IO;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Fonts;
using Mivoza.Pdf.Core;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Annotations;

namespace Mivoza.Pdf.Forms
{
    public class PdfFieldCollection : Collection<PdfField>
    {
        /// <summary>
        /// form is set for the document-level list; page, set through DisconnectEditor, marks a
        /// page-level list.
        /// </summary>
        private PdfForm form;

        private bool isBuilding;
        private PdfPage page;


        internal PdfFieldCollection(PdfForm form)
        {
            this.form = form;

            // The constructor only makes sure the form root has a /Fields array; it does not read
            // the entries already there.
            if (form != null)
            {
                PdfCosArray fields = form.Root[PdfNames.Fields] as PdfCosArray;

                if (fields == null)
                {
                    fields = new PdfCosArray();
                    form.Root[PdfNames.Fields] = fields;
                }
            }
        }

        internal bool BuildNode
        {
            get
            {
                return isBuilding;
            }
            set
            {
                isBuilding = value;
            }
        }

        internal PdfPage DisconnectEditor
        {
            get
            {
                return page;
            }
            set
            {
                page = value;
            }
        }

        /// <summary>
        /// The document-level list gains fields only here, because its InsertItem throws while page
        /// is null. The field is registered with the form first and appended only when no field of
        /// that name is listed yet.
        /// </summary>
        internal void QuoteOptions(PdfField field)
        {
            if (page != null)
            {
                throw new InvalidOperationException("This method can be called only for document Fields.");
            }

            field.Form = this.form;

            this.form.AddFieldToForm(field, field.Name);

            if (this[field.Name] == null)
            {
                base.InsertItem(Count, field);
            }
        }
        /// <summary>
        /// Every Add or Insert call ends here, so only a page list accepts fields this way.
        /// </summary>
        protected override void InsertItem(int index, PdfField newItem)
        {
            if (page == null)
            {
                throw new ArgumentException("A form field can be added only to the Fields collection of a PdfPage.");
            }

            for (int i = 0; i < newItem.Widgets.Count; i++)
            {
                // A widget with rotation 0 takes the page's rotation; any other value is kept.
                if (newItem.Widgets[i].Rotation == 0)
                {
                    newItem.Widgets[i].Rotation = page.Rotation;
                }

                page.Annotations.Add(newItem.Widgets[i]);
            }

            bool merged = false;

            // When the page already has a field of this name, the new field's widgets move to it.
            // Each widget's Field is cleared first, because the widget collection rejects a widget
            // that still names an owner.
            if (this[newItem.Name] != null)
            {
                newItem.PrintMethod();
                this[newItem.Name].PrintMethod();

                for (int i = 0; i < newItem.Widgets.Count; i++)
                {
                    newItem.Widgets[i].Field = null;
                    this[newItem.Name].Widgets.Add(newItem.Widgets[i]);
                }

                merged = true;
            }

            // With no same-named field on the page, the document list is checked: a field found
            // there takes the widgets and stands in for newItem; otherwise newItem is registered
            // in the document through QuoteOptions.
            if (page.Document != null && !merged)
            {
                PdfField documentField = page.Document.Form.Fields[newItem.Name];

                if (documentField != null)
                {
                    newItem.PrintMethod();
                    documentField.PrintMethod();

                    for (int i = 0; i < newItem.Widgets.Count; i++)
                    {
                        newItem.Widgets[i].Field = null;
                        documentField.Widgets.Add(newItem.Widgets[i]);
                    }

                    newItem = documentField;
                }
                else
                {
                    page.Document.Form.Fields.QuoteOptions(newItem);
                }
            }

            // A field merged on the page is never inserted; when the document field replaced
            // newItem, IndexOf keeps it from being listed twice.
            if (!merged && IndexOf(newItem) == -1)
            {
                base.InsertItem(index, newItem);
            }
        }

        protected override void RemoveItem(int index)
        {
            PdfField field = this[index];

            if (page != null)
            {
                // Counting down keeps the indexes valid while widgets are removed, and only
                // widgets on this page go.
                for (int i = field.Widgets.Count - 1; i >= 0; i--)
                {
                    if (field.Widgets[i].Page == page)
                    {
                        field.Widgets.Remove(field.Widgets[i]);
                    }
                }

                // A field with no widgets left also leaves the document list.
                if (field.Widgets.Count == 0 && page.Document != null)
                {
                    page.Document.Form.Fields.Remove(field);
                }
            }
            else
            {
                // In the document list every widget leaves its page's annotations before the form
                // drops the field.
                for (int i = field.Widgets.Count - 1; i >= 0; i--)
                {
                    field.Widgets[i].Page.Annotations.Remove(field.Widgets[i]);
                }

                form.RemoveFieldFromForm(field);
            }

            base.RemoveItem(index);
        }

        protected override void ClearItems()
        {
            int count = Count;

            // A page list removes fields one at a time through RemoveAt, so each gets RemoveItem's
            // handling. The document list instead clears every page's list, and each page removal
            // takes a field with no widgets left out of this list.
            if (page != null)
            {
                for (int i = count - 1; i >= 0; i--)
                {
                    RemoveAt(i);
                }
            }
            else
            {
                for (int i = 0; i < form.Owner.Pages.Count; i++)
                {
                    if (form.Owner.Pages[i].Fields != null)
                    {
                        form.Owner.Pages[i].Fields.Clear();
                    }
                }
            }

            base.ClearItems();
        }

        /// <summary>
        /// ExitDrive, CleanWindow and ListAspect call the base methods directly, so no widgets,
        /// pages or form entries are touched; the last two skip a field that is already listed.
        /// </summary>
        internal void ExitDrive(PdfField field)
        {
            int index = IndexOf(field);

            if (index != -1)
            {
                base.RemoveItem(index);
            }
        }

        internal void CleanWindow(PdfField field)
        {
            int index = IndexOf(field);

            if (index == -1)
            {
                base.InsertItem(Count, field);
            }
        }

        internal void ListAspect(int index, PdfField field)
        {
            if (IndexOf(field) == -1)
            {
                base.InsertItem(index, field);
            }
        }

        /// <summary>
        /// Finds the widget whose dictionary equals the given one, searching every field in order;
        /// returns null when none matches.
        /// </summary>
        internal PdfFieldWidget OrderContext(PdfCosDictionary dictionary)
        {
            for (int i = 0; i < Count; i++)
            {
                PdfFieldWidgetCollection widgets = this[i].Widgets;

                for (int j = 0; j < widgets.Count; j++)
                {
                    if (widgets[j].CosDict == dictionary)
                    {
                        return widgets[j];
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Linear search by Name in which the first match wins and null means none; InsertItem and
        /// QuoteOptions use it to detect duplicates.
        /// </summary>
        public PdfField this[string name]
        {
            get
            {
                for (int i = 0; i < Count; i++)
                {
                    if (this[i].Name == name)
                    {
                        return this[i];
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// A name that is not listed is ignored; otherwise the field goes through Remove and so
        /// through RemoveItem.
        /// </summary>
        public void Remove(string name)
        {
            PdfField field = this[name];

            if (field != null)
            {
                Remove(field);
            }
        }
    }
}
