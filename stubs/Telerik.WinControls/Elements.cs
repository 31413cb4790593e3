// Stands in for Telerik WinControls: the elements the viewer places in its ribbon, menus and status
// strip (buttons, toggle buttons, text boxes, labels, drop-down lists, menu items), each shown
// through a Windows Forms ToolStripItem.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Telerik.WinControls.Enumerations;
using Telerik.WinControls.UI.Data;

namespace Telerik.WinControls.UI
{
    public class RadButtonElement : RadItem
    {
    }

    /// <summary>A button that flips between On and Off on each click.</summary>
    public class RadToggleButtonElement : RadItem
    {
        private ToggleState toggleState = ToggleState.Off;

        /// <summary>Raised only when ToggleState really changes, by a click or by code.</summary>
        public event EventHandler<StateChangedEventArgs> ToggleStateChanged;

        public bool ReadOnly { get; set; }
        /// <summary>
        /// ClickMode is only stored here: the element toggles on the ToolStrip item's click
        /// whatever the mode, whereas Telerik acts on mouse down for Press and on hover for Hover.
        /// </summary>
        public ClickMode ClickMode { get; set; }

        public ToggleState ToggleState
        {
            get { return toggleState; }
            set
            {
                if (toggleState == value) return;
                toggleState = value;
                Refresh();
                ToggleStateChanged?.Invoke(this, new StateChangedEventArgs(value));
            }
        }

        internal override void OnClick(EventArgs e)
        {
            if (!ReadOnly) ToggleState = toggleState == ToggleState.On ? ToggleState.Off : ToggleState.On;
            base.OnClick(e);
        }

        internal override void Refresh()
        {
            base.Refresh();
            ToolStripButton button = View as ToolStripButton;
            if (button != null)
                button.CheckState = toggleState == ToggleState.On ? CheckState.Checked
                    : toggleState == ToggleState.Off ? CheckState.Unchecked : CheckState.Indeterminate;
        }
    }

    public class RadTextBoxElement : RadItem
    {
        private HorizontalAlignment textAlign;

        public event KeyPressEventHandler KeyPress;
        public event KeyEventHandler KeyDown;
        public event MouseEventHandler MouseDown;

        public HorizontalAlignment TextAlign { get { return textAlign; } set { textAlign = value; Refresh(); } }

        internal override ToolStripItem CreateView()
        {
            ToolStripTextBox box = new SizedTextBox();
            box.TextBox.KeyPress += (s, e) => KeyPress?.Invoke(this, e);
            box.TextBox.KeyDown += (s, e) => KeyDown?.Invoke(this, e);
            box.TextBox.MouseDown += (s, e) => MouseDown?.Invoke(this, e);
            box.TextBox.TextChanged += (s, e) => text = box.TextBox.Text;
            return box;
        }

        /// <summary>Keeps the width given by Bounds and MinSize in the strip's layout too.</summary>
        private class SizedTextBox : ToolStripTextBox
        {
            public override Size GetPreferredSize(Size constrainingSize)
            {
                return AutoSize ? base.GetPreferredSize(constrainingSize) : Size;
            }
        }

        internal override void Refresh()
        {
            base.Refresh();
            ToolStripTextBox box = View as ToolStripTextBox;
            if (box != null) box.TextBoxTextAlign = textAlign;
        }
    }

    public class RadLabelElement : RadItem
    {
        internal override ToolStripItem CreateView() { return new ToolStripStatusLabel(); }
    }

    /// <summary>One entry of a list: the text shown and the value it stands for.</summary>
    public class RadListDataItem
    {
        public RadListDataItem() { }
        public RadListDataItem(string text) { Text = text; }
        public string Text { get; set; }
        public object Value { get; set; }
        public override string ToString() { return Text; }
    }

    public class RadListDataItemCollection : Collection<RadListDataItem>
    {
        private readonly Action changed;

        internal RadListDataItemCollection(Action changed) { this.changed = changed; }

        public RadListDataItem Add(string text)
        {
            RadListDataItem item = new RadListDataItem(text);
            Add(item);
            return item;
        }

        protected override void InsertItem(int index, RadListDataItem item) { base.InsertItem(index, item); changed(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); changed(); }
        protected override void SetItem(int index, RadListDataItem item) { base.SetItem(index, item); changed(); }
        protected override void ClearItems() { base.ClearItems(); changed(); }
    }

    /// <summary>A drop-down list of texts; selecting another entry, by the user or by code, raises SelectedIndexChanged.</summary>
    public class RadDropDownListElement : RadItem, ISupportInitialize
    {
        private int selectedIndex = -1;
        private bool syncing;

