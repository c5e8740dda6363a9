// Stands in for Add-in Express's ribbon and backstage components (AddinExpress.MSO): the controls keep
// their properties in memory; PerformClick and RaisePropertyChanging let the stand-in Outlook runner play
// the ribbon callbacks that Office makes.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace AddinExpress.MSO
{
    [Flags]
    public enum ADXRibbons
    {
        msrOutlookMailRead = 0x100,
        msrOutlookMailCompose = 0x200,
        msrOutlookExplorer = 0x4000000
    }

    public enum ADXRibbonXControlSize
    {
        Large = 1
    }

    public enum ADXRibbonControlPropertyType
    {
        ADXRibbonControlPropertyType_Enabled = 1,
        ADXRibbonControlPropertyType_Visible = 2
    }

    /// <summary>The control a ribbon callback comes from, and the window (Explorer or Inspector) it sits in.</summary>
    public interface IRibbonControl
    {
        /// <summary>
        /// Only Context is on this interface; the Id sits on ADXRibbonControlContext, while the
        /// Office and Add-in Express IRibbonControl also expose Id and Tag.
        /// </summary>
        object Context { get; }
    }

    public class ADXRibbonControlContext : IRibbonControl
    {
        public ADXRibbonControlContext(string id, object context)
        {
            Id = id;
            Context = context;
        }

        public object Context { get; }

        public string Id { get; }
    }

    public class ADXRibbonPropertyChangingEventArgs : EventArgs
    {
        public ADXRibbonPropertyChangingEventArgs(ADXRibbonControlPropertyType propertyType, object value, object context)
        {
            PropertyType = propertyType;
            Value = value;
            Context = context;
        }

        public ADXRibbonControlPropertyType PropertyType { get; }

        public object Value { get; set; }

        public object Context { get; }
    }

    public class ADXRibbonBeforeLoadEventArgs : EventArgs
    {
        public ADXRibbonBeforeLoadEventArgs(string xml)
        {
            Xml = xml;
        }

        public string Xml { get; set; }
    }

    public delegate void ADXRibbonOnAction_EventHandler(object sender, IRibbonControl control, bool pressed);
    public delegate void ADXRibbonPropertyChanging_EventHandler(object sender, ADXRibbonPropertyChangingEventArgs e);
    public delegate void ADXBackstageClick_EventHandler(object sender, IRibbonControl control);
    public delegate void ADXBackstageShowHide_EventHandler(object sender, object context);

    public class ADXRibbonControlCollection : Collection<Component> { }

    /// <summary>What every ribbon component shares: its id, the ribbons it shows on, its child controls.</summary>
    public abstract class ADXRibbonComponent : Component
    {
        protected ADXRibbonComponent()
        {
        }

        protected ADXRibbonComponent(IContainer container)
        {
            container?.Add(this);
        }

        public string Id { get; set; }

        public string IdMso { get; set; }

        public string Caption { get; set; }

        public ADXRibbons Ribbons { get; set; }

        public bool Visible { get; set; } = true;

        public bool Enabled { get; set; } = true;

        public Color ImageTransparentColor { get; set; }

        public ADXRibbonControlCollection Controls { get; } = new ADXRibbonControlCollection();

        public event ADXRibbonPropertyChanging_EventHandler PropertyChanging;

        /// <summary>Office asks for a property value: the handlers may change it; the answer is returned.</summary>
        public object RaisePropertyChanging(ADXRibbonControlPropertyType propertyType, object value, object context)
        {
            var e = new ADXRibbonPropertyChangingEventArgs(propertyType, value, context);
            PropertyChanging?.Invoke(this, e);
            return e.Value;
        }
    }

    public class ADXRibbonTab : ADXRibbonComponent
    {
        public ADXRibbonTab()
        {
        }

        public ADXRibbonTab(IContainer container) : base(container)
        {
        }

        /// <summary>Office asks again for the Visible and Enabled state of the tab's controls, in the active window.</summary>
        public void Invalidate()
        {
            // Only the active window's context is queried here, whereas Office re-queries the
            // callbacks in every window where the ribbon shows, each with its own context.
            var context = ((Microsoft.Office.Interop.Outlook._Application)ADXAddinModule.CurrentInstance?.HostApplication)?.ActiveWindow();
            Refresh(this, context);
        }

        private static void Refresh(ADXRibbonComponent component, object context)
        {
            // Only Visible and Enabled are asked again here, whereas an invalidated control in
            // Office has all its callbacks queried again, its label and image among them.
            foreach (var control in component.Controls.OfType<ADXRibbonComponent>())
            {
                control.Visible = (bool)control.RaisePropertyChanging(ADXRibbonControlPropertyType.ADXRibbonControlPropertyType_Visible, control.Visible, context);
                control.Enabled = (bool)control.RaisePropertyChanging(ADXRibbonControlPropertyType.ADXRibbonControlPropertyType_Enabled, control.Enabled, context);
                Refresh(control, context);
            }
        }
    }

    public class ADXRibbonGroup : ADXRibbonComponent
    {
        public ADXRibbonGroup()
        {
        }

        public ADXRibbonGroup(IContainer container) : base(container)
        {
        }

        public bool AutoScale { get; set; }
    }

    public class ADXRibbonButton : ADXRibbonComponent
    {
        public ADXRibbonButton()
        {
        }

        public ADXRibbonButton(IContainer container) : base(container)
        {
        }

        public int Image { get; set; } = -1;

        public ImageList ImageList { get; set; }

        public Image Glyph { get; set; }

        public string ScreenTip { get; set; }

        public string SuperTip { get; set; }

        public ADXRibbonXControlSize Size { get; set; }

        public event ADXRibbonOnAction_EventHandler OnClick;

        public void PerformClick(object context, bool pressed = false) => OnClick?.Invoke(this, new ADXRibbonControlContext(Id, context), pressed);
    }

    public class ADXRibbonCheckBox : ADXRibbonComponent
    {
        public ADXRibbonCheckBox()
        {
        }

        public ADXRibbonCheckBox(IContainer container) : base(container)
        {
        }

        public bool Pressed { get; set; }

        public event ADXRibbonOnAction_EventHandler OnClick;

        /// <summary>A click flips the box, as Office does, then calls the handlers with the new state.</summary>
        public void PerformClick(object context)
        {
            Pressed = !Pressed;
            OnClick?.Invoke(this, new ADXRibbonControlContext(Id, context), Pressed);
        }
    }

    public class ADXBackstageView : ADXRibbonComponent
    {
        public ADXBackstageView()
        {
        }

        public ADXBackstageView(IContainer container) : base(container)
        {
        }

        public event ADXBackstageShowHide_EventHandler OnShow;

        public event ADXBackstageShowHide_EventHandler OnHide;

        public void RaiseOnShow(object context) => OnShow?.Invoke(this, context);

        public void RaiseOnHide(object context) => OnHide?.Invoke(this, context);
    }

    public class ADXBackstageFastCommandButton : ADXRibbonComponent
    {
        public ADXBackstageFastCommandButton()
        {
        }

        public ADXBackstageFastCommandButton(IContainer container) : base(container)
        {
        }

        public event ADXBackstageClick_EventHandler OnClick;

        public void PerformClick(object context) => OnClick?.Invoke(this, new ADXRibbonControlContext(Id, context));
    }
}
