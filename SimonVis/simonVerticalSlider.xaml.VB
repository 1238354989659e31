Public Class simonVerticalSlider
    Inherits simonSlider

End Class
