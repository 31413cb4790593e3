// Stands in for O2S PDFView4NET (Rendering): page pictures come from PDFium through Docnet.Core; the model's annotations are drawn over them.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using System.Runtime.InteropServices;
using Docnet.Core;
using Docnet.Core.Models;
using Docnet.Core.Readers;
using O2S.Components.PDFView4NET.Annotations;
using O2S.Components.PDFView4NET.Graphics;
using GdiGraphics = System.Drawing.Graphics;

namespace O2S.Components.PDFView4NET.Rendering
{
    public static class PDFPageRenderer
    {
        private static IDocReader _reader;
        private static byte[] _readerBytes;
        private static double _readerScale;
        private static bool _nativeFailed;
        private static readonly object Sync = new object();

        /// <summary>The page as shown (after its rotation), with its visible annotations; scale is pixels per point.</summary>
        public static Bitmap RenderPage(PDFPage page, double scale, bool printing = false)
        {
            Bitmap picture = RenderPicture(page, scale);
            using (GdiGraphics g = GdiGraphics.FromImage(picture))
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                DrawAnnotations(g, page, UserToDevice(page, scale, PointF.Empty), scale, printing);
            }
            return picture;
        }

        /// <summary>Size of the page as shown, in pixels at the given scale.</summary>
        public static SizeF DisplaySize(PDFPage page, double scale)
        {
            bool turned = page.Rotation == PDFPageRotation.Rotate90 || page.Rotation == PDFPageRotation.Rotate270;
            return new SizeF((float)((turned ? page.Height : page.Width) * scale), (float)((turned ? page.Width : page.Height) * scale));
        }

        /// <summary>The page picture without the model's annotations; a white page when PDFium cannot be loaded.</summary>
        internal static Bitmap RenderPicture(PDFPage page, double scale)
        {
            SizeF size = DisplaySize(page, scale);
            var result = new Bitmap(Math.Max(1, (int)Math.Round(size.Width)), Math.Max(1, (int)Math.Round(size.Height)), PixelFormat.Format32bppArgb);
            using (GdiGraphics g = GdiGraphics.FromImage(result))
            {
                g.Clear(Color.White);
                using (Bitmap rendered = Pdfium(page, scale))
                {
                    if (rendered != null)
                    {
                        int turn = ((int)page.Rotation - (int)page.OriginalRotation + 360) % 360;
                        if (turn == 90) rendered.RotateFlip(RotateFlipType.Rotate90FlipNone);
                        else if (turn == 180) rendered.RotateFlip(RotateFlipType.Rotate180FlipNone);
                        else if (turn == 270) rendered.RotateFlip(RotateFlipType.Rotate270FlipNone);
                        g.DrawImage(rendered, new Rectangle(0, 0, result.Width, result.Height));
                    }
                }
            }
            return result;
        }

        private static Bitmap Pdfium(PDFPage page, double scale)
        {
            if (_nativeFailed) return null;
            byte[] bytes = page.Document.Bytes;
            if (bytes == null) return null;
            try
            {
                lock (Sync)
                {
                    if (_reader == null || _readerBytes != bytes || _readerScale != scale)
                    {
                        _reader?.Dispose();
                        _reader = DocLib.Instance.GetDocReader(bytes, new PageDimensions(scale));
                        _readerBytes = bytes;
                        _readerScale = scale;
                    }
                    using (IPageReader pr = _reader.GetPageReader(page.Index))
                    {
                        int w = pr.GetPageWidth(), h = pr.GetPageHeight();
                        // Without annotations: the model draws its own, and Docnet's annotation rendering hands PDFium
                        // form-fill data that does not outlive the call (it crashes later under Mono).
                        byte[] bgra = pr.GetImage();
                        var bmp = new Bitmap(w, h, PixelFormat.Format32bppArgb);
                        BitmapData data = bmp.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
                        for (int y = 0; y < h; y++)
                            Marshal.Copy(bgra, y * w * 4, data.Scan0 + y * data.Stride, w * 4);
                        bmp.UnlockBits(data);
                        return bmp;
                    }
                }
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is TypeInitializationException || ex is EntryPointNotFoundException || ex is BadImageFormatException)
            {
                _nativeFailed = true;
                return null;
            }
        }

        /// <summary>Maps the page's unrotated user space (points, origin lower left) to device pixels of the page as shown at origin.</summary>
        internal static Matrix UserToDevice(PDFPage page, double scale, PointF origin)
        {
            float w = (float)page.Width, h = (float)page.Height;
            Matrix m;
            switch (page.Rotation)
            {
                case PDFPageRotation.Rotate90: m = new Matrix(0, 1, 1, 0, 0, 0); break;
                case PDFPageRotation.Rotate180: m = new Matrix(-1, 0, 0, 1, w, 0); break;
                case PDFPageRotation.Rotate270: m = new Matrix(0, -1, -1, 0, h, w); break;
                default: m = new Matrix(1, 0, 0, -1, 0, h); break;
            }
            m.Scale((float)scale, (float)scale, MatrixOrder.Append);
            m.Translate(origin.X, origin.Y, MatrixOrder.Append);
            return m;
        }

