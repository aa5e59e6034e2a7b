Imports System.Drawing

Public Class TextTests

  <Fact>
  Public Sub AggiungiTesto_FormattaIRunEApreParagrafi()
    ' Captures the font set inside the lambda so its name can be compared after the document is
    ' built.
    Dim font As Font = Nothing
    Using doc = DocumentTests.Crea(Sub(wg)
                                     wg.FontParagrafo = New Font("Arial", 11, FontStyle.Bold Or FontStyle.Italic)
                                     font = wg.FontParagrafo
                                     wg.ColoreParagrafo = Color.Red
                                     wg.AggiungiTesto("A" & vbCrLf & "B", True)
                                     wg.AggiungiTesto("C", "Courier", 7, False, False, Color.FromArgb(1, 2, 171), JustificationValues.Right)
                                   End Sub)
      Dim paragrafi = doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().Where(Function(p) p.Elements(Of Run).Any()).ToList()
      Assert.Equal(2, paragrafi.Count)

      Dim r1 = paragrafi(0).Elements(Of Run)().Single()
      Assert.Equal(font.Name, r1.RunProperties.RunFonts.Ascii.Value)
      ' An 11 pt font is written as "22" half-points.
      Assert.Equal("22", r1.RunProperties.FontSize.Val.Value)
      Assert.Equal("FF0000", r1.RunProperties.Color.Val.Value)
      Assert.NotNull(r1.RunProperties.Bold)
      Assert.NotNull(r1.RunProperties.Italic)
      ' In body text, CRLF becomes a TabChar between two Text elements. A TabChar adds no inner
      ' text, so InnerText is "AB".
      Assert.Equal({"Text", "TabChar", "Text"}, r1.ChildElements.Skip(1).Select(Function(e) e.GetType().Name))
      Assert.Equal("AB", r1.InnerText)

      Dim r2 = paragrafi(1).Elements(Of Run)().Single()
      Assert.Equal("Courier", r2.RunProperties.RunFonts.Ascii.Value)
      Assert.Equal("14", r2.RunProperties.FontSize.Val.Value)
      ' FromArgb(1, 2, 171) drops the alpha and gives hex 01, 02, AB.
      Assert.Equal("0102AB", r2.RunProperties.Color.Val.Value)
      ' With bold off, the Bold element is left out altogether rather than written as false.
      Assert.Null(r2.RunProperties.Bold)
      Assert.Equal(JustificationValues.Right, paragrafi(1).ParagraphProperties.Justification.Val.Value)
    End Using
  End Sub

  <Fact>
  Public Sub ImpostaTabStops_SostituisceGliStopDelParagrafoEValePerISeguenti()
    Using doc = DocumentTests.Crea(Sub(wg)
                                     wg.ImpostaTabStops(New CustomTabStop(3, TabStopValues.Left))
                                     ' The second call replaces the first stop. Only the
                                     ' right-aligned one survives, and it applies to both "A" and
                                     ' "B".
                                     wg.ImpostaTabStops(New CustomTabStop(2, TabStopValues.Right))
                                     wg.AggiungiTesto("A", True)
                                     wg.AggiungiTesto("B", False)
                                   End Sub)
      For Each p In doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().Where(Function(x) x.Elements(Of Run).Any())
        Dim stops = p.ParagraphProperties.Tabs.Elements(Of TabStop)().ToList()
        ' 14 stops are written. The first sits at 1134 twips, 2 cm at 567 per cm, and the other 13
        ' are left at position 0.
        Assert.Equal(14, stops.Count)
        Assert.Equal(1134, stops(0).Position.Value)
        Assert.Equal(TabStopValues.Right, stops(0).Val.Value)
        Assert.All(stops.Skip(1), Sub(t) Assert.Equal(0, t.Position.Value))
      Next
    End Using
  End Sub

  <Fact>
  Public Sub ImpostaLayoutMulticolonna_MetteLeColonneNellaSezione()
    Using doc = DocumentTests.Crea(Sub(wg)
                                     wg.ImpostaLayoutMulticolonna(1)
                                     wg.AggiungiTesto("testo", True)
                                     wg.ImpostaLayoutMulticolonna(3)
                                   End Sub)
      ' Collects only section breaks stored inside paragraph properties. Paragraphs without
      ' properties yield Nothing and are dropped.
      Dim sezioni = doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)() _
                       .Select(Function(p) p.ParagraphProperties?.GetFirstChild(Of SectionProperties)()) _
                       .Where(Function(s) s IsNot Nothing).ToList()
      Assert.Equal(2, sezioni.Count)
      ' Both breaks are continuous, so changing the column count does not start a new page.
      Assert.All(sezioni, Sub(s) Assert.Equal(SectionMarkValues.Continuous, s.GetFirstChild(Of SectionType)().Val.Value))
      ' The one-column section has no Columns element; only the three-column one writes a count.
      Assert.Null(sezioni(0).GetFirstChild(Of Columns)())
      Assert.Equal(3S, sezioni(1).GetFirstChild(Of Columns)().ColumnCount.Value)
      ' The text written after the one-column break belongs to the three-column section.
      Dim testo = doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().Single(Function(p) p.InnerText = "testo")
      ' If "testo" has no earlier paragraph, the null-conditional gives Nothing and Assert.Same
      ' fails instead of throwing.
      Assert.Same(sezioni(0), testo.PreviousSibling(Of Paragraph)()?.ParagraphProperties.GetFirstChild(Of SectionProperties)())
    End Using
  End Sub

End Class
