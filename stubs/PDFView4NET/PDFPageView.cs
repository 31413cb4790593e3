// Stands in for O2S PDFView4NET (PDFPageView): a control showing the document's pages, with zoom, layouts, search and annotation work by mouse.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using O2S.Components.PDFView4NET.Annotations;
using O2S.Components.PDFView4NET.Configuration;
using O2S.Components.PDFView4NET.Graphics;
using O2S.Components.PDFView4NET.Rendering;
using O2S.Components.PDFView4NET.Text;

namespace O2S.Components.PDFView4NET
{
    public enum UserInteractiveWorkMode
    {
        SelectionMode, Selection, SelectText, EditAnnotation, AnnotationCreation, AnnotationRectangleCreation,
        TextMarkupAnnotationCreation, AddStamp, AddLine, FreeForm, AddEllipse, AddNote
    }

    public enum PDFZoomMode { None, FitVisible, FitWidth, FitHeight }

    public enum PDFPageDisplayLayout { Continuous, OneColumn, TwoPageLeft }

    public class AnnotationEventArgs : EventArgs
    {
        internal AnnotationEventArgs(PDFAnnotation annotation) { Annotation = annotation; }
        public PDFAnnotation Annotation { get; }
    }

    public class BeforeAnnotationAddEventArgs : AnnotationEventArgs
    {
        internal BeforeAnnotationAddEventArgs(PDFAnnotation annotation) : base(annotation) { }
        public bool Cancel { get; set; }
    }

    public class AfterAnnotationAddEventArgs : AnnotationEventArgs
    {
        internal AfterAnnotationAddEventArgs(PDFAnnotation annotation) : base(annotation) { }
    }

    public class AfterAnnotationMoveEventArgs : AnnotationEventArgs
    {
        internal AfterAnnotationMoveEventArgs(PDFAnnotation annotation) : base(annotation) { }
    }

    public class AfterAnnotationResizeEventArgs : AnnotationEventArgs
    {
        internal AfterAnnotationResizeEventArgs(PDFAnnotation annotation) : base(annotation) { }
    }

    public class AnnotationClickEventArgs : AnnotationEventArgs
    {
        internal AnnotationClickEventArgs(PDFAnnotation annotation) : base(annotation) { }
    }

    public class AnnotationContextMenuEventArgs : AnnotationEventArgs
    {
        internal AnnotationContextMenuEventArgs(PDFAnnotation annotation, Point mousePosition) : base(annotation) { MousePosition = mousePosition; }

        /// <summary>Where the mouse was, in the view's coordinates.</summary>
        public Point MousePosition { get; }
    }

    public class PDFPageView : ScrollableControl
    {
        private const int NoteSize = 48;
        private const int Grip = 6;

        private PDFDocument _document;
        private int _pageNumber;
        private double _zoom = 100;
        private PDFZoomMode _zoomMode;
        private PDFPageDisplayLayout _layout = PDFPageDisplayLayout.Continuous;
        private UserInteractiveWorkMode _workMode;
        private readonly List<Rectangle> _pageRects = new List<Rectangle>();
        private readonly Dictionary<int, Bitmap> _pictures = new Dictionary<int, Bitmap>();
        private readonly Dictionary<int, PDFPageRotation> _pictureRotations = new Dictionary<int, PDFPageRotation>();
        private double _pictureScale;
        private byte[] _pictureBytes;
        private bool _programmaticScroll;
        private bool _zooming;

        private PDFSearchTextResultCollection _searchResults;
        private int _searchIndex = -1;

        // Mouse work: the page and point where the button went down (document pixels), what is being made or dragged.
        private int _downPage = -1;
        private Point _downPoint, _lastPoint;
        private bool _creating;
        private readonly List<Point> _stroke = new List<Point>();
        private PDFAnnotation _selected, _pressed;
        private bool _dragging;
        private int _corner = -1;

        public PDFPageView()
        {
            SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
            AutoScroll = true;
        }

