Partial Public Class simonHorizontalSlider
    Inherits simonSlider

#Region "Constructors"

    ''' <summary>
    ''' Slider behaviour and bound properties come from simonSlider; this only loads the horizontal
    ''' layout.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

#End Region 'Constructors

End Class
