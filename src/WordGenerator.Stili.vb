' Adds one custom paragraph style to the styles part, with id and name set to Heading plus num + 1
' and outline level set to num; for example, num 0 gives Heading1 at outline level 0, the top
' level of a table of contents. AggiungiSegnalibro applies these ids by name.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Partial Public Class WordGenerator

  Private Shared Sub CreaStileParagrafo(StylePart As StyleDefinitionsPart, num As Integer)
    Dim uniqueID As String
    Dim stili As Styles
    Dim s As Style
    Dim sn As StyleName
    Dim sp As StyleParagraphProperties
    Dim ol As OutlineLevel
    Dim sr As StyleRunProperties


    uniqueID = "Heading" & (num + 1).ToString

    stili = StylePart.Styles

    ' Creo il nuovo stile
    s = New Style() With {.StyleId = uniqueID, .CustomStyle = True}

    sn = New StyleName() With {.Val = uniqueID}
    s.Append(sn)

    sp = New StyleParagraphProperties()

    ol = New OutlineLevel() With {.Val = num}
    sp.Append(ol)
    s.Append(sp)

    ' informazioni RUN
    sr = New StyleRunProperties()
    s.Append(sr)

    stili.Append(s)
  End Sub

End Class
