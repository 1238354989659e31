using System.Windows;
using System.Windows.Media;

namespace PelroVan.WPF.Helper;
/// <summary>
/// Lets elements under a HostVisual get Loaded events and layout, although they have no normal
/// parent.
/// </summary>
public class VisualTargetPresentationSource : PresentationSource
{
    private readonly VisualTarget _VisualTarget;

    public VisualTargetPresentationSource(HostVisual hostVisual)
    {
        // The VisualTarget belongs to the thread that builds it. Create this source on the thread
        // that will own the root visual.
        this._VisualTarget = new VisualTarget(hostVisual);
    }

    public override Visual? RootVisual
    {
        get => this._VisualTarget.RootVisual;
        set
        {
            Visual? oldRoot = this._VisualTarget.RootVisual;

            // Set the root visual of the VisualTarget.  This visual will
            // now be used to visually compose the scene.
            this._VisualTarget.RootVisual = value;

            // Tell the PresentationSource that the root visual has
            // changed.  This kicks off a bunch of stuff like the
            // Loaded event.
            this.RootChanged(oldRoot, value);

            // Kickoff layout...
            if (value is UIElement rootElement)
            {
                // No parent runs layout here, so it is started by hand. Infinite space lets the
                // root take its desired size, and it is then arranged at the origin.
                rootElement.Measure(new Size(Double.PositiveInfinity, Double.PositiveInfinity));
                rootElement.Arrange(new Rect(rootElement.DesiredSize));
            }
        }
    }

    /// <summary>
    /// Implements CompositionTarget.  This is simply a pass through to the
    /// VisualTarget
    /// </summary>
    protected override CompositionTarget GetCompositionTargetCore()
    {
        return this._VisualTarget;
    }

    public override Boolean IsDisposed => false;
}
