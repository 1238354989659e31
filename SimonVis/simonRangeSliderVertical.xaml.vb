' Declares no members, so the inherited simonRangeSlider class supplies everything this type does.
Imports System.Windows.Controls
Imports System.Windows
Imports SimonGraph.SliderHelper
Imports System.Windows.Controls.Primitives
Imports MahApps.Metro.Controls
Public Class simonRangeSliderVertical
    Inherits SimonVis.simonRangeSlider
End Class
