Imports System.Drawing

Public Class StructureTests

  <Fact>
  Public Sub NuovaPagina_InterrompeEContinuaNelloStessoParagrafo()
    Using doc = DocumentTests.Crea(Sub(wg)
                                     wg.NuovaPagina()
                                     wg.AggiungiTesto("dopo", False)
                                   End Sub)
      ' The break and the following text sit in the same last paragraph, so the page break does
      ' not start a new paragraph.
      Dim p = DocumentTests.Paragrafi(doc).Last()
      Assert.Equal(BreakValues.Page, p.Descendants(Of Break)().Single().Type.Value)
      Assert.Equal("dopo", p.InnerText)
    End Using
  End Sub

  <Fact>
  Public Sub AggiungiSezione_TitoloMaiuscoloCentratoDopoLeRigheVuote()
    Using doc = DocumentTests.Crea(Sub(wg) wg.AggiungiSezione("Titolo", True, True, True, "Sotto"))
      Dim p = DocumentTests.Paragrafi(doc)
      ' A4 height 841.9 pt x (33 / 100) / 36 pt gives 8 blank lines, the first after the break.
      Assert.Equal(BreakValues.Page, p(1).Descendants(Of Break)().Single().Type.Value)
      ' p(1) to p(8) are the 8 blank lines, the first carrying the page break, so the title lands
      ' at p(9).
      Assert.All(p.Skip(1).Take(8), Sub(x) Assert.Equal("", x.InnerText))
      Assert.Equal("TITOLO", p(9).InnerText)
      Assert.Equal("Heading1", p(9).ParagraphProperties.ParagraphStyleId.Val.Value)
      Assert.Equal(JustificationValues.Center, p(9).ParagraphProperties.Justification.Val.Value)
      ' Font size is in half-points, so "72" is 36 pt, the same line height used to count the
      ' blank lines.
      Assert.Equal("72", p(9).Descendants(Of FontSize)().First().Val.Value)
      Assert.Equal("Sotto", p(10).InnerText)
      Assert.Equal(JustificationValues.Center, p(10).ParagraphProperties.Justification.Val.Value)
      Assert.Equal(BreakValues.Page, p.Last().Descendants(Of Break)().Single().Type.Value)
    End Using
  End Sub

  <Fact>
  Public Sub AggiungiSezione_SenzaPosizioneNeSegnalibro()
    ' With posPercent 0 no blank lines come before the title, so it is the first paragraph. With
    ' these flags it gets no style id, and only two paragraphs exist in all.
    Using doc = DocumentTests.Crea(Sub(wg) wg.AggiungiSezione("titolo", False, False, False, posPercent:=0))
      Dim p = DocumentTests.Paragrafi(doc)
      Assert.Equal("TITOLO", p(0).InnerText)
      Assert.Null(p(0).ParagraphProperties.ParagraphStyleId)
      Assert.Equal(2, p.Count)
    End Using
  End Sub

  <Fact>
  Public Sub Capitoli_UsanoGliStiliHeadingEMantengonoLAllineamento()
    Using doc = DocumentTests.Crea(Sub(wg)
                                     wg.coloreCapitolo = Color.Red
                                     wg.AggiungiCapitolo("C", True, True)
                                     wg.AggiungiSottoCapitolo("S", True, True)
                                     wg.AggiungiSottoSottoCapitolo("SS", True, True)
                                   End Sub)
      ' Blank paragraphs are filtered out, so titoli holds only the three headings in call order.
      Dim titoli = DocumentTests.Paragrafi(doc).Where(Function(p) p.InnerText <> "").ToList()
      Assert.Equal({"C", "S", "SS"}, titoli.Select(Function(p) p.InnerText))
      Assert.Equal({"Heading2", "Heading3", "Heading4"}, titoli.Select(Function(p) p.ParagraphProperties.ParagraphStyleId.Val.Value))
      Assert.Equal(JustificationValues.Center, titoli(0).ParagraphProperties.Justification.Val.Value)
      Dim run = titoli(0).Elements(Of Run)().First()
      ' The colour is written as RGB hex without alpha, so Color.Red becomes "FF0000". "40"
      ' half-points is 20 pt.
      Assert.Equal("FF0000", run.RunProperties.Color.Val.Value)
      Assert.Equal("40", run.RunProperties.FontSize.Val.Value)
    End Using
  End Sub

  <Fact>
  Public Sub AggiungiTOC_CampoTraInterruzioniDiSezioneEAggiornatoAllApertura()
    Using doc = DocumentTests.Crea(Sub(wg) wg.AggiungiTOC(False, False))
      Dim sdt = doc.MainDocumentPart.Document.Body.Elements(Of SdtBlock)().Single()
      Assert.Contains("TOC \o", sdt.InnerText)
      Assert.IsType(Of SdtContentBlock)(sdt.ChildElements.Single())
      ' Treats an element holding SectionProperties as a section break. The TOC must have one
      ' somewhere before it and one directly after it, which puts it in a section of its own.
      Dim interruzione As Func(Of DocumentFormat.OpenXml.OpenXmlElement, Boolean) = Function(e) e.Descendants(Of SectionProperties)().Any()
      Assert.True(sdt.ElementsBefore().Any(interruzione))
      Assert.True(interruzione(sdt.NextSibling()))
      ' UpdateFieldsOnOpen is expected to be true, so Word rebuilds the TOC field contents when
      ' the document is opened.
      Assert.True(doc.MainDocumentPart.DocumentSettingsPart.Settings.GetFirstChild(Of UpdateFieldsOnOpen)().Val.Value)
    End Using
  End Sub

  <Fact>
  Public Sub LarghezzaPagina_A4ConESenzaMargini()
    Dim ms As New IO.MemoryStream()
    Using wg As New WordGenerator(ms)
      ' 11906 twips is the A4 width, 210 mm. Without margins it drops to 9026, taking 2880 twips,
      ' or 1440 on each side.
      Assert.Equal(11906L, wg.GetLarghezzaPaginaInTwips())
      Assert.Equal(9026L, wg.GetLarghezzaPaginaInTwips(True))
      ' At about 567 twips per cm, 9026 twips is 15.92 cm, compared here to 2 decimal places.
      Assert.Equal(15.92, wg.TwipsToCentimeters(9026), 2)
    End Using
  End Sub

End Class