        public RadDropDownListElement() { Items = new RadListDataItemCollection(ItemsChanged); }

        public event EventHandler<PositionChangedEventArgs> SelectedIndexChanged;

        public RadListDataItemCollection Items { get; }

        public int SelectedIndex
        {
            get { return selectedIndex; }
            set
            {
                if (value < -1 || value >= Items.Count) throw new ArgumentOutOfRangeException(nameof(value));
                if (value == selectedIndex) return;
                selectedIndex = value;
                ShowSelection();
                SelectedIndexChanged?.Invoke(this, new PositionChangedEventArgs(value));
            }
        }

        public RadListDataItem SelectedItem
        {
            get { return selectedIndex >= 0 ? Items[selectedIndex] : null; }
            set { SelectedIndex = Items.IndexOf(value); }
        }

        /// <summary>The index of the first entry whose text starts with the given text, ignoring case; -1 if none.</summary>
        public int FindString(string s)
        {
            if (s == null) return -1;
            for (int i = 0; i < Items.Count; i++)
                if ((Items[i].Text ?? "").StartsWith(s, StringComparison.CurrentCultureIgnoreCase)) return i;
            return -1;
        }

        // Kept only for the designer.
        public int ArrowButtonMinWidth { get; set; }
        public object AutoCompleteAppend { get; set; }
        public object AutoCompleteDataSource { get; set; }
        public object AutoCompleteSuggest { get; set; }
        public RadAutoSizeMode AutoSizeMode { get; set; }
        public string DataMember { get; set; }
        /// <summary>
        /// DataSource is only stored and fills no Items here, whereas Telerik binds the list to it;
        /// entries show up only when they are added to Items.
        /// </summary>
        public object DataSource { get; set; }
        public object DefaultValue { get; set; }
        public string DisplayMember { get; set; }
        public RadEasingType DropDownAnimationEasing { get; set; }
        public bool DropDownAnimationEnabled { get; set; }
        public RadDropDownStyle DropDownStyle { get; set; }
        public string EditableElementText { get; set; }
        public object EditorElement { get; set; }
        public object EditorManager { get; set; }
        public object Filter { get; set; }
        public string FilterExpression { get; set; }
        public bool Focusable { get; set; }
        public string FormatString { get; set; }
        public bool FormattingEnabled { get; set; }
        public int ItemHeight { get; set; }
        public int MaxDropDownItems { get; set; }
        public int MaxLength { get; set; }
        public object MaxValue { get; set; }
        public object MinValue { get; set; }
        public object NullValue { get; set; }
        public int OwnerOffset { get; set; }
        public bool ShowImageInEditorArea { get; set; }
        public SortStyle SortStyle { get; set; }
        public bool StretchVertically { get; set; }
        public object Value { get; set; }
        public object ValueMember { get; set; }

        internal override ToolStripItem CreateView()
        {
            ToolStripComboBox combo = new ToolStripComboBox();
            // DropDownStyle is ignored here: the combo box is always a list the user cannot type
            // in, whereas Telerik's DropDown style lets the user edit the text.
            combo.DropDownStyle = ComboBoxStyle.DropDownList;
            combo.SelectedIndexChanged += (s, e) => { if (!syncing) SelectedIndex = combo.SelectedIndex; };
            return combo;
        }

        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }

        private void ItemsChanged()
        {
            if (selectedIndex >= Items.Count) selectedIndex = -1;
            ToolStripComboBox combo = View as ToolStripComboBox;
            syncing = true;
            combo.Items.Clear();
            foreach (RadListDataItem item in Items) combo.Items.Add(item);
            syncing = false;
            ShowSelection();
        }

        private void ShowSelection()
        {
            ToolStripComboBox combo = View as ToolStripComboBox;
            syncing = true;
            combo.SelectedIndex = selectedIndex;
            syncing = false;
        }
    }

    public class RadMenuItem : RadItem
    {
        public RadMenuItem() { Items = new RadItemCollection(ItemsChanged); }

        public RadMenuItem(string text, object tag) : this() { Text = text; Tag = tag; }

        /// <summary>The items of its submenu.</summary>
        public RadItemCollection Items { get; }

        internal override ToolStripItem CreateView() { return new ToolStripMenuItem(); }

        private void ItemsChanged()
        {
            ToolStripMenuItem menu = (ToolStripMenuItem)View;
            menu.DropDownItems.Clear();
            foreach (RadItem item in Items) menu.DropDownItems.Add(item.View);
        }
    }

    public class RadMenuSeparatorItem : RadItem
    {
        internal override ToolStripItem CreateView() { return new ToolStripSeparator(); }
    }
}