        public event EventHandler PageNumberChanged;
        public event EventHandler<BeforeAnnotationAddEventArgs> BeforeAnnotationAdd;
        public event EventHandler<AfterAnnotationAddEventArgs> AfterAnnotationAdd;
        public event EventHandler<AfterAnnotationMoveEventArgs> AfterAnnotationMove;
        public event EventHandler<AfterAnnotationResizeEventArgs> AfterAnnotationResize;
        public event EventHandler<AnnotationClickEventArgs> AnnotationClick;
        public event EventHandler<AnnotationClickEventArgs> AnnotationDoubleClick;
        public event EventHandler<AnnotationContextMenuEventArgs> AnnotationContextMenu;

        public int MouseWheelScrollDelta { get; set; } = 40;
        public int VerticalPageSpacing { get; set; } = 8;
        public int HorizontalPageSpacing { get; set; } = 8;
        public Color SearchResultHighlightColor { get; set; } = Color.FromArgb(128, 0, 120, 255);
        public Color ActivePageBorderColor { get; set; } = Color.Transparent;
        public Color PageBorderColor { get; set; } = Color.Gray;
        public object SubstituteFonts { get; set; }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public PDFDocument Document
        {
            get => _document;
            set
            {
                if (_document != null) _document.Changed -= Document_Changed;
                _document = value;
                if (_document != null) _document.Changed += Document_Changed;
                Document_Changed(this, EventArgs.Empty);
            }
        }

        /// <summary>The current page, 0-based; setting it scrolls to that page.</summary>
        public int PageNumber
        {
            get => _pageNumber;
            set
            {
                int count = PageCount;
                int page = count == 0 ? 0 : Math.Max(0, Math.Min(count - 1, value));
                if (page < _pageRects.Count) ScrollTo(new Point(-AutoScrollPosition.X, _pageRects[page].Top - VerticalPageSpacing));
                SetCurrentPage(page);
            }
        }

        public UserInteractiveWorkMode WorkMode
        {
            get => _workMode;
            set
            {
                _workMode = value;
                _creating = false;
                _dragging = false;
                Cursor = IsCreationMode ? Cursors.Cross : Cursors.Default;
                Invalidate();
            }
        }

        /// <summary>Zoom in percent; setting it leaves the fit modes.</summary>
        public double Zoom
        {
            get => _zoom;
            set
            {
                _zoomMode = PDFZoomMode.None;
                SetZoom(value);
            }
        }

        /// <summary>Fits the current page to the view; Zoom changes at once.</summary>
        public PDFZoomMode ZoomMode
        {
            get => _zoomMode;
            set
            {
                _zoomMode = value;
                ApplyZoomMode();
            }
        }

        public PDFPageDisplayLayout PageDisplayLayout
        {
            get => _layout;
            set
            {
                _layout = value;
                Relayout();
                PageNumber = _pageNumber;
            }
        }

        public Point ScrollPosition
        {
            get => new Point(-AutoScrollPosition.X, -AutoScrollPosition.Y);
            set => ScrollTo(value);
        }

        public void GoToFirstPage() => PageNumber = 0;
        public void GoToLastPage() => PageNumber = PageCount - 1;
        public void GoToNextPage() => PageNumber = _pageNumber + 1;
        public void GoToPrevPage() => PageNumber = _pageNumber - 1;

        /// <summary>Finds the text on the current page and highlights it; the first hit becomes the current one.</summary>
        public void SearchText(string text, PDFHighlightSearchResultsMode mode)
        {
            _searchResults = PageCount == 0 ? null : _document.Pages[_pageNumber].SearchText(text);
            _searchIndex = _searchResults != null && _searchResults.Count > 0 ? 0 : -1;
            Invalidate();
        }

        /// <summary>Moves to the next hit of the last search; Nothing when there is none left.</summary>
        public PDFSearchTextResult HighlightNextSearchResult()
        {
            if (_searchResults == null || _searchIndex + 1 >= _searchResults.Count) return null;
            _searchIndex++;
            Invalidate();
            return _searchResults[_searchIndex];
        }

