''' <summary>
''' Each color slot has a fixed index. The hex codes in the summaries describe the colors, but
''' the enum carries only the number.
''' </summary>
Public Enum CustomColors
    ''' <summary>
    ''' None is -1, below the first slot, LayoutDefault at 0, so it can never collide with a
    ''' color index.
    ''' </summary>
    None = -1
    ''' <summary>
    ''' R=150 G=150 B=150
    ''' </summary>
    LayoutDefault = 0
    ''' <summary>
    ''' Color Code: #E4EFE7
    ''' <para>R228 G239 B231</para>
    ''' Encode Check Script:
    ''' <para>convert "#E4EFE7" to RGB converts to R228 G:239 B:231</para>
    ''' <para>convert "#E7E4EF" to RGB converts to R:231 G:228 B:239</para>
    ''' </summary>
    LayoutBackgroundVeryLight = 1
    ''' <summary>
    ''' Color Code: #A9D18E
    ''' </summary>
    LayoutOK = 2
    ''' <summary>
    ''' Color Code: #FFFF00
    ''' </summary>
    LayoutWarning = 3
    ''' <summary>
    ''' Color Code: #FF0000
    ''' </summary>
    LayoutAlarm = 4
    ''' <summary>
    ''' Color Code: #FFBF00
    ''' </summary>
    LayoutAction = 5
    ''' <summary>
    ''' Color Code: #FFBF00
    ''' </summary>
    Chartbackground = 6
    ''' <summary>
    ''' Color Code: #ffe419
    ''' </summary>
    axislabel = 7
    ''' <summary>
    ''' Color Code: #ffe419
    ''' </summary>
    Seriestext = 8
    ''' <summary>
    ''' Color Code: #ffe419
    ''' </summary>
    Tabulatortext = 9
    ''' <summary>
    ''' Color Code: #ffe419
    ''' </summary>
    seriescolor = 10
    accentBlue = 11
End Enum
