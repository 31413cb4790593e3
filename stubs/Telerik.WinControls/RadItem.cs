// Stands in for Telerik WinControls: RadItem, the base of every ribbon, menu, status-strip and
// context-menu element. An element is no Control: it keeps its own state and shows it through a
// Windows Forms ToolStripItem that the strip, menu or ribbon group holding it displays.
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows.Forms;

namespace Telerik.WinControls
{
    public class RadItem
    {
        private ToolStripItem view;
        internal string text = "";
        private bool enabled = true;
        private ElementVisibility visibility = ElementVisibility.Visible;
        private Font font;
        private Image image;
        private bool autoSize = true;
        private Rectangle bounds;
        private Size minSize;
        private ContentAlignment imageAlignment = ContentAlignment.MiddleCenter;
        private TextImageRelation textImageRelation = TextImageRelation.ImageAboveText;

        public event EventHandler Click;

        public string Name { get; set; }
        public object Tag { get; set; }
        public bool TextWrap { get; set; }
        public RadFitToSizeMode FitToSizeMode { get; set; }
        public SizeF PositionOffset { get; set; }

        public string Text { get { return text; } set { text = value ?? ""; Refresh(); } }
        public bool Enabled { get { return enabled; } set { enabled = value; Refresh(); } }
        public ElementVisibility Visibility { get { return visibility; } set { visibility = value; Refresh(); } }
        public Font Font { get { return font; } set { font = value; Refresh(); } }
        public Image Image { get { return image; } set { image = value; Refresh(); } }
        public bool AutoSize { get { return autoSize; } set { autoSize = value; Refresh(); } }
        public Rectangle Bounds { get { return bounds; } set { bounds = value; Refresh(); } }
        public Size MinSize { get { return minSize; } set { minSize = value; Refresh(); } }
        public ContentAlignment ImageAlignment { get { return imageAlignment; } set { imageAlignment = value; Refresh(); } }
        public TextImageRelation TextImageRelation { get { return textImageRelation; } set { textImageRelation = value; Refresh(); } }

        /// <summary>Raises Click as a click on the element does, whether or not it is shown.</summary>
        public void PerformClick() { OnClick(EventArgs.Empty); }

        internal virtual void OnClick(EventArgs e) { Click?.Invoke(this, e); }

        /// <summary>The Windows Forms item that shows this element, made on first use.</summary>
        internal ToolStripItem View
        {
            get
            {
                if (view == null)
                {
                    view = CreateView();
                    view.Click += (s, e) => OnClick(e);
                    Refresh();
                }
                return view;
            }
        }

        internal virtual ToolStripItem CreateView() { return new ToolStripButton(); }

        /// <summary>Copies the element's state onto its view; Hidden keeps the place, Collapsed gives it up.</summary>
        internal virtual void Refresh()
        {
            if (view == null) return;
            bool hidden = visibility == ElementVisibility.Hidden;
            bool host = view is ToolStripControlHost || view is ToolStripSeparator;
            view.Available = host ? visibility == ElementVisibility.Visible : visibility != ElementVisibility.Collapsed;
            view.Enabled = enabled && !hidden;
            if (!host) view.DisplayStyle = hidden ? ToolStripItemDisplayStyle.None : ToolStripItemDisplayStyle.ImageAndText;
            if (font != null) view.Font = font;
            string shown = view is ToolStripButton && !autoSize ? Wrap(text, view.Font, bounds.Width - 4) : text;
            if (!(view is ToolStripComboBox) && view.Text != shown) view.Text = shown;
            if (!host) view.Image = image;
            if (view is ToolStripButton)
            {
                view.ImageAlign = imageAlignment;
                view.TextImageRelation = textImageRelation;
            }
            if (!autoSize && bounds.Width > 0)
            {
                Size size = new Size(Math.Max(bounds.Width, minSize.Width), Math.Max(bounds.Height, minSize.Height));
                if (view is ToolStripButton)
                    foreach (string word in text.Split(' '))
                        size.Width = Math.Max(size.Width, TextRenderer.MeasureText(word, view.Font).Width + 6);
                ToolStripControlHost hosted = view as ToolStripControlHost;
                if (hosted != null) hosted.Control.Size = size;
                view.AutoSize = false;
                view.Size = size;
            }
        }

        /// <summary>Breaks the text into lines at spaces so that each line fits the button's width (which its longest word may widen).</summary>
        private static string Wrap(string value, Font font, int width)
        {
            if (width <= 0 || TextRenderer.MeasureText(value, font).Width <= width) return value;
            string result = "", line = "";
            foreach (string word in value.Split(' '))
            {
                string longer = line.Length == 0 ? word : line + " " + word;
                if (line.Length > 0 && TextRenderer.MeasureText(longer, font).Width > width)
                {
                    result += line + "\n";
                    line = word;
                }
                else line = longer;
            }
            return result + line;
        }
    }

    /// <summary>The elements of a strip, menu, ribbon tab or group; the owner redraws on every change.</summary>
    public class RadItemCollection : Collection<RadItem>
    {
        private readonly Action changed;

        internal RadItemCollection(Action changed) { this.changed = changed; }

        public void AddRange(params RadItem[] items)
        {
            foreach (RadItem item in items) Items.Add(item);
            changed();
        }

        protected override void InsertItem(int index, RadItem item) { base.InsertItem(index, item); changed(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); changed(); }
        protected override void SetItem(int index, RadItem item) { base.SetItem(index, item); changed(); }
        protected override void ClearItems() { base.ClearItems(); changed(); }
    }

    /// <summary>The element tree's root on every control and form; its members only keep what the designer sets.</summary>
    public class RootRadElement
    {
        public string AccessibleDescription { get; set; }
        public string AccessibleName { get; set; }
        public ContentAlignment Alignment { get; set; }
        public float AngleTransform { get; set; }
        public bool FlipText { get; set; }
        public Padding Margin { get; set; }
        public string Text { get; set; }
        public Orientation TextOrientation { get; set; }
        public RadAutoSizeMode AutoSizeMode { get; set; }
        public bool ApplyShapeToControl { get; set; }
    }
}
