// Stands in for O2S PDFView4NET (Printing): prints the document's pages through System.Drawing.Printing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using O2S.Components.PDFView4NET.Configuration;
using O2S.Components.PDFView4NET.Rendering;

namespace O2S.Components.PDFView4NET.Printing
{
    public enum PageScaling { None, FitToPrintableArea }

    public class PDFPrintSettings
    {
        public PDFPrintSettings(PrinterSettings printerSettings)
        {
            PrinterSettings = printerSettings;
        }

        /// <summary>Printer, page range (PrintRange, FromPage, ToPage) and copies.</summary>
        public PrinterSettings PrinterSettings { get; }
        public PageScaling PageScaling { get; set; }
        public string DocumentName { get; set; }
    }

    internal static class PDFPrinter
    {
        internal static void Print(PDFDocument document, PDFPrintSettings settings)
        {
            PrinterSettings ps = settings.PrinterSettings;
            var pages = new List<PDFPage>();
            switch (ps.PrintRange)
            {
                case PrintRange.SomePages:
                    for (int n = Math.Max(1, ps.FromPage); n <= Math.Min(document.PageCount, ps.ToPage); n++)
                        pages.Add(document.Pages[n - 1]);
                    break;
                case PrintRange.CurrentPage:
                case PrintRange.Selection:
                    if (document.PageCount > 0) pages.Add(document.Pages[Math.Min(document.CurrentPage, document.PageCount - 1)]);
                    break;
                default:
                    pages.AddRange(document.Pages);
                    break;
            }
            if (pages.Count == 0) return;

            // With no printer installed Mono refuses every PrintDocument: the pages are drawn as for a print, onto no paper.
            if (!ps.IsValid)
            {
                foreach (PDFPage page in pages)
                    PDFPageRenderer.RenderPage(page, PDFViewerConfiguration.PrintResolution / 72f, true).Dispose();
                return;
            }

            // The spooler makes the copies that PrinterSettings.Copies asks for.
            using (var job = new PrintDocument { PrinterSettings = ps, DocumentName = settings.DocumentName ?? "" })
            {
                int next = 0;
                job.QueryPageSettings += (s, e) =>
                {
                    SizeF size = PDFPageRenderer.DisplaySize(pages[next], 1);
                    e.PageSettings.Landscape = size.Width > size.Height;
                };
                job.PrintPage += (s, e) =>
                {
                    PDFPage page = pages[next++];
                    float scale = PDFViewerConfiguration.PrintResolution / 72f;
                    using (Bitmap picture = PDFPageRenderer.RenderPage(page, scale, true))
                    {
                        // Graphics units are hundredths of an inch.
                        SizeF natural = PDFPageRenderer.DisplaySize(page, 100f / 72f);
                        RectangleF area = e.PageSettings.PrintableArea;
                        if (e.PageSettings.Landscape) area = new RectangleF(area.Y, area.X, area.Height, area.Width);
                        area.Offset(-e.PageSettings.HardMarginX, -e.PageSettings.HardMarginY);
                        // Mono gives no printable area: the whole sheet is used then.
                        if (area.Width <= 0 || area.Height <= 0) area = e.PageBounds;
                        float factor = settings.PageScaling == PageScaling.FitToPrintableArea
                            ? Math.Min(area.Width / natural.Width, area.Height / natural.Height) : 1f;
                        var target = new RectangleF(area.X, area.Y, natural.Width * factor, natural.Height * factor);
                        if (settings.PageScaling == PageScaling.FitToPrintableArea)
                            target.Offset((area.Width - target.Width) / 2, (area.Height - target.Height) / 2);
                        e.Graphics.DrawImage(picture, target);
                    }
                    e.HasMorePages = next < pages.Count;
                };
                job.Print();
            }
        }
    }
}
