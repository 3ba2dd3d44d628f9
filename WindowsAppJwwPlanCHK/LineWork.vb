' Holds maximum and minimum wall widths, maximum column width, the Ireko and KabeYuka flags, and a
' private MainScale value.
Partial Public Class LineWork
    Public Property MaxWallWdth As Single
    Public Property MaxClmnWdth As Single
    Public Property MinWallWdth As Single
    Public Property Ireko As Boolean
    Public Property KabeYuka As Boolean
    Dim MainScale As Double
End Class
