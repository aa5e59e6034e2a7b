' Builds a document by appending to one body, keeping LastParagraph as the paragraph that receives
' the next runs. Both constructors set default fonts and colours, create the package and call
' InizializzaDocumento, which adds the main part, the Heading1 to Heading5 styles, the A4
' body-level section with its footer, and the first paragraph. Text calls add runs to
' LastParagraph; nuovaRiga, NuovaPagina and ImpostaLayoutMulticolonna start a new paragraph that
' copies the tab stops in lstCustomTab. Heading calls reuse AggiungiTesto with their own font and
' colour, and can give the paragraph a Heading style so the table of contents picks it up.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports IO = System.IO
Imports System.Drawing.Imaging

Partial Public Class WordGenerator

  'Proprietie
  Public Shared Property LogoFooter As String = Nothing
  Public Property ColoreParagrafo As System.Drawing.Color = System.Drawing.Color.Black
  Public Property FontParagrafo As System.Drawing.Font
  Public Property HeaderTabelle_BackColor As System.Drawing.Color
  Public Property HeaderTabelle_ForeColor As System.Drawing.Color
  Public Property HeaderTabelle_Allineamento As JustificationValues
  Public Property Tabelle_Font As System.Drawing.Font
  Public Property Tabelle_ColoreBordo As System.Drawing.Color
  Public Property FontSezione As System.Drawing.Font
  Public Property coloreSezione As System.Drawing.Color
  Public Property FontCapitolo As System.Drawing.Font
  Public Property coloreCapitolo As System.Drawing.Color
  Public Property FontSottoCapitolo As System.Drawing.Font
  Public Property coloreSottoCapitolo As System.Drawing.Color
  Public Property FontSottoSottoCapitolo As System.Drawing.Font
  Public Property coloreSottoSottoCapitolo As System.Drawing.Color


  'Attributi
  Private doc As WordprocessingDocument
  Private docPart As MainDocumentPart
  Private body As Wordprocessing.Body
  ''' <summary>
  ''' The paragraph that text, heading styles and images are written into; CreaParagrafo replaces
  ''' it, and most public calls need it set, which InizializzaDocumento does as its last step.
  ''' </summary>
  Private LastParagraph As Wordprocessing.Paragraph
  ''' <summary>
  ''' After ImpostaTabStops it holds exactly 14 entries, with unused slots filled by new default
  ''' CustomTabStop objects.
  ''' </summary>
  Private lstCustomTab As List(Of CustomTabStop) 'Mantiene una lista di CustomTabStop utilizzata per la creazione dei successivi paragrafi

  'Sub New
  Public Sub New(stream As IO.MemoryStream)
    ' Defaults are set before the package is created; sizes are in points and are later doubled to
    ' half-points.
    FontParagrafo = New System.Drawing.Font("", 9)
    HeaderTabelle_BackColor = System.Drawing.Color.FromArgb(241, 241, 241)
    HeaderTabelle_ForeColor = System.Drawing.Color.Black
    HeaderTabelle_Allineamento = JustificationValues.Center
    Tabelle_Font = New System.Drawing.Font("", 8)
    Tabelle_ColoreBordo = System.Drawing.Color.LightGray
    FontSezione = New System.Drawing.Font("", 36)
    coloreSezione = System.Drawing.Color.FromArgb(0, 119, 182)
    FontCapitolo = New System.Drawing.Font("", 20)
    coloreCapitolo = System.Drawing.Color.FromArgb(0, 119, 182)
    FontSottoCapitolo = New System.Drawing.Font("", 12)
    coloreSottoCapitolo = System.Drawing.Color.FromArgb(0, 119, 182)
    FontSottoSottoCapitolo = New System.Drawing.Font("", 9)
    coloreSottoSottoCapitolo = System.Drawing.Color.Black

    'Preparo il documento
    doc = WordprocessingDocument.Create(stream, WordprocessingDocumentType.Document)
    InizializzaDocumento(doc)
  End Sub

  ''' <summary>
  ''' Uses the same defaults as the stream constructor, but the package is created at fileName.
  ''' </summary>
  Public Sub New(fileName As String)
    FontParagrafo = New System.Drawing.Font("", 9)
    HeaderTabelle_BackColor = System.Drawing.Color.FromArgb(241, 241, 241)
    HeaderTabelle_ForeColor = System.Drawing.Color.Black
    HeaderTabelle_Allineamento = JustificationValues.Center
    Tabelle_Font = New System.Drawing.Font("", 8)
    Tabelle_ColoreBordo = System.Drawing.Color.LightGray
    FontSezione = New System.Drawing.Font("", 36)
    coloreSezione = System.Drawing.Color.FromArgb(0, 119, 182)
    FontCapitolo = New System.Drawing.Font("", 20)
    coloreCapitolo = System.Drawing.Color.FromArgb(0, 119, 182)
    FontSottoCapitolo = New System.Drawing.Font("", 12)
    coloreSottoCapitolo = System.Drawing.Color.FromArgb(0, 119, 182)
    FontSottoSottoCapitolo = New System.Drawing.Font("", 9)
    coloreSottoSottoCapitolo = System.Drawing.Color.Black

    'Preparo il documento
    doc = WordprocessingDocument.Create(fileName, WordprocessingDocumentType.Document)
    InizializzaDocumento(doc)
  End Sub

  ''' <summary>
  ''' Order matters: lstCustomTab must exist before ImpostaTabStops clears it, the body-level
  ''' section must exist before anything reads page sizes, and CreaParagrafo runs last so
  ''' LastParagraph follows that section in the body.
  ''' </summary>
  Private Sub InizializzaDocumento(documento As WordprocessingDocument)
    Dim stylePart As StyleDefinitionsPart

    lstCustomTab = New List(Of CustomTabStop)()

    'Aggiungo le proprietà al documento
    docPart = documento.AddMainDocumentPart()
    docPart.Document = New Document()

    body = docPart.Document.AppendChild(New Wordprocessing.Body())

    ' LastParagraph is still Nothing here, so this call only fills lstCustomTab with 14 default
    ' stops.
    ImpostaTabStops()

    'Verifico che gli stili possano essere inseriti
    stylePart = docPart.StyleDefinitionsPart

    ' A just-added main part has no styles part yet, so one with an empty Styles root is created
    ' here.
    If stylePart Is Nothing Then
      stylePart = docPart.AddNewPart(Of StyleDefinitionsPart)()
      stylePart.Styles = New Styles()
    End If


    'Aggiungo gli stili
    For i = 0 To 4
      ' i from 0 to 4 gives Heading1 to Heading5, the only names AggiungiSegnalibro can use that
      ' have a defined style.
      CreaStileParagrafo(stylePart, i)
    Next

    ImpostaLayoutSezione()
    ' The first paragraph comes after the section properties, so text written later follows them
    ' in the body.
    CreaParagrafo()

  End Sub

  ''' <summary>
  ''' Takes up to 14 tab stops; any omitted one becomes a default CustomTabStop. The list is stored
  ''' for every later paragraph and, when a current paragraph exists, applied to it as well.
  ''' </summary>
  Public Sub ImpostaTabStops(Optional t1 As CustomTabStop = Nothing,
                             Optional t2 As CustomTabStop = Nothing,
                             Optional t3 As CustomTabStop = Nothing,
                             Optional t4 As CustomTabStop = Nothing,
                             Optional t5 As CustomTabStop = Nothing,
                             Optional t6 As CustomTabStop = Nothing,
                             Optional t7 As CustomTabStop = Nothing,
                             Optional t8 As CustomTabStop = Nothing,
                             Optional t9 As CustomTabStop = Nothing,
                             Optional t10 As CustomTabStop = Nothing,
                             Optional t11 As CustomTabStop = Nothing,
                             Optional t12 As CustomTabStop = Nothing,
                             Optional t13 As CustomTabStop = Nothing,
                             Optional t14 As CustomTabStop = Nothing
                             )
    'Creo i TabStops
    If t1 Is Nothing Then t1 = New CustomTabStop()
    If t2 Is Nothing Then t2 = New CustomTabStop()
    If t3 Is Nothing Then t3 = New CustomTabStop()
    If t4 Is Nothing Then t4 = New CustomTabStop()
    If t5 Is Nothing Then t5 = New CustomTabStop()
    If t6 Is Nothing Then t6 = New CustomTabStop()
    If t7 Is Nothing Then t7 = New CustomTabStop()
    If t8 Is Nothing Then t8 = New CustomTabStop()
    If t9 Is Nothing Then t9 = New CustomTabStop()
    If t10 Is Nothing Then t10 = New CustomTabStop()
    If t11 Is Nothing Then t11 = New CustomTabStop()
    If t12 Is Nothing Then t12 = New CustomTabStop()
    If t13 Is Nothing Then t13 = New CustomTabStop()
    If t14 Is Nothing Then t14 = New CustomTabStop()

    'Salvo la lista degli ultimi tabstops utilizzata
    lstCustomTab.Clear()
    lstCustomTab.AddRange({t1, t2, t3, t4, t5, t6, t7, t8, t9, t10, t11, t12, t13, t14})

    'Inserisco i tabstops al paragrafo corrente
    If LastParagraph IsNot Nothing Then
      ' AggiungiSegnalibro replaces the paragraph properties without tabs, so Tabs can be Nothing
      ' here; the old stops are cleared so the new set replaces them rather than adding to them.
      If LastParagraph.ParagraphProperties.Tabs Is Nothing Then LastParagraph.ParagraphProperties.Tabs = New Tabs()
      LastParagraph.ParagraphProperties.Tabs.RemoveAllChildren()

      ' Each CustomTabStop supplies its kind and its position in twips.
      For Each ct As CustomTabStop In lstCustomTab
        LastParagraph.ParagraphProperties.Tabs.AppendChild(Of TabStop)(New TabStop() With {
                                                                         .Val = ct.Tipo,
                                                                         .Position = ct.DistanzaInTwips
                                                                       })
      Next
    End If
  End Sub

  ''' <summary>
  ''' Shortcut that uses the paragraph font and colour and leaves the justification unchanged.
  ''' </summary>
  Public Sub AggiungiTesto(text As String, nuovariga As Boolean)
    AggiungiTesto(text, FontParagrafo.Name, FontParagrafo.Size, FontParagrafo.Bold, FontParagrafo.Italic, ColoreParagrafo, Nothing, nuovariga)
  End Sub

  ''' <summary>
  ''' Appends one formatted run to LastParagraph; with nuovaRiga, the next call writes into a fresh
  ''' paragraph.
  ''' </summary>
  Public Sub AggiungiTesto(text As String, fontName As String, fontSize As Integer, bold As Boolean, italic As Boolean, color As System.Drawing.Color, justification As JustificationValues, Optional nuovaRiga As Boolean = False)
    Dim r As Run
    Dim colmax, colcont As Integer

    r = LastParagraph.AppendChild(New Run)
    r.RunProperties = New RunProperties()
    r.RunProperties.RunFonts = New RunFonts
    r.RunProperties.RunFonts.Ascii = fontName
    ' The same face is set for ASCII, high-ANSI and complex-script text so all characters share
    ' it.
    r.RunProperties.RunFonts.HighAnsi = r.RunProperties.RunFonts.Ascii
    r.RunProperties.RunFonts.ComplexScript = r.RunProperties.RunFonts.Ascii
    r.RunProperties.FontSize = New FontSize()
    ' Half-points: a 9 pt font is stored as 18; fontSize is an Integer, so a fractional Font.Size
    ' is rounded when it is passed in.
    r.RunProperties.FontSize.Val = fontSize * 2
    r.RunProperties.Color = New DocumentFormat.OpenXml.Wordprocessing.Color() With {.Val = ColorToHex(color)}
    If bold Then
      r.RunProperties.Bold = New Bold()
    End If
    If italic Then
      r.RunProperties.Italic = New Italic()
    End If
    ' Justification belongs to the paragraph, not the run, so the last call on a paragraph decides
    ' it; Nothing leaves it as it was.
    If justification <> Nothing Then
      LastParagraph.ParagraphProperties.Justification = New Justification() With {.Val = justification}
    End If

    ' Each vbNewLine becomes a tab, not a line break: "Nome" + vbNewLine + "Valore" gives Nome,
    ' tab, Valore, aligned on the paragraph's tab stops.
    If text.Contains(vbNewLine) Then
      Dim splt() As String
      splt = text.Split(vbNewLine, StringSplitOptions.None)
      colmax = splt.Count - 1

      For colcont = 0 To colmax
        ' Preserve keeps leading and trailing spaces, which would otherwise be dropped.
        r.AppendChild(New Text(splt(colcont)) With {.Space = SpaceProcessingModeValues.Preserve})
        'Se non è l'ultima parte inserisco una tabulazione
        If colcont < splt.Count - 1 Then
          r.AppendChild(Of TabChar)(New TabChar())
        End If
      Next
    Else
      r.AppendChild(New Text(text) With {.Space = SpaceProcessingModeValues.Preserve})
    End If

    If nuovaRiga Then
      CreaParagrafo()
    End If

  End Sub

  ''' <summary>
  ''' Builds a paragraph with no spacing before or after and a copy of the current tab stops; when
  ''' aggiungi is True, it is appended to the body and becomes LastParagraph.
  ''' </summary>
  Private Sub CreaParagrafo(Optional aggiungi As Boolean = True)
    Dim para As New Wordprocessing.Paragraph()
    'Inserisco alcune proprietà di default
    para.ParagraphProperties = New ParagraphProperties() With {
      .SpacingBetweenLines = New SpacingBetweenLines() With {.After = 0, .Before = 0},
      .Tabs = New Tabs()
    }

    For Each ct As CustomTabStop In lstCustomTab
      para.ParagraphProperties.Tabs.AppendChild(Of TabStop)(New TabStop() With {
                                                              .Val = ct.Tipo,
                                                              .Position = ct.DistanzaInTwips
                                                            })
    Next

    If Not aggiungi Then Exit Sub

    'aggiungo il paragrafo al body del documento
    body.AppendChild(Of Paragraph)(para)

    LastParagraph = para
  End Sub

  ''' <summary>
  ''' Starts a new paragraph and puts a page-break run in it; LastParagraph stays on that paragraph,
  ''' so the text that follows appears after the break, on the new page.
  ''' </summary>
  Public Sub NuovaPagina()
    'Inserisco l'eventuale spazio finora inserito
    CreaParagrafo()

    Dim r As Run = LastParagraph.AppendChild(New Run)
    r.Append(New Wordprocessing.Break() With {.Type = BreakValues.Page})
  End Sub

  ''' <summary>
  ''' Writes a section title page: blank lines to push the title down, the upper-cased title centred
  ''' in FontSezione, an optional Heading1 style, an empty line and an optional centred subtitle.
  ''' </summary>
  Public Sub AggiungiSezione(titolo As String, nuovaPaginaPrima As Boolean, nuovaPaginaDopo As Boolean, segnalibro As Boolean, Optional sottotitolo As String = Nothing, Optional posPercent As Single = 33)
    If nuovaPaginaPrima Then NuovaPagina()

    Dim dimensioneFont As Integer = FontSezione.Size
    Dim rapporto As Single
    Dim altezzaPagina As Single
    Dim spaziMax As Integer


    ' The height is 0 when the body has no section properties, and a posPercent of 0 or less
    ' leaves rapporto at 0; either way no blank lines are added.
    altezzaPagina = GetAltezzaPaginaInPunti()


    'Calcoli volti a rendere il titolo sempre allineato a metà pagina
    If posPercent > 0 Then
      rapporto = (posPercent / 100.0F)
    End If
    ' Example: A4 height 841.9 pt × (33 / 100) / 36 pt font ≈ 7.72, so 8 blank lines.
    spaziMax = ((altezzaPagina * rapporto) / dimensioneFont)

    'Inserisco gli spazi prima del capitolo
    For cont = 1 To spaziMax
      ' Each pass ends an empty paragraph and opens the next one.
      AggiungiTesto("", True)
    Next

    With FontSezione
      ' No nuovaRiga here, so LastParagraph is still the title's paragraph when the Heading1 style
      ' is applied below.
      AggiungiTesto(titolo.ToUpper, .Name, .Size, .Bold, .Italic, coloreSezione, JustificationValues.Center)
    End With


    ' Applied after the text, so AggiungiSegnalibro carries the centring set by AggiungiTesto over
    ' to the new properties.
    If segnalibro Then AggiungiSegnalibro(0)

    'Metto uno spazio tra il titolo e il sottotitolo
    AggiungiTesto("", True)

    'Nel caso ci sia un sottotitolo
    If sottotitolo IsNot Nothing Then
      With FontCapitolo
        ' The subtitle uses the chapter font with the section colour and ends its own paragraph.
        AggiungiTesto(sottotitolo, .Name, .Size, .Bold, .Italic, coloreSezione, JustificationValues.Center, True)
      End With
    End If


    If nuovaPaginaDopo Then NuovaPagina()

  End Sub

  ''' <summary>
  ''' The heading style is applied before the text, so it lands on the paragraph that the chapter
  ''' text then goes into; the centring set afterwards is kept.
  ''' </summary>
  Public Sub AggiungiCapitolo(text As String, segnalibro As Boolean, nuovaRiga As Boolean)
    If segnalibro Then AggiungiSegnalibro(1)

    With FontCapitolo
      AggiungiTesto(text, .Name, .Size, .Bold, .Italic, coloreCapitolo, JustificationValues.Center, False)
    End With

    If nuovaRiga Then AggiungiTesto("", True)

  End Sub

  ''' <summary>
  ''' Same pattern as AggiungiCapitolo, left-aligned and at Heading3.
  ''' </summary>
  Public Sub AggiungiSottoCapitolo(text As String, segnalibro As Boolean, nuovaRiga As Boolean)
    If segnalibro Then AggiungiSegnalibro(2)

    With FontSottoCapitolo
      AggiungiTesto(text, .Name, .Size, .Bold, .Italic, coloreSottoCapitolo, JustificationValues.Left, False)
    End With

    If nuovaRiga Then AggiungiTesto("", True)
  End Sub

  ''' <summary>
  ''' Same pattern as AggiungiCapitolo, left-aligned and at Heading4.
  ''' </summary>
  Public Sub AggiungiSottoSottoCapitolo(text As String, segnalibro As Boolean, nuovaRiga As Boolean)
    If segnalibro Then AggiungiSegnalibro(3)

    With FontSottoSottoCapitolo
      AggiungiTesto(text, .Name, .Size, .Bold, .Italic, coloreSottoSottoCapitolo, JustificationValues.Left, False)
    End With
    If nuovaRiga Then AggiungiTesto("", True)
  End Sub

  ''' <summary>
  ''' Replaces the paragraph properties of LastParagraph with just the style Heading plus livello +
  ''' 1 and the previous justification, so the spacing and tab stops set by CreaParagrafo are
  ''' dropped; livello 0 to 4 match the styles created at start-up.
  ''' </summary>
  Public Sub AggiungiSegnalibro(livello As Integer)
    Dim nomeStile As String
    Dim allineamento As DocumentFormat.OpenXml.Wordprocessing.Justification
    allineamento = LastParagraph.ParagraphProperties.Justification

    nomeStile = "Heading" & (livello + 1).ToString()
    LastParagraph.ParagraphProperties = New ParagraphProperties(
                                         New ParagraphStyleId() With {.Val = nomeStile}
                                       )

    If (allineamento IsNot Nothing) Then
      LastParagraph.ParagraphProperties.Justification = New Justification() With {.Val = allineamento.Val}
    End If

  End Sub

  ''' <summary>
  ''' Stores the bitmap as a PNG image part of the main document and draws it larghezzaCentimetri
  ''' wide, with its height following the bitmap's aspect ratio; with aCapo, the next content goes
  ''' into a new paragraph.
  ''' </summary>
  Public Sub AggiungiImmagine(image As System.Drawing.Bitmap, larghezzaCentimetri As Single, Optional justification As JustificationValues? = Nothing, Optional paragraph As Paragraph = Nothing, Optional aCapo As Boolean = True)
    'Il codice per aggiungere un immagine viene da qua
    'https://docs.microsoft.com/en-us/office/open-xml/how-to-insert-a-picture-into-a-word-processing-document

    Dim relationshipId As String
    Dim img As DocumentFormat.OpenXml.Packaging.ImagePart
    Dim bmPic As IO.MemoryStream

    img = docPart.AddImagePart(DocumentFormat.OpenXml.Packaging.ImagePartType.Png)
    bmPic = ImageToMemoryStream(image)

    img.FeedData(bmPic)
    bmPic.Dispose()
    ' The drawing's blip embeds this relationship id, which resolves only in the main document
    ' part.
    relationshipId = docPart.GetIdOfPart(img)

    AggiungiImmagine(relationshipId, larghezzaCentimetri, image.Size, justification, paragraph)

    If aCapo Then
      AggiungiTesto("", True)
    End If

  End Sub

  ''' <summary>
  ''' Rewound to the start so FeedData and Image.FromStream read the whole PNG.
  ''' </summary>
  Private Function ImageToMemoryStream(immagine As System.Drawing.Image) As IO.MemoryStream
    Dim ms As New IO.MemoryStream
    immagine.Save(ms, ImageFormat.Png)
    ms.Seek(0, IO.SeekOrigin.Begin)
    Return ms
  End Function

  ''' <summary>
  ''' Blank input or malformed base64 yields Nothing; valid input gives a read-only stream over the
  ''' decoded bytes, with a buffer that GetBuffer can return.
  ''' </summary>
  Public Function String64ToMemoryStream(base64String As String) As IO.MemoryStream
    If String.IsNullOrWhiteSpace(base64String) Then Return Nothing

    Dim imageBytes() As Byte

    Try
      imageBytes = System.Convert.FromBase64String(base64String)
      Return New IO.MemoryStream(imageBytes, 0, imageBytes.Length, False, True)
    Catch ex As FormatException
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Builds an inline picture for an image already stored under relationshipId and appends it as a
  ''' run to paragraph, or to LastParagraph when paragraph is Nothing; the id must belong to the
  ''' part that holds that paragraph.
  ''' </summary>
  Private Sub AggiungiImmagine(relationshipId As String, larghezzaCentimetri As Single, size As System.Drawing.Size, Optional justification As JustificationValues? = Nothing, Optional paragraph As Paragraph = Nothing)

    Dim width As Int64
    Dim height As Int64

    ' No justification means centred, and the value applies to the whole paragraph.
    If justification Is Nothing Then
      justification = JustificationValues.Center
    End If

    ' Zero or a negative width means the text width: 9026 twips on the default A4 section, about
    ' 15.92 cm.
    If larghezzaCentimetri <= 0 Then
      larghezzaCentimetri = TwipsToCentimeters(GetLarghezzaPaginaInTwips(True))
    End If

    ' The height keeps the aspect ratio: an 800×600 pixel image at 15.92 cm wide gives about 11.94
    ' cm.
    Dim hCent As Single = larghezzaCentimetri * size.Height / size.Width


    width = CentimetersToEMU(larghezzaCentimetri)
    height = CentimetersToEMU(hCent)


    Dim element As OpenXmlElement
    element =
    New DocumentFormat.OpenXml.Wordprocessing.Drawing(
      New DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline(
           New DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent() With {.Cx = width, .Cy = height},
           New DocumentFormat.OpenXml.Drawing.Wordprocessing.EffectExtent() With {.LeftEdge = 0L, .TopEdge = 0L, .RightEdge = 0L, .BottomEdge = 0L},
           New DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties() With {.Id = 1UI, .Name = "Immagine"},
           New DocumentFormat.OpenXml.Drawing.Wordprocessing.NonVisualGraphicFrameDrawingProperties(
               New DocumentFormat.OpenXml.Drawing.GraphicFrameLocks() With {.NoChangeAspect = True}),
           New DocumentFormat.OpenXml.Drawing.Graphic(
               New DocumentFormat.OpenXml.Drawing.GraphicData(
                   New DocumentFormat.OpenXml.Drawing.Pictures.Picture(
                       New DocumentFormat.OpenXml.Drawing.Pictures.NonVisualPictureProperties(
                           New DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties() With {.Id = 0UI, .Name = "Grafico"},
                           New DocumentFormat.OpenXml.Drawing.Pictures.NonVisualPictureDrawingProperties()),
                       New DocumentFormat.OpenXml.Drawing.Pictures.BlipFill(
                           New DocumentFormat.OpenXml.Drawing.Blip(
                               New DocumentFormat.OpenXml.Drawing.BlipExtensionList(
                                   New DocumentFormat.OpenXml.Drawing.BlipExtension() With {.Uri = "{28A0092B-C50C-407E-A947-70E740481C1C}"}
                               )
                           ) With {.Embed = relationshipId, .CompressionState = DocumentFormat.OpenXml.Drawing.BlipCompressionValues.Print},
                           New DocumentFormat.OpenXml.Drawing.Stretch(
                               New DocumentFormat.OpenXml.Drawing.FillRectangle())),
                       New DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties(
                           New DocumentFormat.OpenXml.Drawing.Transform2D(
                               New DocumentFormat.OpenXml.Drawing.Offset() With {.X = 0L, .Y = 0L},
                               New DocumentFormat.OpenXml.Drawing.Extents() With {.Cx = width, .Cy = height}),
                           New DocumentFormat.OpenXml.Drawing.PresetGeometry(
                               New DocumentFormat.OpenXml.Drawing.AdjustValueList()) With {.Preset = DocumentFormat.OpenXml.Drawing.ShapeTypeValues.Rectangle}))
               ) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"})
      ) With {
        .DistanceFromTop = 0UI,
        .DistanceFromBottom = 0UI,
        .DistanceFromLeft = 0UI,
        .DistanceFromRight = 0UI
      }
    )

    If paragraph Is Nothing Then
      paragraph = LastParagraph
    End If

    ' A paragraph built elsewhere may have no properties yet.
    If paragraph.ParagraphProperties Is Nothing Then
      paragraph.ParagraphProperties = New ParagraphProperties()
    End If
    paragraph.ParagraphProperties.Justification = New Justification() With {.Val = justification.Value}

    paragraph.AppendChild(Of Run)(New Run(element))
  End Sub

  ''' <summary>
  ''' Reads the height of the body-level section only and converts it from twips to points: A4's
  ''' 16838 twips give 841.9 pt; it returns 0 when there is no section or page size.
  ''' </summary>
  Private Function GetAltezzaPaginaInPunti() As Single
    Dim altezza As Single
    ' Elements looks only at direct children of the body, so section breaks held inside paragraphs
    ' are ignored.
    Dim sectPr As SectionProperties = body.Elements(Of SectionProperties)().FirstOrDefault()

    If sectPr IsNot Nothing Then
      Dim pgSize As PageSize = sectPr.Elements(Of PageSize)().FirstOrDefault()
      If pgSize IsNot Nothing Then
        altezza = pgSize.Height.Value / 20.0F
      Else
        altezza = 0
      End If
    Else
      altezza = 0
    End If

    Return altezza
  End Function

  ''' <summary>
  ''' 914400 EMU per inch divided by 2.54 cm per inch; for example, 2.5 cm gives 900000 EMU, rounded
  ''' by CLng.
  ''' </summary>
  Private Function CentimetersToEMU(centimetri As Double) As Long
    Return CLng(centimetri / 2.54 * 914400.0)
  End Function

  ''' <summary>
  ''' 1440 twips per inch divided by 2.54; for example, 1 cm gives 567 twips.
  ''' </summary>
  Private Function CentimetersToTwips(centimetri As Double) As Long
    Return CLng(centimetri * 566.9291338582677)
  End Function

  ''' <summary>
  ''' Inverse of CentimetersToTwips: 9026 twips is about 15.92 cm.
  ''' </summary>
  Public Function TwipsToCentimeters(twips As Long) As Double
    Return twips / 1440.0 * 2.54
  End Function

  ''' <summary>
  ''' Rebuilding the colour from its ARGB value drops the known-colour name, so ToHtml returns
  ''' #RRGGBB rather than a name; for example, LightGray becomes D3D3D3. Alpha is not kept.
  ''' </summary>
  Private Function ColorToHex(colore As System.Drawing.Color) As StringValue
    Return System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(colore.ToArgb())).Replace("#", "")
  End Function

  ''' <summary>
  ''' Returns the page width of the body-level section in twips, less its left and right margins
  ''' when escludiMargini is set: 11906 − 1440 − 1440 = 9026 on the default layout; it returns 0
  ''' when no section or page size is found.
  ''' </summary>
  Public Function GetLarghezzaPaginaInTwips(Optional escludiMargini As Boolean = False) As Long
    Dim larghezza As Long
    Dim sectPr As SectionProperties = body.Elements(Of SectionProperties)().FirstOrDefault()

    If sectPr IsNot Nothing Then
      Dim pgSize As PageSize = sectPr.Elements(Of PageSize)().FirstOrDefault()
      If pgSize IsNot Nothing Then
        Dim larghezzaPagina As UInteger = pgSize.Width.Value
        If escludiMargini Then
          Dim pgMargin As PageMargin = sectPr.Elements(Of PageMargin)().FirstOrDefault()
          If pgMargin IsNot Nothing Then
            larghezzaPagina = larghezzaPagina - (pgMargin.Left.Value + pgMargin.Right.Value)
          End If
        End If
        larghezza = larghezzaPagina
      Else
        larghezza = 0
      End If
    Else
      larghezza = 0
    End If

    Return larghezza
  End Function

  ''' <summary>
  ''' Appends a paragraph whose section properties end the current section with a continuous break.
  ''' Those properties describe the section that ends there, so a colNumber above 1 splits the
  ''' content written since the previous break into that many equal columns.
  ''' </summary>
  Public Sub ImpostaLayoutMulticolonna(colNumber As Integer)
    Dim para As New Wordprocessing.Paragraph()
    Dim ip As ParagraphProperties
    Dim cols As Columns

    ' The page size and margins repeat the defaults of ImpostaLayoutSezione;
    ' GetLarghezzaPaginaInTwips never reads these paragraph-level copies.
    ip = New ParagraphProperties(
                                        New SectionProperties(
                                            New SectionType() With {
                                                .Val = SectionMarkValues.Continuous
                                            },
                                            New PageSize() With {
                                                .Width = 11906UI,
                                                .Height = 16838UI
                                            },
                                            New PageMargin() With {
                                                .Top = 1440,
                                                .Bottom = 1440,
                                                .Left = 1440UI,
                                                .Right = 1440UI,
                                                .Header = 720UI,
                                                .Footer = 720UI
                                            }
                                          )
                                  )

    ' A colNumber of 1 or less adds no Columns element, which leaves a single column.
    If colNumber > 1 Then
      cols = New Columns() With {.EqualWidth = True, .ColumnCount = CShort(colNumber)}

      ip.SectionProperties.Append(cols)
    End If

    para.Append(ip)
    body.Append(para)

    ' A new paragraph follows, so later text starts the next section.
    CreaParagrafo()
  End Sub

End Class
