' Holds a Word tab stop as a distance in centimetres plus an alignment, and converts that distance
' to Open XML twips.
Imports DocumentFormat.OpenXml

Public Class CustomTabStop

    Public DistanzaCM As Single = 0
    Public Tipo As DocumentFormat.OpenXml.Wordprocessing.TabStopValues = DocumentFormat.OpenXml.Wordprocessing.TabStopValues.Left

    Public Sub New()

    End Sub

    Public Sub New(distanzaCM As Single, tipo As DocumentFormat.OpenXml.Wordprocessing.TabStopValues)
        Me.DistanzaCM = distanzaCM
        Me.Tipo = tipo
    End Sub

    Public Function DistanzaInTwips()
        Return centimetriInTwip(DistanzaCM)
    End Function

    Private Function centimetriInTwip(cm As Double) As Int32Value
        Dim twipsPerCm As Double = 1440 / 2.54 'su 2.54 abbiamo 1440 twips
        ' CInt rounds to the nearest integer, so 1 cm gives 1440/2.54 ≈ 566.93, which is stored as
        ' 567 twips.
        Return New Int32Value(CInt(cm * twipsPerCm))
    End Function

End Class
