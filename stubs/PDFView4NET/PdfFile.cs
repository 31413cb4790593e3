// Stands in for O2S PDFView4NET: reading and writing the PDF file, handed to PDFsharp.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using O2S.Components.PDFView4NET.Annotations;
using O2S.Components.PDFView4NET.Graphics;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace O2S.Components.PDFView4NET
{
    internal static class PdfFile
    {
        /// <summary>
        /// Only these nine markup subtypes become model annotations in this stub; every other
        /// annotation, links included, stays in the page's /Annots untouched and never appears in a
        /// page's Annotations list, unlike PDFView4NET, whose model also exposes link annotations.
        /// </summary>
        private static readonly string[] ModelSubtypes =
            { "/Text", "/FreeText", "/Square", "/Circle", "/Line", "/Highlight", "/StrikeOut", "/Stamp", "/Ink" };

        /// <summary>Reads the pages and their markup annotations.</summary>
        internal static List<PDFPage> Read(byte[] bytes, PDFDocument owner)
        {
            var pages = new List<PDFPage>();
            using (var pdf = PdfReader.Open(new MemoryStream(bytes), PdfDocumentOpenMode.Modify))
            {
                for (int i = 0; i < pdf.PageCount; i++)
                {
                    PdfPage p = pdf.Pages[i];
                    PdfRectangle box = p.Elements.ContainsKey("/CropBox") ? p.CropBox : p.MediaBox;
                    int rotate = ((p.Rotate % 360) + 360) % 360;
                    var page = new PDFPage(owner, i, box.Width, box.Height, (PDFPageRotation)rotate)
                    {
                        OriginX = Math.Min(box.X1, box.X2),
                        OriginY = Math.Min(box.Y1, box.Y2)
                    };
                    foreach (var pair in Strip(p))
                    {
                        PDFAnnotation a = ReadAnnotation(pair.Value, page);
                        a.SourceIndex = pair.Key;
                        page.Annotations.Add(a);
                    }
                    pages.Add(page);
                }
            }
            return pages;
        }

        /// <summary>The original file with its markup replaced by the model's annotations and the model's rotations.</summary>
        internal static byte[] Write(PDFDocument document)
        {
            using (var pdf = PdfReader.Open(new MemoryStream(document.Bytes), PdfDocumentOpenMode.Modify))
            {
                foreach (PDFPage page in document.Pages)
                {
                    PdfPage p = pdf.Pages[page.Index];
                    Dictionary<int, PdfDictionary> old = Strip(p);
                    p.Elements.SetInteger("/Rotate", (int)page.Rotation);
                    PdfArray annots = p.Elements.GetArray("/Annots");
                    if (annots == null)
                    {
                        annots = new PdfArray(pdf);
                        p.Elements["/Annots"] = annots;
                    }
                    foreach (PDFAnnotation a in page.Annotations)
                    {
                        if (a.SourceIndex < 0 || !old.TryGetValue(a.SourceIndex, out PdfDictionary d))
                        {
                            d = new PdfDictionary(pdf);
                            pdf.Internals.AddObject(d);
                        }
                        Fill(pdf, p, d, a, page);
                        annots.Elements.Add(d.Reference);
                    }
                }
                var ms = new MemoryStream();
                pdf.Save(ms, false);
                return ms.ToArray();
            }
        }

        /// <summary>Takes the markup annotations (and their pop-ups) out of the page; returns them by their index in /Annots.</summary>
        private static Dictionary<int, PdfDictionary> Strip(PdfPage p)
        {
            var taken = new Dictionary<int, PdfDictionary>();
            PdfArray annots = p.Elements.GetArray("/Annots");
            if (annots == null) return taken;
            for (int i = 0; i < annots.Elements.Count; i++)
            {
                PdfDictionary d = annots.Elements.GetDictionary(i);
                if (d != null && ModelSubtypes.Contains(d.Elements.GetName("/Subtype"))) taken[i] = d;
            }
            for (int i = annots.Elements.Count - 1; i >= 0; i--)
            {
                PdfDictionary d = annots.Elements.GetDictionary(i);
                bool popupOfTaken = d != null && d.Elements.GetName("/Subtype") == "/Popup"
                    && taken.ContainsValue(d.Elements.GetDictionary("/Parent"));
                if (taken.ContainsKey(i) || popupOfTaken) annots.Elements.RemoveAt(i);
            }
            return taken;
        }

        private static PDFAnnotation ReadAnnotation(PdfDictionary d, PDFPage page)
        {
            var e = d.Elements;
            PDFAnnotation a;
            switch (e.GetName("/Subtype"))
            {
                case "/Text": a = new PDFTextAnnotation(); break;
                case "/FreeText": a = new PDFFreeTextAnnotation(); break;
                case "/Square": a = new PDFRectangleAnnotation(); break;
                case "/Circle": a = new PDFRectangleAnnotation(PDFAnnotationType.Circle); break;
                case "/Line": a = new PDFLineAnnotation(); break;
                case "/Highlight": a = new PDFHighlightAnnotation(); break;
                case "/StrikeOut": a = new PDFHighlightAnnotation(PDFAnnotationType.StrikeOut); break;
                case "/Stamp": a = new PDFStampAnnotation(); break;
                default: a = new PDFMarkupAnnotation(PDFAnnotationType.Ink); break;
            }
            PdfRectangle r = e.GetRectangle("/Rect");
            a.PDFRectangle = new PDFRectangle(Math.Min(r.X1, r.X2) - page.OriginX, Math.Min(r.Y1, r.Y2) - page.OriginY,
                Math.Abs(r.X2 - r.X1), Math.Abs(r.Y2 - r.Y1));
            a.Contents = e.ContainsKey("/Contents") ? e.GetString("/Contents") : null;
            a.Flags = (PDFAnnotationFlags)e.GetInteger("/F");

            var m = (PDFMarkupAnnotation)a;
            m.Author = e.ContainsKey("/T") ? e.GetString("/T") : null;
            m.Subject = e.ContainsKey("/Subj") ? e.GetString("/Subj") : null;
            m.Color = ReadColor(e.GetArray("/C")) ?? m.Color;
            if (a is PDFRectangleAnnotation rect)
            {
                rect.InteriorColor = ReadColor(e.GetArray("/IC"));
                if (e.ContainsKey("/CA")) rect.Opacity = (float)(e.GetReal("/CA") * 100);
            }
            if (a is PDFStampAnnotation stamp && e.ContainsKey("/Name"))
                stamp.IconName = e.GetName("/Name").TrimStart('/');
            if (a is PDFLineAnnotation line)
            {
                line.Points.AddRange(ReadPoints(e.GetArray("/L"), page));
                PdfArray le = e.GetArray("/LE");
                if (le != null && le.Elements.Count > 1 && le.Elements.GetName(1) == "/OpenArrow")
                    line.EndLineStyle = PDFLineEndingStyle.OpenArrow;
            }
            PdfArray ink = e.GetArray("/InkList");
            if (a.Type == PDFAnnotationType.Ink && ink != null)
            {
                // Strokes are joined into one path; a NaN point separates them.
                for (int i = 0; i < ink.Elements.Count; i++)
                {
                    if (i > 0) m.Points.Add(new PointF(float.NaN, float.NaN));
                    m.Points.AddRange(ReadPoints(ink.Elements.GetArray(i), page));
                }
            }
            return a;
        }

        private static IEnumerable<PointF> ReadPoints(PdfArray array, PDFPage page)
        {
            if (array == null) yield break;
            for (int i = 0; i + 1 < array.Elements.Count; i += 2)
                yield return new PointF((float)(array.Elements.GetReal(i) - page.OriginX), (float)(array.Elements.GetReal(i + 1) - page.OriginY));
        }

        private static PDFRgbColor ReadColor(PdfArray c)
        {
            if (c == null || c.Elements.Count != 3) return null;
            return new PDFRgbColor((int)(c.Elements.GetReal(0) * 255), (int)(c.Elements.GetReal(1) * 255), (int)(c.Elements.GetReal(2) * 255));
        }

        private static void Fill(PdfDocument pdf, PdfPage p, PdfDictionary d, PDFAnnotation a, PDFPage page)
        {
            var e = d.Elements;
            var m = (PDFMarkupAnnotation)a;
            PDFRectangle r = a.PDFRectangle;
            double x1 = page.OriginX + r.LLX, y1 = page.OriginY + r.LLY, x2 = x1 + r.Width, y2 = y1 + r.Height;
            string subtype = a is PDFTextAnnotation ? "/Text" : a is PDFStampAnnotation ? "/Stamp" : "/" + a.Type;

            e.SetName("/Type", "/Annot");
            e.SetName("/Subtype", subtype);
            e["/P"] = p.Reference;
            e["/Rect"] = Numbers(pdf, x1, y1, x2, y2);
            SetText(e, "/Contents", a.Contents);
            SetText(e, "/T", m.Author);
            SetText(e, "/Subj", m.Subject);
            e.SetInteger("/F", (int)a.Flags & 0xFFFF);
            string date = "D:" + a.CreationDate.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture);
            e.SetString("/M", date);
            e.SetString("/CreationDate", date);
            e["/C"] = ColorArray(pdf, m.Color);
            e.Remove("/Popup");
            if (subtype != "/Stamp") e.Remove("/AP");

            if (a is PDFRectangleAnnotation rect)
            {
                if (rect.InteriorColor != null) e["/IC"] = ColorArray(pdf, rect.InteriorColor); else e.Remove("/IC");
                e.SetReal("/CA", Math.Max(0, Math.Min(100, rect.Opacity)) / 100.0);
            }
            else if (a.Type == PDFAnnotationType.Highlight || a.Type == PDFAnnotationType.StrikeOut)
            {
                e["/QuadPoints"] = Numbers(pdf, x1, y2, x2, y2, x1, y1, x2, y1);
            }
            else if (a is PDFLineAnnotation line)
            {
                var pts = line.Points.Count >= 2 ? line.Points.Take(2).ToArray()
                    : new[] { new PointF((float)r.LLX, (float)r.LLY), new PointF((float)(r.LLX + r.Width), (float)(r.LLY + r.Height)) };
                e["/L"] = Numbers(pdf, page.OriginX + pts[0].X, page.OriginY + pts[0].Y, page.OriginX + pts[1].X, page.OriginY + pts[1].Y);
                var le = new PdfArray(pdf);
                le.Elements.Add(new PdfName("/None"));
                le.Elements.Add(new PdfName(line.EndLineStyle == PDFLineEndingStyle.OpenArrow ? "/OpenArrow" : "/None"));
                e["/LE"] = le;
            }
            else if (a.Type == PDFAnnotationType.Ink)
            {
                var inkList = new PdfArray(pdf);
                var stroke = new List<double>();
                foreach (PointF pt in m.Points.Concat(new[] { new PointF(float.NaN, float.NaN) }))
                {
                    if (float.IsNaN(pt.X))
                    {
                        if (stroke.Count > 0) inkList.Elements.Add(Numbers(pdf, stroke.ToArray()));
                        stroke.Clear();
                    }
                    else
                    {
                        stroke.Add(page.OriginX + pt.X);
                        stroke.Add(page.OriginY + pt.Y);
                    }
                }
                e["/InkList"] = inkList;
            }
            if (a is PDFStampAnnotation stamp)
            {
                string name = stamp.IconName ?? stamp.Icon.ToString();
                e.SetName("/Name", "/" + name);
                if (stamp.Appearance != null)
                {
                    var ap = new PdfDictionary(pdf);
                    ap.Elements["/N"] = ImageForm(pdf, stamp.Appearance.Image, r.Width, r.Height).Reference;
                    e["/AP"] = ap;
                }
            }
        }

        /// <summary>An appearance stream drawing the picture over the whole annotation rectangle.</summary>
        private static PdfDictionary ImageForm(PdfDocument pdf, Bitmap picture, double width, double height)
        {
            int w = picture.Width, h = picture.Height;
            var rgb = new byte[w * h * 3];
            var alpha = new byte[w * h];
            for (int y = 0; y < h; y++)
                for (int x = 0; x < w; x++)
                {
                    Color c = picture.GetPixel(x, y);
                    int i = y * w + x;
                    rgb[i * 3] = c.R; rgb[i * 3 + 1] = c.G; rgb[i * 3 + 2] = c.B;
                    alpha[i] = c.A;
                }
            PdfDictionary mask = ImageObject(pdf, w, h, "/DeviceGray", alpha);
            PdfDictionary image = ImageObject(pdf, w, h, "/DeviceRGB", rgb);
            image.Elements["/SMask"] = mask.Reference;

            var form = new PdfDictionary(pdf);
            form.Elements.SetName("/Type", "/XObject");
            form.Elements.SetName("/Subtype", "/Form");
            form.Elements["/BBox"] = Numbers(pdf, 0, 0, width, height);
            var xobjects = new PdfDictionary(pdf);
            xobjects.Elements["/Im0"] = image.Reference;
            var resources = new PdfDictionary(pdf);
            resources.Elements["/XObject"] = xobjects;
            form.Elements["/Resources"] = resources;
            form.CreateStream(Encoding.ASCII.GetBytes(string.Format(CultureInfo.InvariantCulture, "q {0} 0 0 {1} 0 0 cm /Im0 Do Q", width, height)));
            pdf.Internals.AddObject(form);
            return form;
        }

        private static PdfDictionary ImageObject(PdfDocument pdf, int width, int height, string colorSpace, byte[] samples)
        {
            var image = new PdfDictionary(pdf);
            image.Elements.SetName("/Type", "/XObject");
            image.Elements.SetName("/Subtype", "/Image");
            image.Elements.SetInteger("/Width", width);
            image.Elements.SetInteger("/Height", height);
            image.Elements.SetName("/ColorSpace", colorSpace);
            image.Elements.SetInteger("/BitsPerComponent", 8);
            image.Elements.SetName("/Filter", "/FlateDecode");
            image.CreateStream(Zlib(samples));
            pdf.Internals.AddObject(image);
            return image;
        }

        /// <summary>zlib data for /FlateDecode (header, deflate, Adler-32), written here since the packaged encoder's checksum comes out wrong under Mono.</summary>
        private static byte[] Zlib(byte[] data)
        {
            var ms = new MemoryStream();
            ms.WriteByte(0x78);
            ms.WriteByte(0x9C);
            using (var deflate = new DeflateStream(ms, CompressionLevel.Optimal, true)) deflate.Write(data, 0, data.Length);
            uint a = 1, b = 0;
            foreach (byte x in data)
            {
                a = (a + x) % 65521;
                b = (b + a) % 65521;
            }
            uint adler = (b << 16) | a;
            ms.Write(new[] { (byte)(adler >> 24), (byte)(adler >> 16), (byte)(adler >> 8), (byte)adler }, 0, 4);
            return ms.ToArray();
        }

        private static void SetText(PdfDictionary.DictionaryElements e, string key, string value)
        {
            if (value == null) e.Remove(key);
            else e[key] = new PdfString(value, PdfStringEncoding.Unicode);
        }

        private static PdfArray ColorArray(PdfDocument pdf, PDFRgbColor c)
        {
            return Numbers(pdf, c.R / 255.0, c.G / 255.0, c.B / 255.0);
        }

        private static PdfArray Numbers(PdfDocument pdf, params double[] values)
        {
            var array = new PdfArray(pdf);
            foreach (double v in values) array.Elements.Add(new PdfReal(v));
            return array;
        }
    }
}
