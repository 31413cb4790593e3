// Stands in for O2S PDFView4NET (Text): text search results; the page text with its positions comes from PdfPig.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using O2S.Components.PDFView4NET.Graphics;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Core;

namespace O2S.Components.PDFView4NET.Text
{
    public enum PDFHighlightSearchResultsMode { HighlightCurrentPage }

    public class PDFSearchTextResultCollection : ReadOnlyCollection<PDFSearchTextResult>
    {
        internal PDFSearchTextResultCollection(IList<PDFSearchTextResult> list) : base(list) { }
    }

    /// <summary>One occurrence of the searched text on a page.</summary>
    public class PDFSearchTextResult
    {
        internal PDFSearchTextResult(int pageIndex, RectangleF bounds, PDFTextRun run)
        {
            PageIndex = pageIndex;
            Bounds = bounds;
            TextRuns = new ReadOnlyCollection<PDFTextRun>(new[] { run });
        }

        public ReadOnlyCollection<PDFTextRun> TextRuns { get; }

        internal int PageIndex { get; }

        /// <summary>Area of the hit in the page's unrotated user space (points, origin lower left).</summary>
        internal RectangleF Bounds { get; }
    }

    public class PDFTextRun
    {
        internal PDFTextRun(PDFMatrix matrix)
        {
            TextMatrix = matrix;
        }

        public PDFMatrix TextMatrix { get; }
    }

    internal static class TextSearch
    {
        /// <summary>A page's text, with a space put in where letters stand apart; Map[i] is the letter behind character i (-1 for such a space).</summary>
        private class PageText
        {
            internal readonly System.Text.StringBuilder Text = new System.Text.StringBuilder();
            internal readonly List<int> Map = new List<int>();
            internal RectangleF[] Boxes;
            internal PointF[] Origins;
        }

        private static readonly ConditionalWeakTable<PDFPage, PageText> Texts = new ConditionalWeakTable<PDFPage, PageText>();

        internal static PDFSearchTextResultCollection Find(PDFPage page, string text)
        {
            var results = new List<PDFSearchTextResult>();
            if (string.IsNullOrEmpty(text) || page.Document.Bytes == null)
                return new PDFSearchTextResultCollection(results);

            PageText pageText = Texts.GetValue(page, Read);
            string all = pageText.Text.ToString();
            CompareInfo compare = CultureInfo.CurrentCulture.CompareInfo;
            int start = 0;
            while (start < all.Length)
            {
                int at = compare.IndexOf(all, text, start, CompareOptions.IgnoreCase);
                if (at < 0) break;
                RectangleF bounds = RectangleF.Empty;
                int first = -1;
                for (int k = at; k < Math.Min(at + text.Length, all.Length); k++)
                {
                    int letter = pageText.Map[k];
                    if (letter < 0) continue;
                    if (first < 0) first = letter;
                    bounds = bounds.IsEmpty ? pageText.Boxes[letter] : RectangleF.Union(bounds, pageText.Boxes[letter]);
                }
                if (first >= 0)
                {
                    PointF origin = pageText.Origins[first];
                    var run = new PDFTextRun(new PDFMatrix(origin.X, origin.Y));
                    results.Add(new PDFSearchTextResult(page.Index, bounds, run));
                }
                start = at + Math.Max(1, text.Length);
            }
            return new PDFSearchTextResultCollection(results);
        }

        private static PageText Read(PDFPage page)
        {
            Page pigPage = page.Document.TextDocument.GetPage(page.Index + 1);
            IReadOnlyList<Letter> letters = pigPage.Letters;
            var result = new PageText
            {
                Boxes = letters.Select(l => ToUserSpace(page, pigPage, l.BoundingBox)).ToArray(),
                Origins = letters.Select(l => ToUserSpace(page, pigPage, l.StartBaseLine)).ToArray()
            };
            for (int i = 0; i < letters.Count; i++)
            {
                if (i > 0 && NeedsSpace(letters[i - 1], letters[i]))
                {
                    result.Text.Append(' ');
                    result.Map.Add(-1);
                }
                foreach (char c in letters[i].Value)
                {
                    result.Text.Append(c);
                    result.Map.Add(i);
                }
            }
            return result;
        }

        private static bool NeedsSpace(Letter previous, Letter next)
        {
            if (string.IsNullOrWhiteSpace(previous.Value) || string.IsNullOrWhiteSpace(next.Value)) return false;
            double dx = next.StartBaseLine.X - previous.EndBaseLine.X, dy = next.StartBaseLine.Y - previous.EndBaseLine.Y;
            return Math.Sqrt(dx * dx + dy * dy) > Math.Max(1.0, previous.PointSize * 0.2);
        }

        /// <summary>PdfPig gives positions on the page as shown (after /Rotate); the model keeps the unrotated page.</summary>
        private static PointF ToUserSpace(PDFPage page, Page pigPage, PdfPoint p)
        {
            double x = p.X - pigPage.MediaBox.Bounds.Left, y = p.Y - pigPage.MediaBox.Bounds.Bottom;
            switch ((int)page.OriginalRotation)
            {
                case 90: return new PointF((float)(page.Width - y), (float)x);
                case 180: return new PointF((float)(page.Width - x), (float)(page.Height - y));
                case 270: return new PointF((float)y, (float)(page.Height - x));
                default: return new PointF((float)x, (float)y);
            }
        }

        private static RectangleF ToUserSpace(PDFPage page, Page pigPage, PdfRectangle r)
        {
            PointF a = ToUserSpace(page, pigPage, new PdfPoint(r.Left, r.Bottom));
            PointF b = ToUserSpace(page, pigPage, new PdfPoint(r.Right, r.Top));
            return RectangleF.FromLTRB(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y));
        }
    }
}
