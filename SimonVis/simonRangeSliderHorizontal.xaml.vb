' Adds no members of its own, so all behavior comes from the inherited simonRangeSlider class.
Imports System.Windows.Controls
Imports System.Windows
Imports SimonGraph.SliderHelper
Imports System.Windows.Controls.Primitives
Imports MahApps.Metro.Controls

Public Class simonRangeSliderHorizontal
    Inherits SimonVis.simonRangeSlider

End Class
