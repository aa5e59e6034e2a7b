''' <summary>
''' Builds reports on a memory stream or a temporary file, then reopens the saved package read-only
''' and checks its structure. Crea runs the given actions on a new generator and disposes it to
''' write the package. It then reopens a copy of the bytes, which Paragrafi and Dati read.
''' VerificaDocumento checks the single body-level section: the footer reference first, the A4 size,
''' five heading styles, and a footer with a PAGE field and one image that resolves inside the
''' footer part. LogoFooter is shared, so the logo test resets it in Finally and the other tests go
''' back to the built-in logo.
''' </summary>
Public Class DocumentTests

  ' Builds a report on a MemoryStream, disposes it and reopens the saved package.
  Friend Shared Function Crea(azioni As Action(Of WordGenerator)) As WordprocessingDocument
    Dim ms As New IO.MemoryStream()
    Dim wg As New WordGenerator(ms)
    azioni(wg)
    wg.Dispose()
    ' ToArray still works if disposing the generator closed ms, and the copy is opened read-only.
    Return WordprocessingDocument.Open(New IO.MemoryStream(ms.ToArray()), False)
  End Function

  Friend Shared Function Paragrafi(doc As WordprocessingDocument) As List(Of Paragraph)
    Return doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().ToList()
  End Function

  Friend Shared Function Dati(parte As OpenXmlPart) As Byte()
    Using dest As New IO.MemoryStream(), orig = parte.GetStream()
      orig.CopyTo(dest)
      Return dest.ToArray()
    End Using
  End Function

  Private Shared Sub VerificaDocumento(doc As WordprocessingDocument)
    Dim main = doc.MainDocumentPart
    Dim sect = main.Document.Body.Elements(Of SectionProperties)().Single()
    ' ImpostaLayoutSezione prepends the reference, so it comes before the page size and margins.
    Assert.IsType(Of FooterReference)(sect.FirstChild)
    Assert.Equal(11906UI, sect.GetFirstChild(Of PageSize)().Width.Value)
    Assert.Equal(16838UI, sect.GetFirstChild(Of PageSize)().Height.Value)
    ' The order matters: Heading1 to Heading5 come from one style for each heading level.
    Assert.Equal({"Heading1", "Heading2", "Heading3", "Heading4", "Heading5"},
                 main.StyleDefinitionsPart.Styles.Elements(Of Style)().Select(Function(s) s.StyleId.Value))

    Dim footerPart = main.GetPartById(sect.GetFirstChild(Of FooterReference)().Id)
    Dim footer = CType(footerPart, FooterPart).Footer
    Assert.Contains(footer.Descendants(Of FieldCode)(), Function(f) f.Text.Trim() = "PAGE")
    Assert.Equal(TableVerticalAlignmentValues.Center, footer.Descendants(Of TableCell)().First().TableCellProperties.TableCellVerticalAlignment.Val.Value)
    Dim blip = footer.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)().Single()
    ' The blip id is looked up in the footer part, because the relationship belongs there and not
    ' to the main part.
    Assert.IsType(Of ImagePart)(footerPart.GetPartById(blip.Embed.Value))
  End Sub

  <Fact>
  Public Sub CreaESalva_SuStreamESuFile()
    ' An empty action checks what the constructor and Dispose produce on their own.
    Using doc = Crea(Sub(wg) Return)
      VerificaDocumento(doc)
    End Using

    ' The Guid name keeps runs from colliding, and Finally deletes the file even when an assertion
    ' fails.
    Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".docx")
    Try
      Dim wg As New WordGenerator(path)
      wg.Dispose()
      Using doc = WordprocessingDocument.Open(path, False)
        VerificaDocumento(doc)
      End Using
    Finally
      IO.File.Delete(path)
    End Try
  End Sub

  <Fact>
  Public Sub LogoFooter_MetteNelFooterIlPngDato()
    Dim ms As New IO.MemoryStream()
    Dim bmp As New System.Drawing.Bitmap(20, 20)
    bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
    Dim png = ms.ToArray()

    WordGenerator.LogoFooter = Convert.ToBase64String(png)
    Try
      Using doc = Crea(Sub(wg) Return)
        Dim footerPart = doc.MainDocumentPart.FooterParts.Single()
        ' The PNG bytes are stored unchanged.
        Assert.Equal(png, Dati(footerPart.ImageParts.Single()))
        ' A square logo stays square.
        Dim estensione = footerPart.Footer.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent)().Single()
        ' The 20 × 20 logo gives equal extents, because the size is taken from the stored image.
        Assert.Equal(estensione.Cx.Value, estensione.Cy.Value)
      End Using
    Finally
      WordGenerator.LogoFooter = Nothing
    End Try
  End Sub

End Class