        public void EnsureSearchResultVisible(PDFSearchTextResult result)
        {
            if (result == null || result.PageIndex >= _pageRects.Count) return;
            Rectangle r = Rectangle.Round(PDFPageRenderer.DeviceRect(PageMatrix(result.PageIndex), result.Bounds.X, result.Bounds.Y, result.Bounds.Width, result.Bounds.Height));
            var view = new Rectangle(ScrollPosition, ClientSize);
            if (view.Contains(r)) return;
            ScrollTo(new Point(r.X - ClientSize.Width / 2, r.Y - ClientSize.Height / 2));
        }

        public void ClearSearch()
        {
            _searchResults = null;
            _searchIndex = -1;
            Invalidate();
        }

        private int PageCount => _document?.PageCount ?? 0;

        private double PixelScale => _zoom / 100.0 * PDFViewerConfiguration.ScreenResolution / 72.0;

        private bool IsCreationMode =>
            _workMode == UserInteractiveWorkMode.AnnotationCreation || _workMode == UserInteractiveWorkMode.AddNote ||
            _workMode == UserInteractiveWorkMode.AddStamp || _workMode == UserInteractiveWorkMode.AnnotationRectangleCreation ||
            _workMode == UserInteractiveWorkMode.TextMarkupAnnotationCreation || _workMode == UserInteractiveWorkMode.AddLine ||
            _workMode == UserInteractiveWorkMode.AddEllipse || _workMode == UserInteractiveWorkMode.FreeForm;

        private bool IsClickCreation =>
            _workMode == UserInteractiveWorkMode.AnnotationCreation || _workMode == UserInteractiveWorkMode.AddNote || _workMode == UserInteractiveWorkMode.AddStamp;

        private void Document_Changed(object sender, EventArgs e)
        {
            if (_selected != null && !(_document?.Pages.Any(p => p.Annotations.Contains(_selected)) ?? false)) _selected = null;
            if (_document?.Bytes != _pictureBytes || PageCount != _pageRects.Count)
            {
                ClearPictures();
                _pictureBytes = _document?.Bytes;
                _searchResults = null;
                if (_pageNumber >= PageCount) SetCurrentPage(0);
            }
            if (_zoomMode != PDFZoomMode.None) ApplyZoomMode(); else Relayout();
            Invalidate();
        }

        private void SetZoom(double value)
        {
            _zoom = Math.Max(1, value);
            _zooming = true;
            try
            {
                Relayout();
                PageNumber = _pageNumber;
            }
            finally
            {
                _zooming = false;
            }
        }

        private void ApplyZoomMode()
        {
            if (_zoomMode == PDFZoomMode.None || PageCount == 0) return;
            SizeF page = PDFPageRenderer.DisplaySize(_document.Pages[_pageNumber], PDFViewerConfiguration.ScreenResolution / 72.0);
            double width = (ClientSize.Width - 2 * HorizontalPageSpacing - SystemInformation.VerticalScrollBarWidth) / page.Width;
            double height = (ClientSize.Height - 2 * VerticalPageSpacing) / page.Height;
            double fit = _zoomMode == PDFZoomMode.FitWidth ? width : _zoomMode == PDFZoomMode.FitHeight ? height : Math.Min(width, height);
            SetZoom(Math.Max(1, fit * 100));
        }

