''' <summary>
''' A form whose one property records which connection method opened it.
''' </summary>
Public Class Form2
    Public Property ConnectionType As UShort
End Class
