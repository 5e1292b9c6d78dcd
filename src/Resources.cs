using System.Drawing;

namespace EFTConnectV3.My.Resources
{
    /// <summary>
    /// The program's embedded resources. Icon1 is the tray icon, a blank placeholder image.
    /// </summary>
    internal static class Resources
    {
        internal static Icon Icon1 => new Icon(typeof(Resources).Assembly.GetManifestResourceStream("EFTConnectV3.Resources.Icon1.ico"));
    }
}
