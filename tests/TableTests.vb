Imports System.Drawing

Public Class TableTests

  ''' <summary>
  ''' Zero-based row, then column. ElementAt throws if either index is out of range.
  ''' </summary>
  Private Shared Function Cella(t As Table, riga As Integer, colonna As Integer) As TableCell
    Return t.Elements(Of TableRow)().ElementAt(riga).Elements(Of TableCell)().ElementAt(colonna)
  End Function

  <Fact>
  Public Sub Tabella_BordiTestiSfondiEUnioni()
    Using doc = DocumentTests.Crea(Sub(wg)
                                     ' 4 rows by 2 columns. The table takes the text width of 9026
                                     ' twips, so each cell is 9026 / 2 = 4513.
                                     Dim t = wg.AggiungiTabella(4, 2)
                                     wg.SetTestoCellaHeader(t, 0, 0, "H")
                                     wg.SetTestoCella(t, 1, 0, "a" & vbCrLf & "b")
                                     wg.SetColoreSfondoCella(t, 1, 1, Color.Red)
                                     ' Shading is set twice on the same cell. Only the second
                                     ' colour, yellow "FFFF00", should remain.
                                     wg.SetColoreSfondoCella(t, 1, 1, Color.Yellow)
                                     wg.UnisciCelleRigaTabella(t, 2, 0, 1)
                                     wg.UnisciCelleColonnaTabella(t, 0, 1, 1)
                                   End Sub)
      Dim t = doc.MainDocumentPart.Document.Body.Elements(Of Table)().Single()
      Dim tp = t.GetFirstChild(Of TableProperties)()
      Assert.Equal(TableLayoutValues.Fixed, tp.TableLayout.Type.Value)
      Assert.Equal("9026", tp.TableWidth.Width.Value)
      Assert.Equal("D3D3D3", tp.TableBorders.TopBorder.Color.Value)
      Assert.Equal("4513", Cella(t, 1, 0).TableCellProperties.TableCellWidth.Width.Value)

      Dim h = Cella(t, 0, 0)
      Assert.Equal("H", h.InnerText)
      Assert.Equal(JustificationValues.Center, h.GetFirstChild(Of Paragraph)().ParagraphProperties.Justification.Val.Value)
      Assert.Equal("F1F1F1", h.TableCellProperties.Shading.Fill.Value)

      Dim run = Cella(t, 1, 0).Descendants(Of Run)().Single()
      Assert.Equal({"Text", "Break", "Text"}, run.ChildElements.Skip(1).Select(Function(e) e.GetType().Name))
      ' "16" half-points is an 8 pt cell font.
      Assert.Equal("16", run.RunProperties.FontSize.Val.Value)
      ' Shading set twice stays one element, in schema order, and merging keeps it and the width.
      Assert.Equal({"TableCellWidth", "VerticalMerge", "Shading", "TableCellMargin"},
                   Cella(t, 1, 1).TableCellProperties.ChildElements.Select(Function(e) e.GetType().Name))
      Assert.Equal("FFFF00", Cella(t, 1, 1).TableCellProperties.Shading.Fill.Value)
      ' Cell (2, 1) still exists after the horizontal merge, marked Continue, and keeps its 4513
      ' width.
      Assert.Equal("4513", Cella(t, 2, 1).TableCellProperties.TableCellWidth.Width.Value)
      ' Every cell must start with TableCellProperties, the first child the schema allows in a
      ' cell.
      Assert.All(t.Descendants(Of TableCell)(), Sub(c) Assert.IsType(Of TableCellProperties)(c.FirstChild))

      ' Row 2 is merged across columns 0 and 1: the first cell restarts the merge and the second
      ' continues it.
      Assert.Equal({MergedCellValues.Restart, MergedCellValues.Continue},
                   {0, 1}.Select(Function(c) Cella(t, 2, c).TableCellProperties.HorizontalMerge.Val.Value))
      Assert.Equal({MergedCellValues.Restart, MergedCellValues.Continue},
                   {0, 1}.Select(Function(r) Cella(t, r, 1).TableCellProperties.VerticalMerge.Val.Value))
    End Using
  End Sub

  <Fact>
  Public Sub SetCheckCella_QuadratoSpuntatoOVuoto()
    Using doc = DocumentTests.Crea(Sub(wg)
                                     Dim t = wg.AggiungiTabella(1, 2)
                                     wg.SetCheckCella(t, 0, 0, True)
                                     wg.SetCheckCella(t, 0, 1, False)
                                     wg.AggiungiTesto("dopo", False)
                                   End Sub)
      Dim main = doc.MainDocumentPart
      Dim t = main.Document.Body.Elements(Of Table)().Single()
      ' The centre of Quad_Mark is on its cross; the centre of Quad is empty.
      Dim centri = {0, 1}.Select(Function(c)
                                   Dim blip = Cella(t, 0, c).Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)().Single()
                                   Using bmp As New Bitmap(New IO.MemoryStream(DocumentTests.Dati(main.GetPartById(blip.Embed.Value))))
                                     ' Reads the alpha of the centre pixel: 255 is opaque, as on
                                     ' the cross, and 0 is transparent, as in the empty square.
                                     Return bmp.GetPixel(7, 7).A
                                   End Using
                                 End Function).ToList()
      Assert.Equal({CByte(255), CByte(0)}, centri)
      ' Text written after the table goes into a paragraph that follows it, not into the last
      ' cell.
      Assert.Equal("dopo", t.NextSibling(Of Paragraph)().InnerText)
    End Using
  End Sub

End Class