        internal static RectangleF DeviceRect(Matrix m, double llx, double lly, double width, double height)
        {
            var pts = new[] { new PointF((float)llx, (float)lly), new PointF((float)(llx + width), (float)(lly + height)) };
            m.TransformPoints(pts);
            return RectangleF.FromLTRB(Math.Min(pts[0].X, pts[1].X), Math.Min(pts[0].Y, pts[1].Y), Math.Max(pts[0].X, pts[1].X), Math.Max(pts[0].Y, pts[1].Y));
        }

        internal static RectangleF DeviceRect(Matrix m, PDFRectangle r) => DeviceRect(m, r.LLX, r.LLY, r.Width, r.Height);

        /// <summary>Draws the annotations that their flags let show (on paper: only those flagged Print).</summary>
        internal static void DrawAnnotations(GdiGraphics g, PDFPage page, Matrix m, double scale, bool printing)
        {
            foreach (PDFAnnotation a in page.Annotations.ToList())
            {
                if (a.IsHidden || (printing && (a.Flags & PDFAnnotationFlags.Print) == 0)) continue;
                DrawAnnotation(g, a, m, scale);
            }
        }

        internal static void DrawAnnotation(GdiGraphics g, PDFAnnotation a, Matrix m, double scale)
        {
            var markup = (PDFMarkupAnnotation)a;
            RectangleF r = DeviceRect(m, a.PDFRectangle);
            Color color = (markup.Color ?? new PDFRgbColor(255, 0, 0)).ToColor();
            float width = (float)Math.Max(1, scale);
            using (var pen = new Pen(color, width))
            {
                switch (a)
                {
                    case PDFRectangleAnnotation rect:
                        int alpha = (int)(255 * Math.Max(0, Math.Min(100, rect.Opacity)) / 100);
                        if (rect.InteriorColor != null)
                            using (var fill = new SolidBrush(rect.InteriorColor.ToColor(alpha)))
                            {
                                if (a.Type == PDFAnnotationType.Circle) g.FillEllipse(fill, r); else g.FillRectangle(fill, r);
                            }
                        pen.Color = Color.FromArgb(alpha, color);
                        if (a.Type == PDFAnnotationType.Circle) g.DrawEllipse(pen, r); else g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height);
                        break;
                    case PDFHighlightAnnotation _ when a.Type == PDFAnnotationType.StrikeOut:
                        g.DrawLine(pen, r.Left, r.Top + r.Height / 2, r.Right, r.Top + r.Height / 2);
                        break;
                    case PDFHighlightAnnotation _:
                        using (var fill = new SolidBrush(Color.FromArgb(110, color))) g.FillRectangle(fill, r);
                        break;
                    case PDFStampAnnotation stamp:
                        if (stamp.Appearance != null) g.DrawImage(stamp.Appearance.Image, r);
                        else if (a.Type == PDFAnnotationType.Text)
                        {
                            var icon = new RectangleF(r.X, r.Y, Math.Min(r.Width, 20 * (float)scale), Math.Min(r.Height, 20 * (float)scale));
                            g.FillRectangle(Brushes.Gold, icon);
                            g.DrawRectangle(Pens.DarkGoldenrod, icon.X, icon.Y, icon.Width, icon.Height);
                        }
                        else
                        {
                            g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height);
                            using (var font = new Font(FontFamily.GenericSansSerif, Math.Max(6f, 9f * (float)scale), GraphicsUnit.Pixel))
                            using (var brush = new SolidBrush(color))
                                g.DrawString(stamp.IconName ?? "", font, brush, r);
                        }
                        break;
                    case PDFFreeTextAnnotation _:
                        g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height);
                        using (var font = new Font(FontFamily.GenericSansSerif, Math.Max(6f, 10f * (float)scale), GraphicsUnit.Pixel))
                            g.DrawString(a.Contents ?? "", font, Brushes.Black, r);
                        break;
                    default:
                        DrawPoints(g, pen, markup, m);
                        break;
                }
            }
        }

        /// <summary>Lines (with an open arrow at the end when asked) and freehand strokes.</summary>
        private static void DrawPoints(GdiGraphics g, Pen pen, PDFMarkupAnnotation a, Matrix m)
        {
            PointF[] pts = a.Points.ToArray();
            m.TransformPoints(pts);
            if (a is PDFLineAnnotation line && pts.Length >= 2)
            {
                if (line.EndLineStyle == PDFLineEndingStyle.OpenArrow)
                    pen.CustomEndCap = new AdjustableArrowCap(4, 4, false);
                g.DrawLine(pen, pts[0], pts[1]);
                return;
            }
            int start = 0;
            for (int i = 0; i <= pts.Length; i++)
            {
                if (i < pts.Length && !float.IsNaN(pts[i].X)) continue;
                if (i - start >= 2) g.DrawLines(pen, pts.Skip(start).Take(i - start).ToArray());
                start = i + 1;
            }
        }
    }
}
