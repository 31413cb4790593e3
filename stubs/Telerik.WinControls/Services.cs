// Stands in for Telerik WinControls: the message box, the theme name service, the theme manager
// and the theme components (plain components: the stand-in draws every theme the same).
using System.ComponentModel;
using System.Windows.Forms;

namespace Telerik.WinControls
{
    /// <summary>A modal message box over its owner that returns the button the user chose.</summary>
    public static class RadMessageBox
    {
        public static DialogResult Show(IWin32Window parent, string text)
        {
            return Show(parent, text, "", MessageBoxButtons.OK, RadMessageIcon.None, MessageBoxDefaultButton.Button1);
        }

        public static DialogResult Show(IWin32Window parent, string text, string caption)
        {
            return Show(parent, text, caption, MessageBoxButtons.OK, RadMessageIcon.None, MessageBoxDefaultButton.Button1);
        }

        public static DialogResult Show(IWin32Window parent, string text, string caption, MessageBoxButtons buttons, RadMessageIcon icon)
        {
            return Show(parent, text, caption, buttons, icon, MessageBoxDefaultButton.Button1);
        }

        public static DialogResult Show(IWin32Window parent, string text, string caption, MessageBoxButtons buttons, RadMessageIcon icon, MessageBoxDefaultButton defaultButton)
        {
            MessageBoxIcon boxIcon = icon == RadMessageIcon.Info ? MessageBoxIcon.Information
                : icon == RadMessageIcon.Question ? MessageBoxIcon.Question
                : icon == RadMessageIcon.Exclamation ? MessageBoxIcon.Exclamation
                : icon == RadMessageIcon.Error ? MessageBoxIcon.Error : MessageBoxIcon.None;
            // An owner that is not on screen (not shown yet, or closed) cannot hold a modal box.
            Form owner = parent as Form;
            if (owner != null && (owner.IsDisposed || !owner.Visible)) parent = null;
            return parent == null
                ? MessageBox.Show(text, caption, buttons, boxIcon, defaultButton)
                : MessageBox.Show(parent, text, caption, buttons, boxIcon, defaultButton);
        }
    }

    /// <summary>Keeps the name of the theme applied to the whole application.</summary>
    public static class ThemeResolutionService
    {
        public static string ApplicationThemeName { get; set; }
    }

    public class RadThemeManager : Component
    {
    }
}

namespace Telerik.WinControls.Themes
{
    public class TelerikMetroTheme : Component { }
    public class TelerikMetroBlueTheme : Component { }
    public class VisualStudio2012LightTheme : Component { }
    public class VisualStudio2012DarkTheme : Component { }
    public class AquaTheme : Component { }
    public class Windows7Theme : Component { }
    public class Windows8Theme : Component { }
    public class Office2013LightTheme : Component { }
    public class Office2013DarkTheme : Component { }
}
