' Merges the body of another docx into this document and builds tables, with helpers that fill,
' shade, check and merge their cells, plus the page footer. IncludiFile first copies the source's
' images to build a map from old to new relationship ids. It then clones each body element, remaps
' its other relationship ids and then its image ids, and appends it to the shared body.
' AggiungiTabella appends a fixed-layout table sized from the page width and returns it; the cell
' helpers then address cells of that Table by zero-based row and column index. CreaFooter creates
' the footer part under the id that the section's footer reference names, and fills it with a
' borderless two-cell table holding a PAGE field and a logo.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports IO = System.IO

Partial Public Class WordGenerator

#Region "IncludiFile"

  'Include nel documento corrente il contenuto di un altro file docx
  Public Sub IncludiFile(nomeFile As String)
    ' Opened read-only and closed at the end of the Using, so everything needed from it is cloned
    ' or attached to this document before then.
    Using origine As WordprocessingDocument = WordprocessingDocument.Open(nomeFile, False)
      Dim parteOrigine As MainDocumentPart = origine.MainDocumentPart

      ' Source styles are taken only when this document has none; otherwise the style ids in the
      ' copied paragraphs resolve against this document's own styles, such as the Heading styles
      ' created at start-up.
      If docPart.StyleDefinitionsPart Is Nothing Then
        docPart.AddPart(parteOrigine.StyleDefinitionsPart)
      End If

      ' Maps a source relationship id to the id of the matching image part created here; the image
      ' loop fills it and both later loops read it to tell image ids apart.
      Dim mappaImmagini As New Dictionary(Of String, String)()
      ' Maps a source relationship id to the id used here for hyperlinks, external targets and
      ' other parts; each id is resolved once and reused for every later reference, in this
      ' element or any later one.
      Dim mappaRelazioni As New Dictionary(Of String, String)()
      Dim corpoOrigine As Wordprocessing.Body

      'Copio le immagini e mi salvo la corrispondenza degli id
      For Each imgOrigine As DocumentFormat.OpenXml.Packaging.ImagePart In parteOrigine.ImageParts
        ' Images are copied here; the other relationships of the copied content are copied below.
        Dim imgNuova As DocumentFormat.OpenXml.Packaging.ImagePart = docPart.AddImagePart(imgOrigine.ContentType)
        Dim idOrigine, idNuovo As String

        ' Raw bytes are copied as they are, and the new part keeps the source content type, so the
        ' image is not re-encoded.
        Using streamOrigine As IO.Stream = imgOrigine.GetStream()
          Using streamNuovo As IO.Stream = imgNuova.GetStream()
            streamOrigine.CopyTo(streamNuovo)
          End Using
        End Using

        ' Both ids are recorded: for example, if source rId5 becomes rId9 here, every r:embed of
        ' rId5 in the copied body is rewritten to rId9 below.
        idOrigine = parteOrigine.GetIdOfPart(imgOrigine)
        idNuovo = docPart.GetIdOfPart(imgNuova)
        mappaImmagini.Add(idOrigine, idNuovo)
      Next

      'Copio gli elementi aggiornando i riferimenti alle immagini
      corpoOrigine = parteOrigine.Document.Body
      ' Top-level children of the source body are appended in source order.
      For Each elemento As OpenXmlElement In corpoOrigine.Elements()
        ' The source's body-level section is not copied; this document keeps its own.
        If TypeOf elemento Is SectionProperties Then Continue For
        ' CloneNode(True) copies the whole subtree, so the remapping below edits only the copy and
        ' leaves the source tree untouched.
        Dim copia As OpenXmlElement = elemento.CloneNode(True)
        ' Descendants is lazy, so these blips are enumerated only after the attribute loop has run
        ' on this copy.
        Dim blips As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Blip) = copia.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)()

        ' Hyperlinks, external targets and other parts (charts, headers) referenced by the copy get
        ' a relationship here, and their ids are remapped. Image ids are remapped below.
        For Each nodo As OpenXmlElement In copia.Descendants().Prepend(copia).ToList()
          ' Every node of the copy is scanned, the copied element itself included through Prepend;
          ' ToList fixes the node list before any attribute is rewritten.
          For Each attributo As OpenXmlAttribute In nodo.GetAttributes()
            Dim id As String = attributo.Value
            ' Only attributes in the relationships namespace, such as r:id and r:embed, are
            ' touched; image ids are skipped here because the blip loop remaps them.
            If attributo.NamespaceUri <> "http://schemas.openxmlformats.org/officeDocument/2006/relationships" OrElse mappaImmagini.ContainsKey(id) Then Continue For
            ' The lookup order is hyperlink, then external relationship, then part; the first
            ' match decides how the id is recreated here.
            If Not mappaRelazioni.ContainsKey(id) Then
              Dim link As HyperlinkRelationship = parteOrigine.HyperlinkRelationships.FirstOrDefault(Function(h) h.Id = id)
              Dim esterna As ExternalRelationship = parteOrigine.ExternalRelationships.FirstOrDefault(Function(r) r.Id = id)
              Dim parte As IdPartPair = parteOrigine.Parts.FirstOrDefault(Function(p) p.RelationshipId = id)
              If link IsNot Nothing Then
                ' Keeps the source URI and whether it is external; the new id is issued by this
                ' document's main part.
                mappaRelazioni.Add(id, docPart.AddHyperlinkRelationship(link.Uri, link.IsExternal).Id)
              ElseIf esterna IsNot Nothing Then
                mappaRelazioni.Add(id, docPart.AddExternalRelationship(esterna.RelationshipType, esterna.Uri).Id)
              ElseIf parte IsNot Nothing Then
                ' The source part is added to this main part, and the id it receives here is
                ' stored.
                mappaRelazioni.Add(id, docPart.GetIdOfPart(docPart.AddPart(parte.OpenXmlPart)))
              Else
                ' An id found nowhere in the source maps to itself, so the attribute keeps its
                ' value.
                mappaRelazioni.Add(id, id)
              End If
            End If
            ' SetAttribute with the same prefix, local name and namespace replaces the value; for
            ' example, a hyperlink r:id of rId7 becomes whatever id AddHyperlinkRelationship
            ' returned here.
            nodo.SetAttribute(New OpenXmlAttribute(attributo.Prefix, attributo.LocalName, attributo.NamespaceUri, mappaRelazioni(id)))
          Next
        Next

        For Each blip As DocumentFormat.OpenXml.Drawing.Blip In blips
          ' A linked picture has no embedded image.
          If blip.Embed Is Nothing Then Continue For
          Dim idEmbed As String = blip.Embed.Value
          ' Ids absent from the image map are left as they are.
          If mappaImmagini.ContainsKey(idEmbed) Then
            blip.Embed.Value = mappaImmagini(idEmbed)
          End If
        Next

        ' Appended at the end of the shared body; LastParagraph is not changed here.
        body.AppendChild(copia)
      Next
    End Using
  End Sub
