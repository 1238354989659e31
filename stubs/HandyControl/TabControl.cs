// Stand-in for HandyControl's TabControl: the WPF TabControl, under HandyControl's XAML namespace.
using System.Windows.Markup;

[assembly: XmlnsDefinition("https://handyorg.github.io/handycontrol", "HandyControl.Controls")]
[assembly: XmlnsPrefix("https://handyorg.github.io/handycontrol", "hc")]

namespace HandyControl.Controls
{
    public class TabControl : System.Windows.Controls.TabControl
    {
    }
}
