// Stands in for O2S PDFView4NET (Configuration): settings shared by the page views and the renderer.
namespace O2S.Components.PDFView4NET.Configuration
{
    public static class PDFViewerConfiguration
    {
        /// <summary>Screen pixels per inch: at zoom 100 a point is ScreenResolution / 72 pixels.</summary>
        public static float ScreenResolution { get; set; } = 96;

        /// <summary>Pixels per inch of the page pictures sent to the printer.</summary>
        public static float PrintResolution { get; set; } = 150;
    }
}