        /// <summary>Places the pages in document pixels: one column, or pairs side by side.</summary>
        private void Relayout()
        {
            _pageRects.Clear();
            int columns = _layout == PDFPageDisplayLayout.TwoPageLeft ? 2 : 1;
            var sizes = Enumerable.Range(0, PageCount).Select(i => Size.Round(PDFPageRenderer.DisplaySize(_document.Pages[i], PixelScale))).ToList();
            int rowWidth = 0;
            for (int i = 0; i < sizes.Count; i += columns)
                rowWidth = Math.Max(rowWidth, sizes.Skip(i).Take(columns).Sum(s => s.Width) + (columns - 1) * HorizontalPageSpacing);
            int y = VerticalPageSpacing;
            for (int i = 0; i < sizes.Count; i += columns)
            {
                var row = sizes.Skip(i).Take(columns).ToList();
                int x = HorizontalPageSpacing + (rowWidth - row.Sum(s => s.Width) - (row.Count - 1) * HorizontalPageSpacing) / 2;
                foreach (Size s in row)
                {
                    _pageRects.Add(new Rectangle(new Point(x, y), s));
                    x += s.Width + HorizontalPageSpacing;
                }
                y += row.Max(s => s.Height) + VerticalPageSpacing;
            }
            AutoScrollMinSize = new Size(rowWidth + 2 * HorizontalPageSpacing, y);
            Invalidate();
        }

        /// <summary>Document pixels are shifted right to centre the pages in a wide view.</summary>
        private int CenterOffset => Math.Max(0, (ClientSize.Width - AutoScrollMinSize.Width) / 2);

        private Point ToDocument(Point client) => new Point(client.X - AutoScrollPosition.X - CenterOffset, client.Y - AutoScrollPosition.Y);

        private Matrix PageMatrix(int index) => PDFPageRenderer.UserToDevice(_document.Pages[index], PixelScale, _pageRects[index].Location);

        private PointF ToUser(int index, Point documentPoint)
        {
            Matrix m = PageMatrix(index);
            m.Invert();
            var pts = new PointF[] { documentPoint };
            m.TransformPoints(pts);
            return pts[0];
        }

        private void ScrollTo(Point documentPoint)
        {
            _programmaticScroll = true;
            AutoScrollPosition = new Point(Math.Max(0, documentPoint.X), Math.Max(0, documentPoint.Y));
            _programmaticScroll = false;
            Invalidate();
        }

