// Stands in for Telerik WinControls: the ribbon. RadRibbonBar is a control with a start button
// whose drop-down holds StartMenuItems, the title text and a TabControl; each RibbonTab is a tab
// page that lines up its RadRibbonBarGroups, and each group is a GroupBox with a ToolStrip that
// shows the group's elements.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Telerik.WinControls.UI
{
    public class RadRibbonBar : Control, ISupportInitialize
    {
        private readonly ToolStrip top = new ToolStrip();
        private readonly ToolStripDropDownButton startButton = new ToolStripDropDownButton();
        private readonly ToolStripLabel title = new ToolStripLabel();
        private readonly TabControl tabs = new TabControl();

        public RadRibbonBar()
        {
            top.GripStyle = ToolStripGripStyle.Hidden;
            top.Dock = DockStyle.Top;
            top.Items.Add(startButton);
            top.Items.Add(title);
            tabs.Dock = DockStyle.Fill;
            Controls.Add(tabs);
            Controls.Add(top);
            Dock = DockStyle.Top;
            Height = 160;
            CommandTabs = new RadItemCollection(RefreshTabs);
            StartMenuItems = new RadItemCollection(RefreshStartMenu);
        }

        public RadItemCollection CommandTabs { get; }
        public RadItemCollection StartMenuItems { get; }
        public RootRadElement RootElement { get; } = new RootRadElement();
        /// <summary>
        /// OptionsButton and ExitButton are never added to any view in this stub, so they never
        /// appear. In Telerik they are shown at the bottom of the application (start) menu.
        /// </summary>
        public RadButtonElement OptionsButton { get; } = new RadButtonElement();
        public RadButtonElement ExitButton { get; } = new RadButtonElement();
        public RadRibbonBarElement RibbonBarElement { get; } = new RadRibbonBarElement();
        /// <summary>
        /// StartMenuWidth is stored but never read here, so the start button's drop-down keeps its
        /// own width. In Telerik this property sets the width of the application menu.
        /// </summary>
        public int StartMenuWidth { get; set; }

        public Image StartButtonImage
        {
            get { return startButton.Image; }
            set { startButton.Image = value; }
        }

        protected override void OnTextChanged(EventArgs e)
        {
            title.Text = Text;
            // the ribbon's text is the caption of the form that holds it
            Form form = FindForm();
            if (form != null) form.Text = Text;
            base.OnTextChanged(e);
        }

        /// <summary>Shows the pages of the tabs whose Visibility is Visible, keeping the selected one.</summary>
        internal void RefreshTabs()
        {
            TabPage selected = tabs.SelectedTab;
            tabs.TabPages.Clear();
            foreach (RadItem item in CommandTabs)
            {
                RibbonTab tab = item as RibbonTab;
                if (tab == null) continue;
                tab.Owner = this;
                if (tab.Visibility == ElementVisibility.Visible) tabs.TabPages.Add(tab.Page);
            }
            if (selected != null && tabs.TabPages.Contains(selected)) tabs.SelectedTab = selected;
        }

        internal void Select(RibbonTab tab)
        {
            if (tabs.TabPages.Contains(tab.Page)) tabs.SelectedTab = tab.Page;
        }

        internal bool IsSelected(RibbonTab tab) { return tabs.SelectedTab == tab.Page; }

        private void RefreshStartMenu()
        {
            startButton.DropDownItems.Clear();
            foreach (RadItem item in StartMenuItems) startButton.DropDownItems.Add(item.View);
        }

        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public class RadRibbonBarElement
    {
        /// <summary>
        /// Stored but never read in this stub, so it has no effect on the start menu. In Telerik it
        /// sets the width of the application menu's right column.
        /// </summary>
        public int ApplicationMenuRightColumnWidth { get; set; }
    }

    public class RibbonTab : RadItem
    {
        private readonly FlowLayoutPanel flow = new FlowLayoutPanel();
        private bool shown = true;

        public RibbonTab()
        {
            Page = new TabPage();
            flow.Dock = DockStyle.Fill;
            flow.WrapContents = false;
            flow.AutoScroll = true;
            Page.Controls.Add(flow);
            Items = new RadItemCollection(ItemsChanged);
        }

        internal RadRibbonBar Owner { get; set; }
        internal TabPage Page { get; }

        public RadItemCollection Items { get; }
        public string Description { get; set; }

        /// <summary>Whether the ribbon shows this tab; setting it to True brings the tab to the front.</summary>
        public bool IsSelected
        {
            get { return Owner != null && Owner.IsSelected(this); }
            set { if (value && Owner != null) Owner.Select(this); }
        }

        private void ItemsChanged()
        {
            flow.Controls.Clear();
            foreach (RadItem item in Items)
            {
                RadRibbonBarGroup group = item as RadRibbonBarGroup;
                if (group != null) flow.Controls.Add(group.Box);
            }
        }

        internal override void Refresh()
        {
            if (Page == null) return;
            Page.Text = Text;
            Page.Enabled = Enabled;
            bool nowShown = Visibility == ElementVisibility.Visible;
            if (nowShown != shown)
            {
                shown = nowShown;
                if (Owner != null) Owner.RefreshTabs();
            }
        }
    }

    public class RadRibbonBarGroup : RadItem
    {
        private readonly ToolStrip strip = new ToolStrip();
        private Orientation orientation = Orientation.Horizontal;

        public RadRibbonBarGroup()
        {
            Box = new GroupBox();
            Box.Margin = new Padding(2, 0, 2, 0);
            strip.GripStyle = ToolStripGripStyle.Hidden;
            strip.Dock = DockStyle.None;
            strip.AutoSize = false;
            strip.CanOverflow = false;
            strip.ImageScalingSize = new Size(32, 32);
            strip.Location = new Point(4, 16);
            strip.Layout += (s, e) => Fit();
            Box.Controls.Add(strip);
            Items = new RadItemCollection(ItemsChanged);
        }

        internal GroupBox Box { get; }

        public RadItemCollection Items { get; }
        /// <summary>
        /// Stored but never read here, because Fit always sizes the group to its visible elements.
        /// In Telerik this mode decides how the element sizes itself.
        /// </summary>
        public RadAutoSizeMode AutoSizeMode { get; set; }

        public Orientation Orientation
        {
            get { return orientation; }
            set { orientation = value; Refresh(); }
        }

        private void ItemsChanged()
        {
            strip.Items.Clear();
            foreach (RadItem item in Items) strip.Items.Add(item.View);
            Fit();
        }

        /// <summary>Sizes the strip and the box to the elements shown, in a row or, for Vertical, in a column.</summary>
        private void Fit()
        {
            bool vertical = orientation == Orientation.Vertical;
            int width = 0, height = 0;
            foreach (ToolStripItem item in strip.Items)
            {
                if (!item.Available) continue;
                Size size = (item.AutoSize ? item.GetPreferredSize(Size.Empty) : item.Size) + item.Margin.Size;
                width = vertical ? Math.Max(width, size.Width) : width + size.Width;
                height = vertical ? height + size.Height : Math.Max(height, size.Height);
            }
            Size stripSize = new Size(width + strip.Padding.Horizontal + 4, height + strip.Padding.Vertical + 4);
            if (strip.Size != stripSize) strip.Size = stripSize;
            Box.Size = new Size(Math.Max(stripSize.Width + 8, 60), stripSize.Height + 20);
        }

        /// <summary>Hidden keeps the group's place empty; Collapsed removes it.</summary>
        internal override void Refresh()
        {
            if (Box == null) return;
            bool hidden = Visibility == ElementVisibility.Hidden;
            Box.Text = hidden ? "" : Text;
            Box.Enabled = Enabled;
            Box.Visible = Visibility != ElementVisibility.Collapsed;
            strip.Visible = !hidden;
            strip.LayoutStyle = orientation == Orientation.Vertical
                ? ToolStripLayoutStyle.VerticalStackWithOverflow : ToolStripLayoutStyle.HorizontalStackWithOverflow;
            Fit();
        }
    }
}
