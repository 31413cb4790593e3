// Stands in for O2S PDFView4NET (Annotations): the annotation object model the viewer builds and reads.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using O2S.Components.PDFView4NET.Graphics;

namespace O2S.Components.PDFView4NET.Annotations
{
    public enum PDFAnnotationType { Text, Square, Line, Circle, Highlight, StrikeOut, Stamp, Ink, FreeText }

    /// <summary>Annotation flags; the values are the PDF /F bits, except NeedsAppearances, which is never written.</summary>
    [Flags]
    public enum PDFAnnotationFlags
    {
        Hidden = 2,
        Print = 4,
        ReadOnly = 64,
        Locked = 128,
        LockedContents = 512,
        NeedsAppearances = 0x10000
    }

    public enum PDFStampAnnotationIcon { Note, Key }

    public enum PDFLineEndingStyle { None, OpenArrow }

    /// <summary>A picture shown in place of the annotation's own drawing.</summary>
    public class PDFImageAppearance
    {
        internal Bitmap Image { get; }

        public PDFImageAppearance(Image image)
        {
            Image = new Bitmap(image);
        }
    }

    public abstract class PDFAnnotation
    {
        private readonly PDFAnnotationType _type;

        internal PDFAnnotation(PDFAnnotationType type)
        {
            _type = type;
            Flags = PDFAnnotationFlags.Print;
            CreationDate = DateTime.Now;
        }

        public PDFAnnotationType Type => _type;
        public string Contents { get; set; }
        public PDFAnnotationFlags Flags { get; set; }
        public DateTime CreationDate { get; set; }
        public PDFRectangle PDFRectangle { get; set; } = new PDFRectangle();

        /// <summary>Index in the page's /Annots array of the file this annotation was read from; -1 when made here.</summary>
        internal int SourceIndex = -1;

        internal bool IsHidden => (Flags & PDFAnnotationFlags.Hidden) != 0;
        internal bool IsFixed => (Flags & (PDFAnnotationFlags.ReadOnly | PDFAnnotationFlags.Locked)) != 0;

        /// <summary>Moves or resizes the annotation to the given rectangle, carrying its points along.</summary>
        internal virtual void MoveTo(double llx, double lly, double width, double height)
        {
            PDFRectangle.LLX = llx; PDFRectangle.LLY = lly; PDFRectangle.Width = width; PDFRectangle.Height = height;
        }

        /// <summary>Maps a point from the old rectangle to the new one (used for line and ink points).</summary>
        internal static PointF MapPoint(PointF p, PDFRectangle from, double llx, double lly, double width, double height)
        {
            double fx = from.Width == 0 ? 0 : (p.X - from.LLX) / from.Width;
            double fy = from.Height == 0 ? 0 : (p.Y - from.LLY) / from.Height;
            return new PointF((float)(llx + fx * width), (float)(lly + fy * height));
        }
    }

    public class PDFMarkupAnnotation : PDFAnnotation
    {
        internal PDFMarkupAnnotation(PDFAnnotationType type) : base(type) { }

        public string Author { get; set; }
        public string Subject { get; set; }
        public PDFRgbColor Color { get; set; } = new PDFRgbColor(255, 0, 0);

        /// <summary>Points of a line (start, end) or of a freehand stroke, in PDF user space.</summary>
        internal List<PointF> Points { get; } = new List<PointF>();

        internal override void MoveTo(double llx, double lly, double width, double height)
        {
            for (int i = 0; i < Points.Count; i++)
                Points[i] = MapPoint(Points[i], PDFRectangle, llx, lly, width, height);
            base.MoveTo(llx, lly, width, height);
        }
    }

    public class PDFRectangleAnnotation : PDFMarkupAnnotation
    {
        public PDFRectangleAnnotation() : base(PDFAnnotationType.Square) { }

        internal PDFRectangleAnnotation(PDFAnnotationType type) : base(type) { }

        public PDFRgbColor InteriorColor { get; set; }

        /// <summary>Opacity in percent (100 = opaque).</summary>
        public float Opacity { get; set; } = 100;
    }

    public class PDFHighlightAnnotation : PDFMarkupAnnotation
    {
        public PDFHighlightAnnotation() : base(PDFAnnotationType.Highlight)
        {
            Color = new PDFRgbColor(255, 255, 0);
        }

        internal PDFHighlightAnnotation(PDFAnnotationType type) : base(type) { }
    }

    public class PDFStampAnnotation : PDFMarkupAnnotation
    {
        public PDFStampAnnotation() : base(PDFAnnotationType.Stamp) { }

        /// <summary>The note tool's annotation: a stamp that reports itself as a text note.</summary>
        internal PDFStampAnnotation(PDFAnnotationType type) : base(type) { }

        public PDFImageAppearance Appearance { get; set; }
        public PDFStampAnnotationIcon Icon { get; set; }
        public string IconName { get; set; }
    }

    /// <summary>A text note read from a file.</summary>
    public class PDFTextAnnotation : PDFStampAnnotation
    {
        public PDFTextAnnotation() : base(PDFAnnotationType.Text) { }
    }

    public class PDFFreeTextAnnotation : PDFMarkupAnnotation
    {
        public PDFFreeTextAnnotation() : base(PDFAnnotationType.FreeText) { }
    }

    public class PDFLineAnnotation : PDFMarkupAnnotation
    {
        public PDFLineAnnotation() : base(PDFAnnotationType.Line) { }

        public PDFLineEndingStyle EndLineStyle { get; set; }
    }

    /// <summary>The annotations of one page; changes redraw the views showing the document.</summary>
    public class PDFAnnotationCollection : Collection<PDFAnnotation>
    {
        private readonly PDFPage _page;

        internal PDFAnnotationCollection(PDFPage page)
        {
            _page = page;
        }

        protected override void InsertItem(int index, PDFAnnotation item) { base.InsertItem(index, item); _page.Changed(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); _page.Changed(); }
        protected override void SetItem(int index, PDFAnnotation item) { base.SetItem(index, item); _page.Changed(); }
        protected override void ClearItems() { base.ClearItems(); _page.Changed(); }
    }
}
