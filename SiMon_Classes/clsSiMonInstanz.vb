''' <summary>
''' A SiMon program instance; InstanzTyp is the sender type in the LAN hello payload.
''' </summary>
Public Class clsSiMonInstanz
    Public Enum InstanzTyp
        _Host = 0
        _Viewer = 1
    End Enum
End Class
