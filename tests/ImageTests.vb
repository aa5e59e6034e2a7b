Imports System.Drawing
Imports Wp = DocumentFormat.OpenXml.Drawing.Wordprocessing

Public Class ImageTests

  ''' <summary>
  ''' Builds a 200x100 bitmap with one red pixel at (3, 4). Its size and that pixel let the test
  ''' check that the embedded PNG reads back pixel for pixel.
  ''' </summary>
  Private Shared Function Immagine() As Bitmap
    Dim bmp As New Bitmap(200, 100)
    bmp.SetPixel(3, 4, Color.Red)
    Return bmp
  End Function

  <Fact>
  Public Sub AggiungiImmagine_IncorporaIlPngInCentimetri()
    Using doc = DocumentTests.Crea(Sub(wg)
                                     ' Each 200x100 bitmap keeps its 2:1 ratio, so each expected
                                     ' height is half its width. The second call gives no
                                     ' alignment, and the test expects it to come out centred.
                                     wg.AggiungiImmagine(Immagine(), 4, JustificationValues.Left)
                                     wg.AggiungiImmagine(Immagine(), 0)
                                   End Sub)
      Dim main = doc.MainDocumentPart
      Dim estensioni = main.Document.Body.Descendants(Of Wp.Extent)().ToList()
      ' 4 cm is 1440000 EMU; 0 takes the text width, 9026 twips of 635 EMU each.
      Assert.Equal({1440000L, 5731510L}, estensioni.Select(Function(e) e.Cx.Value))
      Assert.Equal({720000L, 2865755L}, estensioni.Select(Function(e) e.Cy.Value))
      Assert.Equal({JustificationValues.Left, JustificationValues.Center},
                   estensioni.Select(Function(e) e.Ancestors(Of Paragraph)().First().ParagraphProperties.Justification.Val.Value))

      ' The first Blip in the body belongs to the first image, and its Embed value is the
      ' relationship id of the image part.
      Dim blip = main.Document.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)().First()
      Dim parte = main.GetPartById(blip.Embed.Value)
      Assert.Equal("image/png", parte.ContentType)
      ' Reads the embedded part's bytes back into a Bitmap. PNG is lossless, so the red pixel must
      ' keep its exact ARGB value.
      Using letta As New Bitmap(New IO.MemoryStream(DocumentTests.Dati(parte)))
        Assert.Equal(New Size(200, 100), letta.Size)
        Assert.Equal(Color.Red.ToArgb(), letta.GetPixel(3, 4).ToArgb())
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub String64ToMemoryStream_TestoVuotoONonBase64DaNothing()
    Using wg As New WordGenerator(New IO.MemoryStream())
      ' Whitespace and text that is not Base64 are both expected to return Nothing rather than
      ' throw.
      Assert.Null(wg.String64ToMemoryStream(" "))
      Assert.Null(wg.String64ToMemoryStream("non base64!"))
      Dim ms = wg.String64ToMemoryStream(Convert.ToBase64String({1, 2, 3}))
      ' Valid input yields the decoded bytes in a stream the test expects to be read-only.
      Assert.False(ms.CanWrite)
      Assert.Equal(New Byte() {1, 2, 3}, ms.ToArray())
    End Using
  End Sub

  <Fact>
  Public Sub IncludiFile_CopiaCorpoEImmaginiRimappandoGliId()
    Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".docx")
    Try
      ' The Using block must close the generator before WordprocessingDocument.Open, because the
      ' file is opened again straight afterwards.
      Using altro As New WordGenerator(path)
        altro.AggiungiTesto("incluso", True)
        altro.AggiungiImmagine(Immagine(), 4)
      End Using
      Dim originale As Byte()
      ' Opened for editing to add an external hyperlink relationship, so that including the file
      ' also has to carry over relationships that are not images.
      Using altro = WordprocessingDocument.Open(path, True)
        originale = DocumentTests.Dati(altro.MainDocumentPart.ImageParts.Single())
        Dim rel = altro.MainDocumentPart.AddHyperlinkRelationship(New Uri("https://example.org/"), True)
        Dim link As New Hyperlink(New Run()) With {.Id = rel.Id}
        altro.MainDocumentPart.Document.Body.AppendChild(New Paragraph(link))
      End Using

      Using doc = DocumentTests.Crea(Sub(wg)
                                       wg.AggiungiImmagine(New Bitmap(10, 10), 1)
                                       wg.IncludiFile(path)
                                     End Sub)
        Dim main = doc.MainDocumentPart
        Assert.Contains(DocumentTests.Paragrafi(doc), Function(p) p.InnerText = "incluso")
        Dim blips = main.Document.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)().ToList()
        Assert.Equal(2, blips.Count)
        Assert.NotEqual(blips(0).Embed.Value, blips(1).Embed.Value)
        ' blips(1) is the included image; its part must hold exactly the bytes read from the other
        ' file.
        Assert.Equal(originale, DocumentTests.Dati(main.GetPartById(blips(1).Embed.Value)))
        ' The hyperlink's relationship is copied too; the other document's section is not.
        Dim link = main.Document.Body.Descendants(Of Hyperlink)().Single()
        Assert.Equal(New Uri("https://example.org/"), main.HyperlinkRelationships.Single(Function(h) h.Id = link.Id.Value).Uri)
        Assert.Single(main.Document.Body.Elements(Of SectionProperties)())
      End Using
    Finally
      ' Deleted in Finally, so the temporary file goes even when an assertion fails.
      IO.File.Delete(path)
    End Try
  End Sub

End Class
