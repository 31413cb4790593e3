namespace solviTra.ESignature.Properties
{
    /// <summary>
    /// Images of the form: blank placeholders for the reload and show-PIN icons.
    /// </summary>
    internal class Resources
    {
        internal static System.Drawing.Bitmap reload
        {
            get { return new System.Drawing.Bitmap(16, 16); }
        }

        internal static System.Drawing.Bitmap eye
        {
            get { return new System.Drawing.Bitmap(16, 16); }
        }
    }
}
