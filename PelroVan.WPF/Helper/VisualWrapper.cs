/*
 * Lets one arbitrary Visual be placed as XAML content by hosting it as the only visual child of a
 * FrameworkElement.
 */
using System.Windows;
using System.Windows.Media;
using System.Windows.Markup;

namespace PelroVan.WPF.Helper;
[ContentProperty("Child")]
public class VisualWrapper : FrameworkElement
{
    private Visual? _Child;

    public Visual? Child
    {
        get { return this._Child; }
        set
        {
            // The old child is detached first, so a replaced visual is free to be given another
            // parent.
            if (this._Child != null)
                this.RemoveVisualChild(this._Child);

            this._Child = value;

            if (this._Child != null)
                this.AddVisualChild(this._Child);
        }
    }

    protected override Visual GetVisualChild(Int32 index)
    {
        if (this._Child != null && index == 0)
            return this._Child;
        else
            throw new ArgumentOutOfRangeException("index");
    }

    protected override Int32 VisualChildrenCount => this._Child != null ? 1 : 0;
}
