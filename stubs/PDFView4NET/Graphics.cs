// Stands in for O2S PDFView4NET (Graphics): rectangles, colours and text matrices in PDF user space.
using System.Drawing;

namespace O2S.Components.PDFView4NET.Graphics
{
    /// <summary>A rectangle in PDF points, lower-left corner plus size; a class, so changes reach the live annotation.</summary>
    public class PDFRectangle
    {
        public double LLX { get; set; }
        public double LLY { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }

        public PDFRectangle() { }

        public PDFRectangle(double llx, double lly, double width, double height)
        {
            LLX = llx; LLY = lly; Width = width; Height = height;
        }
    }

    /// <summary>An RGB colour with components 0-255.</summary>
    public class PDFRgbColor
    {
        internal byte R { get; }
        internal byte G { get; }
        internal byte B { get; }

        public PDFRgbColor(int r, int g, int b)
        {
            R = (byte)r; G = (byte)g; B = (byte)b;
        }

        public PDFRgbColor(Color color) : this(color.R, color.G, color.B) { }

        internal Color ToColor(int alpha = 255) => Color.FromArgb(alpha, R, G, B);
    }

    /// <summary>A text matrix; the offsets place a text run on its page.</summary>
    public class PDFMatrix
    {
        public double OffsetX { get; }
        public double OffsetY { get; }

        internal PDFMatrix(double offsetX, double offsetY)
        {
            OffsetX = offsetX; OffsetY = offsetY;
        }
    }
}
