// Stands in for Telerik WinControls: the forms and controls of the viewer, each a thin subclass or
// wrapper of its Windows Forms counterpart with the few members the viewer adds on top.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Telerik.WinControls.Enumerations;

namespace Telerik.WinControls.UI
{
    public class RadForm : Form, ISupportInitialize
    {
        public RootRadElement RootElement { get; } = new RootRadElement();
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public class RadRibbonForm : RadForm
    {
        public bool AllowAero { get; set; }
    }

    public class RadButton : Button, ISupportInitialize
    {
        public RootRadElement RootElement { get; } = new RootRadElement();
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public class RadTextBox : TextBox, ISupportInitialize
    {
        public RootRadElement RootElement { get; } = new RootRadElement();
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public class RadLabel : Label, ISupportInitialize
    {
        public RootRadElement RootElement { get; } = new RootRadElement();
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public class RadPanel : Panel, ISupportInitialize
    {
        public RootRadElement RootElement { get; } = new RootRadElement();
        /// <summary>
        /// ThemeName is only stored here and no theme is applied, whereas Telerik restyles the
        /// panel with the named theme; the panel looks like a plain Windows Forms panel.
        /// </summary>
        public string ThemeName { get; set; }
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public class RadGroupBox : GroupBox, ISupportInitialize
    {
        public RootRadElement RootElement { get; } = new RootRadElement();
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public class RadRadioButton : RadioButton, ISupportInitialize
    {
        public RootRadElement RootElement { get; } = new RootRadElement();

        public bool IsChecked { get { return Checked; } set { Checked = value; } }

        public ToggleState ToggleState
        {
            get { return Checked ? ToggleState.On : ToggleState.Off; }
            set { Checked = value == ToggleState.On; }
        }

        public CheckState CheckState
        {
            get { return Checked ? CheckState.Checked : CheckState.Unchecked; }
            set { Checked = value != CheckState.Unchecked; }
        }

        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    /// <summary>A list box of RadListDataItems; SelectedValue is the selected item's Value.</summary>
    public class RadListControl : Control, ISupportInitialize
    {
        private readonly ListBox list = new ListBox();
        private bool rebuilding;

        public RadListControl()
        {
            list.Dock = DockStyle.Fill;
            list.IntegralHeight = false;
            list.SelectedIndexChanged += (s, e) => { if (!rebuilding) SelectedValueChanged?.Invoke(this, EventArgs.Empty); };
            list.DoubleClick += (s, e) => OnDoubleClick(e);
            Controls.Add(list);
            Items = new RadListDataItemCollection(ItemsChanged);
        }

        public event EventHandler SelectedValueChanged;

        public RadListDataItemCollection Items { get; }
        public RootRadElement RootElement { get; } = new RootRadElement();
        /// <summary>
        /// DisplayMember is only stored here: the list always shows each item's Text through
        /// ToString, whereas Telerik shows the named member of the bound item.
        /// </summary>
        public string DisplayMember { get; set; }

        public RadListDataItem SelectedItem
        {
            get { return list.SelectedItem as RadListDataItem; }
            set { list.SelectedItem = value; }
        }

        /// <summary>Setting it selects the first item whose Value equals the given value.</summary>
        public object SelectedValue
        {
            get { return SelectedItem?.Value; }
            set
            {
                foreach (RadListDataItem item in Items)
                    if (Equals(item.Value, value)) { SelectedItem = item; return; }
            }
        }

        /// <summary>Refills the list keeping the selection; SelectedValueChanged comes only if the selection is lost.</summary>
        private void ItemsChanged()
        {
            object selected = list.SelectedItem;
            rebuilding = true;
            list.Items.Clear();
            foreach (RadListDataItem item in Items) list.Items.Add(item);
            if (selected != null && Items.Contains((RadListDataItem)selected)) list.SelectedItem = selected;
            rebuilding = false;
            if (list.SelectedItem != selected) SelectedValueChanged?.Invoke(this, EventArgs.Empty);
        }

        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    /// <summary>A panel with a header bar that folds its PanelContainer away and back.</summary>
    public class RadCollapsiblePanel : Panel, ISupportInitialize
    {
        private readonly Button header = new Button();
        private RadDirection expandDirection = RadDirection.Down;
        private bool isExpanded = true;
        private int expandedHeight;

        public RadCollapsiblePanel()
        {
            PanelContainer = new Panel();
            PanelContainer.Dock = DockStyle.Fill;
            header.Dock = DockStyle.Top;
            header.Height = 22;
            header.FlatStyle = FlatStyle.Flat;
            header.TextAlign = ContentAlignment.MiddleLeft;
            header.Click += (s, e) => IsExpanded = !IsExpanded;
            Controls.Add(PanelContainer);
            Controls.Add(header);
            ShowHeaderText();
        }

        public Panel PanelContainer { get; }
        public RootRadElement RootElement { get; } = new RootRadElement();
        /// <summary>
        /// As on RadPanel, ThemeName is only stored and no theme is applied.
        /// </summary>
        public string ThemeName { get; set; }
        public Rectangle OwnerBoundsCache { get; set; }

        /// <summary>Up puts the header at the bottom: the panel opens and folds upwards.</summary>
        public RadDirection ExpandDirection
        {
            get { return expandDirection; }
            set
            {
                expandDirection = value;
                header.Dock = value == RadDirection.Up ? DockStyle.Bottom : DockStyle.Top;
                ShowHeaderText();
            }
        }

        public bool IsExpanded
        {
            get { return isExpanded; }
            set
            {
                if (isExpanded == value) return;
                isExpanded = value;
                if (!value) expandedHeight = Height;
                int height = value ? Math.Max(expandedHeight, header.Height) : header.Height;
                if (expandDirection == RadDirection.Up && Dock == DockStyle.None) Top += Height - height;
                Height = height;
                PanelContainer.Visible = value;
                ShowHeaderText();
            }
        }

        protected override void OnTextChanged(EventArgs e)
        {
            ShowHeaderText();
            base.OnTextChanged(e);
        }

        private void ShowHeaderText()
        {
            bool opensUp = expandDirection == RadDirection.Up;
            header.Text = (isExpanded == opensUp ? "v " : "^ ") + Text;
        }

        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    /// <summary>A status strip showing its label elements; SetSpring lets one take the spare width.</summary>
    public class RadStatusStrip : Control, ISupportInitialize
    {
        private readonly StatusStrip strip = new StatusStrip();

        public RadStatusStrip()
        {
            strip.Dock = DockStyle.Fill;
            Controls.Add(strip);
            Dock = DockStyle.Bottom;
            Height = 26;
            Items = new RadItemCollection(ItemsChanged);
        }

        public RadItemCollection Items { get; }
        public RootRadElement RootElement { get; } = new RootRadElement();

        public bool SizingGrip
        {
            get { return strip.SizingGrip; }
            set { strip.SizingGrip = value; }
        }

        /// <summary>
        /// In this stub only a label element can spring, because only its view is a
        /// ToolStripStatusLabel; for any other element the call does nothing, whereas Telerik lets
        /// any element of the strip take the spare width.
        /// </summary>
        public void SetSpring(RadItem item, bool spring)
        {
            ToolStripStatusLabel label = item.View as ToolStripStatusLabel;
            if (label != null) label.Spring = spring;
        }

        private void ItemsChanged()
        {
            strip.Items.Clear();
            foreach (RadItem item in Items) strip.Items.Add(item.View);
        }

        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    /// <summary>A context menu of RadItems, shown at a point of a control.</summary>
    public class RadContextMenu : Component
    {
        private readonly ContextMenuStrip menu = new ContextMenuStrip();

        public RadContextMenu() { Items = new RadItemCollection(ItemsChanged); }

        public RadContextMenu(IContainer container) : this() { container.Add(this); }

        public RadItemCollection Items { get; }

        public void Show(Control control, int x, int y) { menu.Show(control, new Point(x, y)); }

        private void ItemsChanged()
        {
            menu.Items.Clear();
            foreach (RadItem item in Items) menu.Items.Add(item.View);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) menu.Dispose();
            base.Dispose(disposing);
        }
    }
}
