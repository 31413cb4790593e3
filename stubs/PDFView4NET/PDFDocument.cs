// Stands in for O2S PDFView4NET (PDFDocument, PDFPage): the document model; PDFsharp loads and saves it, PdfPig reads its text.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using O2S.Components.PDFView4NET.Annotations;
using O2S.Components.PDFView4NET.Printing;
using O2S.Components.PDFView4NET.Text;

namespace O2S.Components.PDFView4NET
{
    public enum PDFPageRotation { Rotate0 = 0, Rotate90 = 90, Rotate180 = 180, Rotate270 = 270 }

    public enum PDFPageLayout { SinglePage }

    public enum PDFPageMode { None }

    public class PDFViewerPreferences
    {
        public bool HideMenubar { get; set; }
        public bool HideToolbar { get; set; }
        public bool HideWindowUI { get; set; }
        public bool DisplayDocTitle { get; set; }
    }

    public class PDFDocument : Component
    {
        private readonly List<PDFPage> _pages = new List<PDFPage>();
        private UglyToad.PdfPig.PdfDocument _textDocument;

        public PDFDocument() { Pages = new PDFPageCollection(_pages); }

        public PDFDocument(IContainer container) : this() { container?.Add(this); }

        public string SerialNumber { get; set; }
        public object Metadata { get; set; }
        public PDFPageLayout PageLayout { get; set; }
        public PDFPageMode PageMode { get; set; }
        public PDFViewerPreferences ViewerPreferences { get; set; }

        public PDFPageCollection Pages { get; }
        public int PageCount => _pages.Count;

        /// <summary>The file as loaded; saving starts again from it.</summary>
        internal byte[] Bytes { get; private set; }

        /// <summary>Raised when pages, rotations or annotations change, so views redraw.</summary>
        internal event EventHandler Changed;

        /// <summary>The page a view shows, for printing the current page.</summary>
        internal int CurrentPage { get; set; }

        internal void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);

        /// <summary>Reads a PDF; throws when the data is not a readable PDF.</summary>
        public void Load(Stream stream)
        {
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            byte[] bytes = ms.ToArray();
            var pages = PdfFile.Read(bytes, this);
            _textDocument?.Dispose();
            _textDocument = null;
            Bytes = bytes;
            _pages.Clear();
            _pages.AddRange(pages);
            CurrentPage = 0;
            OnChanged();
        }

        /// <summary>Writes the document with its current annotations and page rotations.</summary>
        public void Save(string fileName)
        {
            if (Bytes == null) throw new InvalidOperationException("No document is loaded.");
            File.WriteAllBytes(fileName, PdfFile.Write(this));
        }

        public void Print(PDFPrintSettings settings)
        {
            PDFPrinter.Print(this, settings);
        }

        internal UglyToad.PdfPig.PdfDocument TextDocument
        {
            get
            {
                if (_textDocument == null) _textDocument = UglyToad.PdfPig.PdfDocument.Open(Bytes);
                return _textDocument;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _textDocument?.Dispose();
            base.Dispose(disposing);
        }
    }

    public class PDFPageCollection : IEnumerable<PDFPage>
    {
        private readonly List<PDFPage> _pages;

        internal PDFPageCollection(List<PDFPage> pages) { _pages = pages; }

        public PDFPage this[int index] => _pages[index];
        public int Count => _pages.Count;

        public IEnumerator<PDFPage> GetEnumerator() => _pages.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _pages.GetEnumerator();
    }

    public class PDFPage
    {
        private PDFPageRotation _rotation;

        internal PDFPage(PDFDocument document, int index, double width, double height, PDFPageRotation rotation)
        {
            Document = document;
            Index = index;
            Width = width;
            Height = height;
            _rotation = rotation;
            OriginalRotation = rotation;
            Annotations = new PDFAnnotationCollection(this);
        }

        internal PDFDocument Document { get; }
        internal int Index { get; }
        internal PDFPageRotation OriginalRotation { get; }

        /// <summary>Lower-left corner of the page box in the file, added when writing annotations.</summary>
        internal double OriginX, OriginY;

        /// <summary>Width of the unrotated page in points.</summary>
        public double Width { get; }

        /// <summary>Height of the unrotated page in points.</summary>
        public double Height { get; }

        public PDFAnnotationCollection Annotations { get; }

        public PDFPageRotation Rotation
        {
            get => _rotation;
            set { _rotation = value; Changed(); }
        }

        /// <summary>Finds the text on this page; one result per occurrence, ignoring case.</summary>
        public PDFSearchTextResultCollection SearchText(string text)
        {
            return TextSearch.Find(this, text);
        }

        internal void Changed() => Document.OnChanged();
    }
}