        private void SetCurrentPage(int page)
        {
            if (_document != null) _document.CurrentPage = page;
            if (page == _pageNumber) return;
            _pageNumber = page;
            PageNumberChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>After the user scrolls, the page a third of the way down the view becomes current.</summary>
        private void DetectPage()
        {
            if (_programmaticScroll || _pageRects.Count == 0) return;
            int line = -AutoScrollPosition.Y + ClientSize.Height / 3;
            int page = _pageRects.FindIndex(r => r.Bottom + VerticalPageSpacing >= line);
            SetCurrentPage(page < 0 ? _pageRects.Count - 1 : page);
        }

        protected override void OnScroll(ScrollEventArgs se)
        {
            base.OnScroll(se);
            DetectPage();
            Invalidate();
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            if ((ModifierKeys & Keys.Control) != 0) return;
            int y = -AutoScrollPosition.Y - Math.Sign(e.Delta) * MouseWheelScrollDelta * Math.Max(1, Math.Abs(e.Delta) / 120);
            AutoScrollPosition = new Point(-AutoScrollPosition.X, Math.Max(0, y));
            DetectPage();
            Invalidate();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // Scroll bars coming and going while the zoom is being set resize the view: that must not fit again.
            if (_zoomMode != PDFZoomMode.None && !_zooming) ApplyZoomMode();
        }

        private void ClearPictures()
        {
            foreach (Bitmap b in _pictures.Values) b.Dispose();
            _pictures.Clear();
            _pictureRotations.Clear();
        }

        private Bitmap Picture(int index)
        {
            PDFPage page = _document.Pages[index];
            if (_pictureScale != PixelScale) { ClearPictures(); _pictureScale = PixelScale; }
            if (_pictures.TryGetValue(index, out Bitmap b) && _pictureRotations[index] == page.Rotation) return b;
            b?.Dispose();
            b = PDFPageRenderer.RenderPicture(page, PixelScale);
            _pictures[index] = b;
            _pictureRotations[index] = page.Rotation;
            return b;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            System.Drawing.Graphics g = e.Graphics;
            g.Clear(BackColor);
            if (PageCount == 0) return;
            g.TranslateTransform(AutoScrollPosition.X + CenterOffset, AutoScrollPosition.Y);
            g.SmoothingMode = SmoothingMode.AntiAlias;
            var view = new Rectangle(ScrollPosition.X - CenterOffset, ScrollPosition.Y, ClientSize.Width, ClientSize.Height);
            var shown = new HashSet<int>();
            for (int i = 0; i < _pageRects.Count; i++)
            {
                Rectangle r = _pageRects[i];
                if (!r.IntersectsWith(view)) continue;
                shown.Add(i);
                g.DrawImage(Picture(i), r);
                Color border = i == _pageNumber && ActivePageBorderColor.A > 0 ? ActivePageBorderColor : PageBorderColor;
                if (border.A > 0) using (var pen = new Pen(border)) g.DrawRectangle(pen, r);
                Matrix m = PageMatrix(i);
                PDFPageRenderer.DrawAnnotations(g, _document.Pages[i], m, PixelScale, false);
                DrawSearchResults(g, i, m);
                if (_workMode == UserInteractiveWorkMode.EditAnnotation && _selected != null && _document.Pages[i].Annotations.Contains(_selected))
                    DrawSelection(g, m);
            }
            foreach (int stale in _pictures.Keys.Where(k => !shown.Contains(k)).ToList())
            {
                _pictures[stale].Dispose();
                _pictures.Remove(stale);
            }
            if (_creating) DrawPreview(g);
        }

        private void DrawSearchResults(System.Drawing.Graphics g, int index, Matrix m)
        {
            if (_searchResults == null) return;
            using (var brush = new SolidBrush(SearchResultHighlightColor))
            using (var pen = new Pen(Color.FromArgb(255, SearchResultHighlightColor), 2))
                for (int k = 0; k < _searchResults.Count; k++)
                {
                    PDFSearchTextResult hit = _searchResults[k];
                    if (hit.PageIndex != index) continue;
                    RectangleF r = PDFPageRenderer.DeviceRect(m, hit.Bounds.X, hit.Bounds.Y, hit.Bounds.Width, hit.Bounds.Height);
                    g.FillRectangle(brush, r);
                    if (k == _searchIndex) g.DrawRectangle(pen, r.X - 1, r.Y - 1, r.Width + 2, r.Height + 2);
                }
        }

        private void DrawSelection(System.Drawing.Graphics g, Matrix m)
        {
            RectangleF r = _dragging ? DraggedRect(m) : PDFPageRenderer.DeviceRect(m, _selected.PDFRectangle);
            using (var pen = new Pen(Color.DodgerBlue) { DashStyle = DashStyle.Dash })
                g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height);
            if (_selected.IsFixed) return;
            foreach (PointF c in Corners(r))
                g.FillRectangle(Brushes.DodgerBlue, c.X - Grip / 2f, c.Y - Grip / 2f, Grip, Grip);
        }

        private void DrawPreview(System.Drawing.Graphics g)
        {
            using (var pen = new Pen(Color.Red) { DashStyle = DashStyle.Dash })
            {
                Rectangle r = Normalize(_downPoint, _lastPoint);
                switch (_workMode)
                {
                    case UserInteractiveWorkMode.AddLine: g.DrawLine(pen, _downPoint, _lastPoint); break;
                    case UserInteractiveWorkMode.AddEllipse: g.DrawEllipse(pen, r); break;
                    case UserInteractiveWorkMode.FreeForm: if (_stroke.Count > 1) g.DrawLines(pen, _stroke.ToArray()); break;
                    default: if (!IsClickCreation) g.DrawRectangle(pen, r); break;
                }
            }
        }

        private static Rectangle Normalize(Point a, Point b) =>
            Rectangle.FromLTRB(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y));

        private static PointF[] Corners(RectangleF r) =>
            new[] { new PointF(r.Left, r.Top), new PointF(r.Right, r.Top), new PointF(r.Right, r.Bottom), new PointF(r.Left, r.Bottom) };

        private int PageAt(Point documentPoint) => _pageRects.FindIndex(r => r.Contains(documentPoint));

