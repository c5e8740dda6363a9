/*
 * Holds the widgets of one field and keeps each widget's ownership and the field's /Kids array in
 * step with the list. InsertItem refuses a widget that already has a Field, or one whose widget
 * type does not match the field type. It then links the widget's dictionary under /Kids with a
 * /Parent back to the field before setting Field. RemoveItem undoes those links and takes the
 * widget off its page, and SetItem and ClearItems both go through these two methods.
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

namespace Mivoza.Pdf.Forms
{
    public class PdfFieldWidgetCollection : System.Collections.ObjectModel.Collection<PdfFieldWidget>
    {
        /// <summary>
        /// field is the owner written into each added widget's Field, and its dictionary holds the
        /// /Kids array.
        /// </summary>
        private PdfField field;

        internal PdfFieldWidgetCollection(PdfField field)
        {
            this.field = field;
        }

        protected override void InsertItem(int index, PdfFieldWidget newItem)
        {
            // A widget must be detached before it can join a field, which is why
            // PdfFieldCollection sets Field to null before moving widgets.
            if (newItem.Field != null)
            {
                if (newItem.Field == field)
                {
                    throw new ArgumentException("The field widget cannot be added twice to the same field");
                }
                else
                {
                    throw new ArgumentException("The field widget already belongs to another field. First remove the widget from the first field and then add it to this field.");
                }
            }

            // Each typed widget may join only a field of the matching type; a plain PdfFieldWidget
            // passes all five checks.
            if (field.Type != PdfFieldType.Signature && newItem is PdfSignatureWidget)
            {
                throw new ArgumentException("A PdfSignatureWidget can be added only to a PdfSignatureField.");
            }

            if (field.Type != PdfFieldType.TextBox && newItem is PdfTextBoxWidget)
            {
                throw new ArgumentException("A PdfTextBoxWidget can be added only to a PdfTextBoxField.");
            }

            if (field.Type != PdfFieldType.PushButton && newItem is PdfPushButtonWidget)
            {
                throw new ArgumentException("A PdfPushButtonWidget can be added only to a PdfPushButtonField.");
            }

            if (field.Type != PdfFieldType.ComboBox && newItem is PdfComboBoxWidget)
            {
                throw new ArgumentException("A PdfDropDownListWidget can be added only to a PdfDropDownListField.");
            }

            if (field.Type != PdfFieldType.CheckBox && newItem is PdfCheckBoxWidget)
            {
                throw new ArgumentException("A PdfCheckBoxWidget can be added only to a PdfCheckBoxField.");
            }


            // Radio widgets are linked into /Kids here when the field already has that array;
            // otherwise the general step below does it.
            if (newItem is PdfRadioButtonWidget)
            {
                if (field.Type != PdfFieldType.RadioButton)
                {
                    throw new ArgumentException("A PdfRadioButtonItem can be added only to a PdfRadioButtonListField.");
                }

                PdfCosArray radioKids = field.FieldDictionary[PdfNames.Kids] as PdfCosArray;

                if (radioKids != null && radioKids.IndexOf(newItem.CosDict) == -1)
                {
                    radioKids.Add(newItem.CosDict);
                    newItem.CosDict[PdfNames.Parent] = field.FieldDictionary;
                }
            }

            // A widget already in the list is ignored.
            if (IndexOf(newItem) == -1)
            {
                // A widget that shares the field's own dictionary is not added to /Kids, since
                // that would list the field under itself.
                if (newItem.CosDict != field.FieldDictionary)
                {
                    field.PrintMethod();

                    PdfCosArray kids = field.FieldDictionary[PdfNames.Kids] as PdfCosArray;

                    if (kids.IndexOf(newItem.CosDict) == -1)
                    {
                        kids.Add(newItem.CosDict);

                        newItem.CosDict[PdfNames.Parent] = field.FieldDictionary;
                    }
                }

                base.InsertItem(index, newItem);
                // Field is set only after the base insert, so the ownership check above sees null
                // for a widget being added.
                newItem.Field = field;

                var appearance = newItem.NormalAppearance;

            }
        }

        protected override void SetItem(int index, PdfFieldWidget newItem)
        {
            // The new widget goes in with InsertItem's type and ownership checks and its Kids
            // entry, then the old one, now one place on, leaves as RemoveItem takes it out.
            InsertItem(index, newItem);
            RemoveItem(index + 1);
        }

        protected override void RemoveItem(int index)
        {
            PdfFieldWidget item = Items[index];
            item.Field.PrintMethod();
            item.Field = null;

            PdfCosArray kids = field.FieldDictionary[PdfNames.Kids] as PdfCosArray;
            kids.Remove(item.CosDict);

            // The /Parent link is cleared after the /Kids entry goes, so the dictionary no longer
            // points at the field.
            item.CosDict[PdfNames.Parent] = null;

            // A widget without a page has no annotation to remove.
            if (item.Page != null)
            {
                item.Page.Annotations.Remove(item);
            }

            base.RemoveItem(index);
        }

        protected override void ClearItems()
        {
            // Each widget is removed as RemoveItem does it, so it leaves Kids and its page and can
            // join another field.
            for (int i = Count - 1; i >= 0; i--)
            {
                RemoveItem(i);
            }

            base.ClearItems();
        }
    }
}
