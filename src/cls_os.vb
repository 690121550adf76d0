''' <summary>
''' Facts about the operating system the program runs on.
''' </summary>
Public Class cls_os

    Public ReadOnly Property Is64BitOS() As Boolean
        Get
            Return Environment.Is64BitOperatingSystem
        End Get
    End Property

End Class