        /// <summary>The topmost visible annotation under the point.</summary>
        private PDFAnnotation AnnotationAt(int page, Point documentPoint)
        {
            if (page < 0) return null;
            Matrix m = PageMatrix(page);
            return _document.Pages[page].Annotations.Reverse().FirstOrDefault(a =>
                !a.IsHidden && RectangleF.Inflate(PDFPageRenderer.DeviceRect(m, a.PDFRectangle), 3, 3).Contains(documentPoint));
        }

        /// <summary>The selected annotation's rectangle as the current drag moves or resizes it.</summary>
        private RectangleF DraggedRect(Matrix m)
        {
            RectangleF r = PDFPageRenderer.DeviceRect(m, _selected.PDFRectangle);
            float dx = _lastPoint.X - _downPoint.X, dy = _lastPoint.Y - _downPoint.Y;
            if (_corner < 0) { r.Offset(dx, dy); return r; }
            PointF[] c = Corners(r);
            PointF moved = new PointF(c[_corner].X + dx, c[_corner].Y + dy);
            PointF fixedCorner = c[(_corner + 2) % 4];
            return RectangleF.FromLTRB(Math.Min(moved.X, fixedCorner.X), Math.Min(moved.Y, fixedCorner.Y), Math.Max(moved.X, fixedCorner.X), Math.Max(moved.Y, fixedCorner.Y));
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            if (PageCount == 0) return;
            Point p = ToDocument(e.Location);
            // The page clicked becomes the current page.
            if (PageAt(p) >= 0) SetCurrentPage(PageAt(p));
            if (e.Button != MouseButtons.Left) return;
            _downPage = PageAt(p);
            _downPoint = _lastPoint = p;
            _pressed = null;
            if (_downPage < 0) return;
            if (IsCreationMode)
            {
                _creating = true;
                _stroke.Clear();
                _stroke.Add(p);
                return;
            }
            PDFAnnotation hit = AnnotationAt(_downPage, p);
            _pressed = hit;
            if (_workMode == UserInteractiveWorkMode.EditAnnotation && hit != null)
            {
                _selected = hit;
                if (!hit.IsFixed)
                {
                    _dragging = true;
                    PointF[] corners = Corners(PDFPageRenderer.DeviceRect(PageMatrix(_downPage), hit.PDFRectangle));
                    _corner = Array.FindIndex(corners, c => Math.Abs(c.X - p.X) <= Grip && Math.Abs(c.Y - p.Y) <= Grip);
                }
                Invalidate();
            }
            else if (_workMode == UserInteractiveWorkMode.EditAnnotation)
            {
                _selected = null;
                Invalidate();
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (!_creating && !_dragging) return;
            Rectangle page = _pageRects[_downPage];
            Point p = ToDocument(e.Location);
            _lastPoint = new Point(Math.Max(page.Left, Math.Min(page.Right, p.X)), Math.Max(page.Top, Math.Min(page.Bottom, p.Y)));
            if (_creating && _workMode == UserInteractiveWorkMode.FreeForm) _stroke.Add(_lastPoint);
            Invalidate();
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (PageCount == 0) return;
            Point p = ToDocument(e.Location);
            if (e.Button == MouseButtons.Right)
            {
                PDFAnnotation hit = AnnotationAt(PageAt(p), p);
                if (hit != null) AnnotationContextMenu?.Invoke(this, new AnnotationContextMenuEventArgs(hit, e.Location));
                return;
            }
            if (e.Button != MouseButtons.Left) return;
            bool moved = Math.Abs(_lastPoint.X - _downPoint.X) > 2 || Math.Abs(_lastPoint.Y - _downPoint.Y) > 2;
            if (_creating)
            {
                _creating = false;
                Invalidate();
                if (IsClickCreation || moved) Create(_downPage);
                return;
            }
            if (_dragging)
            {
                _dragging = false;
                if (moved)
                {
                    Matrix m = PageMatrix(_downPage);
                    RectangleF r = DraggedRect(m);
                    m.Invert();
                    var pts = new[] { new PointF(r.Left, r.Bottom), new PointF(r.Right, r.Top) };
                    m.TransformPoints(pts);
                    _selected.MoveTo(Math.Min(pts[0].X, pts[1].X), Math.Min(pts[0].Y, pts[1].Y), Math.Abs(pts[1].X - pts[0].X), Math.Abs(pts[1].Y - pts[0].Y));
                    Invalidate();
                    if (_corner < 0) AfterAnnotationMove?.Invoke(this, new AfterAnnotationMoveEventArgs(_selected));
                    else AfterAnnotationResize?.Invoke(this, new AfterAnnotationResizeEventArgs(_selected));
                    return;
                }
            }
            if (_pressed != null && !moved) AnnotationClick?.Invoke(this, new AnnotationClickEventArgs(_pressed));
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            if (e.Button != MouseButtons.Left || PageCount == 0 || IsCreationMode) return;
            Point p = ToDocument(e.Location);
            PDFAnnotation hit = AnnotationAt(PageAt(p), p);
            if (hit != null) AnnotationDoubleClick?.Invoke(this, new AnnotationClickEventArgs(hit));
        }

        /// <summary>Makes the annotation of the current work mode from the mouse gesture, asks BeforeAnnotationAdd, adds it.</summary>
        private void Create(int pageIndex)
        {
            PDFPage page = _document.Pages[pageIndex];
            PointF a = ToUser(pageIndex, _downPoint), b = ToUser(pageIndex, _lastPoint);
            var box = new PDFRectangle(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Abs(b.X - a.X), Math.Abs(b.Y - a.Y));
            PDFAnnotation annotation;
            switch (_workMode)
            {
                case UserInteractiveWorkMode.AnnotationCreation:
                case UserInteractiveWorkMode.AddNote:
                    annotation = new PDFStampAnnotation(PDFAnnotationType.Text) { Icon = PDFStampAnnotationIcon.Note };
                    box = new PDFRectangle(b.X, b.Y - NoteSize, NoteSize, NoteSize);
                    break;
                case UserInteractiveWorkMode.AddStamp:
                    annotation = new PDFStampAnnotation();
                    box = new PDFRectangle(b.X, b.Y - NoteSize, NoteSize, NoteSize);
                    break;
                case UserInteractiveWorkMode.TextMarkupAnnotationCreation:
                    annotation = new PDFHighlightAnnotation();
                    break;
                case UserInteractiveWorkMode.AddEllipse:
                    annotation = new PDFRectangleAnnotation(PDFAnnotationType.Circle);
                    break;
                case UserInteractiveWorkMode.AddLine:
                    var line = new PDFLineAnnotation();
                    line.Points.Add(a);
                    line.Points.Add(b);
                    annotation = line;
                    break;
                case UserInteractiveWorkMode.FreeForm:
                    var ink = new PDFMarkupAnnotation(PDFAnnotationType.Ink);
                    ink.Points.AddRange(_stroke.Select(pt => ToUser(pageIndex, pt)));
                    annotation = ink;
                    box = new PDFRectangle(ink.Points.Min(pt => pt.X), ink.Points.Min(pt => pt.Y),
                        ink.Points.Max(pt => pt.X) - ink.Points.Min(pt => pt.X), ink.Points.Max(pt => pt.Y) - ink.Points.Min(pt => pt.Y));
                    break;
                default:
                    annotation = new PDFRectangleAnnotation();
                    break;
            }
            annotation.PDFRectangle = box;
            var before = new BeforeAnnotationAddEventArgs(annotation);
            BeforeAnnotationAdd?.Invoke(this, before);
            if (before.Cancel) return;
            page.Annotations.Add(annotation);
            AfterAnnotationAdd?.Invoke(this, new AfterAnnotationAddEventArgs(annotation));
            Invalidate();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_document != null) _document.Changed -= Document_Changed;
                ClearPictures();
            }
            base.Dispose(disposing);
        }
    }
}