#End Region

#Region "Tabella"

  ''' <summary>
  ''' Builds the footer part and its content in one go: a one-row, two-cell table with the page
  ''' number in the left cell and the logo right-aligned in the right cell.
  ''' </summary>
  Public Sub CreaFooter(mainPart As MainDocumentPart)
    'Dato che per ora il footer è molto semplice non creo una API apposita
    'Preparo il footer con all'interno il logo e il numero di pagina

    'Fonte: https://stackoverflow.com/questions/24366530/inserting-page-number-using-openxml
    Dim footerPart As FooterPart
    Dim imgPart As DocumentFormat.OpenXml.Packaging.ImagePart
    Dim strmImg As IO.MemoryStream
    Dim dimensioniLogo As System.Drawing.Size
    Dim footer As Footer
    Dim tabella As Table
    Dim tp As TableProperties
    Dim trMain As TableRow
    Dim tc, tc2 As TableCell
    Dim pr, prImg As Paragraph
    Dim rProv As Run

    ' rId2 is the id that ImpostaLayoutSezione writes in the section's FooterReference; changing
    ' one without the other leaves the section pointing at no footer.
    footerPart = mainPart.AddNewPart(Of FooterPart)("rId2")

    footer = New Footer()

    'Footer ha solo una tabella invisibile con il numero pagina e il logo

    'Creo la tabella
    tabella = New Table()

    ' A width of 5000 with the Pct type is counted in fiftieths of a percent, so the table spans
    ' 100% of the text width; with every border set to None the table stays invisible.
    tp = New TableProperties(
                New TableWidth() With {.Width = "5000", .Type = TableWidthUnitValues.Pct},
                New TableBorders(
                                New TopBorder() With {.Val = BorderValues.None},
                                New LeftBorder() With {.Val = BorderValues.None},
                                New BottomBorder() With {.Val = BorderValues.None},
                                New RightBorder() With {.Val = BorderValues.None},
                                New InsideHorizontalBorder() With {.Val = BorderValues.None},
                                New InsideVerticalBorder() With {.Val = BorderValues.None}
                                )
                )
    tabella.Append(tp)

    'La tabella ha un'unica riga
    trMain = New TableRow()

    'La prima cella contiene il numero pagina
    tc = New TableCell()

    ' Vertical centring lines the page number up with the taller logo in the next cell.
    tc.Append(New TableCellProperties(New TableCellVerticalAlignment() With {.Val = TableVerticalAlignmentValues.Center}))
    pr = New Paragraph()

    rProv = New Run()
    ' Size 14 is in half-points, so the page number is 7 pt.
    rProv.Append(New RunProperties(New RunFonts() With {.Ascii = "Calibri"},
                                   New FontSize() With {.Val = "14"}))
    ' Begin, code, Separate, result and End make up a complex field: " PAGE " is the instruction,
    ' and "Pag." is the result shown until the field is updated.
    rProv.Append(New FieldChar() With {.FieldCharType = FieldCharValues.Begin})
    rProv.Append(New FieldCode() With {.Text = " PAGE "})
    rProv.Append(New FieldChar() With {.FieldCharType = FieldCharValues.Separate})
    rProv.Append(New Text("Pag."))
    rProv.Append(New FieldChar() With {.FieldCharType = FieldCharValues.End})

    pr.Append(rProv)
    tc.Append(pr)

    'La seconda cella contiene il logo
    tc2 = New TableCell()

    prImg = New Paragraph()
    prImg.ParagraphProperties = New ParagraphProperties(
                            New Justification() With {.Val = JustificationValues.Right}
                            )

    'Il logo va aggiunto al pacchetto del docx
    imgPart = footerPart.AddImagePart(DocumentFormat.OpenXml.Packaging.ImagePartType.Png)

    ' A blank LogoFooter falls back to the built-in resource saved as PNG; otherwise the base64
    ' string is decoded and its bytes are stored as they are.
    If String.IsNullOrWhiteSpace(LogoFooter) Then
      strmImg = ImageToMemoryStream(My.Resources.logo_white2)
    Else
      strmImg = String64ToMemoryStream(LogoFooter)
    End If

    ' FeedData reads the stream to its end, which is why it is rewound before being read again to
    ' measure the logo.
    imgPart.FeedData(strmImg)
    ' The logo is sized from the image stored, the built-in one or LogoFooter.
    strmImg.Seek(0, IO.SeekOrigin.Begin)
    Using logo As System.Drawing.Image = System.Drawing.Image.FromStream(strmImg)
      dimensioniLogo = logo.Size
    End Using
    ' The part already holds its own copy of the data, so the stream can be disposed once the logo
    ' is measured.
    strmImg.Dispose()

    ' The logo is 2.5 cm wide and its height follows the aspect ratio; for example, a 200×80 pixel
    ' logo gives 1 cm, which is 900000 by 360000 EMU.
    AggiungiImmagine(footerPart.GetIdOfPart(imgPart), 2.5F, dimensioniLogo, JustificationValues.Right, prImg)

    tc2.Append(prImg)

    trMain.Append(tc)
    trMain.Append(tc2)
    tabella.Append(trMain)

    'Applico la tabella al footer
    footer.Append(tabella)
    footerPart.Footer = footer

  End Sub

  ''' <summary>
  ''' Appends a table of equal fixed-width columns at the end of the body and returns it for the
  ''' SetTestoCella family; an empty paragraph is opened after it so later text lands below the
  ''' table.
  ''' </summary>
  Public Function AggiungiTabella(righe As Integer, colonne As Integer, Optional larghezzaInCM As Single = 0) As Table
    Dim tabella As New Table()
    Dim larghezza As Long
    Dim larghezzaColonna As Long
    Dim coloreBordo As String
    Dim tp As TableProperties
    Dim tr As TableRow
    Dim tc As TableCell
    Dim tcp As TableCellProperties

    ' Zero or a negative value means the page's text width, read from the body-level section: on
    ' A4 with 1440-twip margins that is 11906 − 2880 = 9026 twips; otherwise, for example, 12 cm
    ' gives 6803 twips.
    If larghezzaInCM <= 0 Then
      larghezza = GetLarghezzaPaginaInTwips(True)
    Else
      larghezza = CentimetersToTwips(larghezzaInCM)
    End If
    ' Integer division drops the remainder: 9026 \ 3 = 3008 twips per column, 2 twips short of the
    ' table width; colonne must be at least 1, because \ by zero throws.
    larghezzaColonna = larghezza \ colonne

    coloreBordo = ColorToHex(Tabelle_ColoreBordo)

    ' Border Size is in eighths of a point, so 4 draws half-point lines on every edge; the Fixed
    ' layout keeps the column widths set on each cell.
    tp = New TableProperties(
                New TableBorders(
                                New TopBorder() With {.Val = BorderValues.Single, .Size = 4UI, .Color = coloreBordo},
                                New BottomBorder() With {.Val = BorderValues.Single, .Size = 4UI, .Color = coloreBordo},
                                New LeftBorder() With {.Val = BorderValues.Single, .Size = 4UI, .Color = coloreBordo},
                                New RightBorder() With {.Val = BorderValues.Single, .Size = 4UI, .Color = coloreBordo},
                                New InsideHorizontalBorder() With {.Val = BorderValues.Single, .Size = 4UI, .Color = coloreBordo},
                                New InsideVerticalBorder() With {.Val = BorderValues.Single, .Size = 4UI, .Color = coloreBordo}
                                ),
                New TableWidth() With {.Width = CStr(larghezza), .Type = TableWidthUnitValues.Dxa},
                New TableJustification() With {.Val = TableRowAlignmentValues.Center},
                New TableCellMarginDefault(
                                New TopMargin() With {.Width = "", .Type = TableWidthUnitValues.Dxa},
                                New StartMargin() With {.Width = "", .Type = TableWidthUnitValues.Dxa},
                                New BottomMargin() With {.Width = "", .Type = TableWidthUnitValues.Dxa},
                                New EndMargin() With {.Width = "", .Type = TableWidthUnitValues.Dxa}
                                ),
                New TableLayout() With {.Type = TableLayoutValues.Fixed},
                New TableStyle() With {.Val = ""}
                )
    tabella.AppendChild(tp)

    ' With righe or colonne at 0 or below, the loops do nothing and an empty table is appended.
    For riga As Integer = 0 To righe - 1
      tr = New TableRow()

      For colonna As Integer = 0 To colonne - 1
        ' Each cell starts with a paragraph holding an empty run, because a table cell must end in
        ' a paragraph.
        tc = New TableCell(New Paragraph(New Run(New Text(""))))

        tcp = New TableCellProperties(
                New TableCellWidth() With {.Type = TableWidthUnitValues.Dxa, .Width = CStr(larghezzaColonna)},
                New TableCellMargin(
                                New TopMargin() With {.Width = "", .Type = TableWidthUnitValues.Dxa},
                                New StartMargin() With {.Width = "", .Type = TableWidthUnitValues.Dxa},
                                New BottomMargin() With {.Width = "", .Type = TableWidthUnitValues.Dxa},
                                New EndMargin() With {.Width = "", .Type = TableWidthUnitValues.Dxa}
                                )
                )
        ' Prepended so the cell properties come before the paragraph, as the schema orders them.
        tc.PrependChild(tcp)

        tr.AppendChild(tc)
      Next

      tabella.AppendChild(tr)
    Next

    ' The table goes after the current LastParagraph, which stays before it.
    body.AppendChild(tabella)
    ' The empty text lands in the paragraph before the table; nuovaRiga then opens a new paragraph
    ' after the table and makes it LastParagraph.
    AggiungiTesto("", True)

    Return tabella
  End Function

  ''' <summary>
  ''' Replaces a cell's text with one paragraph in the Tabelle_Font face and size; width, shading
  ''' and merges survive because only paragraphs are removed.
  ''' </summary>
  Public Sub SetTestoCella(tabella As Table, riga As Integer, colonna As Integer, testo As String, Optional justification As JustificationValues = Nothing)
    If justification = Nothing Then
      justification = JustificationValues.Left
    End If
    ' Rows and cells are indexed from zero; an index beyond the table makes ElementAt throw
    ' ArgumentOutOfRangeException.
    Dim cell As TableCell = tabella.Elements(Of TableRow)().ElementAt(riga).Elements(Of TableCell)().ElementAt(colonna)


    Dim rCella As Run
    Dim rProCella As RunProperties
    Dim rFontCella As RunFonts
    Dim fontSizeCella As FontSize
    Dim curText() As String
    Dim pCella As Paragraph
    Dim ctrText As Integer
    Dim maxText As Integer

    'Elimino tutto il contenuto nella cella
    cell.RemoveAllChildren(Of Paragraph)()

    rCella = New Run()

    rProCella = New RunProperties
    rFontCella = New RunFonts() With {
             .Ascii = Tabelle_Font.Name,
             .HighAnsi = Tabelle_Font.Name
         }
    rProCella.Append(rFontCella)

    fontSizeCella = New FontSize()
    ' Half-points: the default 8 pt table font is stored as 16.
    fontSizeCella.Val = Tabelle_Font.Size * 2
    rProCella.Append(fontSizeCella)

    'Importazione delle proprietà
    rCella.Append(rProCella)

    ' Each Environment.NewLine becomes a line break inside the same paragraph: "a" + NewLine + "b"
    ' gives Text a, Break, Text b, and a trailing NewLine leaves an empty Text after the last
    ' Break.
    If testo.Contains(Environment.NewLine) Then
      'Più righe
      curText = testo.Split(Environment.NewLine, StringSplitOptions.None)

      maxText = curText.Count - 1

      For ctrText = 0 To maxText
        rCella.Append(New Text(curText(ctrText)) With {.Space = SpaceProcessingModeValues.Preserve})

        If ctrText < curText.Count - 1 Then
          rCella.Append(New Break)
        End If
      Next
    Else
      'Unica riga
      rCella.Append(New Text(testo) With {.Space = SpaceProcessingModeValues.Preserve})
    End If


    pCella = New Paragraph(rCella) _
                    With {.ParagraphProperties = New ParagraphProperties(
                                                                         New SpacingBetweenLines() With {
                                                                                                            .Before = "1",
                                                                                                            .After = "1",
                                                                                                            .Line = "280",
                                                                                                            .LineRule = LineSpacingRuleValues.Auto
                                                                                                        }
                                                                        )
                    }

    If justification <> Nothing Then
      pCella.ParagraphProperties.Justification = New Justification() With {.Val = justification}
    End If

    'Aggiunto il nuovo paragrafo alla cella
    cell.Append(pCella)
  End Sub

  ''' <summary>
  ''' Header cells are centred and shaded with HeaderTabelle_BackColor; the two calls touch
  ''' different children of the cell, so their order does not matter.
  ''' </summary>
  Public Sub SetTestoCellaHeader(tabella As Table, riga As Integer, colonna As Integer, testo As String)
    SetTestoCella(tabella, riga, colonna, testo, JustificationValues.Center)
    SetColoreSfondoCella(tabella, riga, colonna, HeaderTabelle_BackColor)
  End Sub

  ''' <summary>
  ''' ColorToHex gives the fill as RRGGBB; for example, the default header colour 241,241,241
  ''' becomes F1F1F1.
  ''' </summary>
  Public Sub SetColoreSfondoCella(tabella As Table, riga As Integer, colonna As Integer, colore As System.Drawing.Color)
    Dim cell As TableCell
    Dim tProp As TableCellProperties
    cell = tabella.Elements(Of TableRow)().ElementAt(riga).Elements(Of TableCell)().ElementAt(colonna)
    ' Existing properties are reused so width, margins and merges stay in place.
    If cell.TableCellProperties Is Nothing Then
      tProp = New TableCellProperties()
    Else
      tProp = cell.TableCellProperties
    End If

    ' A later call replaces the shading.
    tProp.Shading = New Shading() With {
        .Fill = ColorToHex(colore)
    }
    cell.TableCellProperties = tProp

  End Sub

  ''' <summary>
  ''' Replaces the cell's content with a 0.3 cm checkbox image, marked or unmarked according to
  ''' selezionato.
  ''' </summary>
  Public Sub SetCheckCella(tabella As Table, riga As Integer, colonna As Integer, selezionato As Boolean)
    Dim para, paraProv As Paragraph
    Dim cell As TableCell

    ' LastParagraph is saved here and restored afterwards, so building the cell paragraph leaves
    ' the body's current paragraph as it was.
    para = LastParagraph

    paraProv = New Paragraph
    paraProv.ParagraphProperties = New ParagraphProperties(
                                                          New SpacingBetweenLines() With
                                                            {
                                                                .Before = "5",
                                                                .After = "5",
                                                                .Line = "240",
                                                                .LineRule = LineSpacingRuleValues.Auto
                                                            }
                                                          )
    cell = tabella.Elements(Of TableRow)().ElementAt(riga).Elements(Of TableCell)().ElementAt(colonna)
    cell.RemoveAllChildren(Of Paragraph)()

    ' aCapo False stops the image overload from opening a new body paragraph; the picture goes
    ' into paraProv, and its image part belongs to the main document part.
    AggiungiImmagine(If(Not selezionato, My.Resources.Quad, My.Resources.Quad_Mark), 0.3F, Nothing, paraProv, False)
    cell.Append(paraProv)

    LastParagraph = para

  End Sub

#End Region

#Region "Utility"

  ''' <summary>
  ''' Horizontal merge within one row: the first cell gets Restart and each following cell Continue,
  ''' so columns 1 to 3 give Restart, Continue, Continue; colonnaA greater than colonnaB changes
  ''' nothing.
  ''' </summary>
  Public Sub UnisciCelleRigaTabella(tabella As Table, riga As Integer, colonnaA As Integer, colonnaB As Integer)
    Dim rigaTabella As TableRow
    rigaTabella = tabella.Elements(Of TableRow)().ElementAt(riga)
    For i As Integer = colonnaA To colonnaB
      Dim cell As TableCell = rigaTabella.Elements(Of TableCell)().ElementAt(i)
      ' Width, margins and shading are kept.
      If cell.TableCellProperties Is Nothing Then cell.TableCellProperties = New TableCellProperties()
      cell.TableCellProperties.HorizontalMerge = New HorizontalMerge() With {.Val = If(i = colonnaA, MergedCellValues.Restart, MergedCellValues.Continue)}
    Next
  End Sub

  ''' <summary>
  ''' Vertical merge down one column by the same rule: rigaA gets Restart and each row down to rigaB
  ''' gets Continue.
  ''' </summary>
  Public Sub UnisciCelleColonnaTabella(tabella As Table, rigaA As Integer, rigaB As Integer, colonna As Integer)
    For i As Integer = rigaA To rigaB
      Dim cell As TableCell = tabella.Elements(Of TableRow)().ElementAt(i).Elements(Of TableCell)().ElementAt(colonna)
      ' Keeps the other properties, including any horizontal merge set on the same cell.
      If cell.TableCellProperties Is Nothing Then cell.TableCellProperties = New TableCellProperties()
      cell.TableCellProperties.VerticalMerge = New VerticalMerge() With {.Val = If(i = rigaA, MergedCellValues.Restart, MergedCellValues.Continue)}
    Next
  End Sub

#End Region

End Class
