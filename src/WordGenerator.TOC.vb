' Inserts a table of contents in its own continuous section and makes it refresh when the file is
' opened. The TOC field sits inside a content control. A section break comes before it, and after
' it a break with wider side margins followed by another single-column break. The field stores no
' entries, so the document settings ask for fields to update on open.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Partial Public Class WordGenerator

  Public Sub AggiungiTOC(nuovaPaginaPrima As Boolean, nuovaPaginaDopo As Boolean)
    If nuovaPaginaPrima Then NuovaPagina()

    Dim sdt As SdtBlock

    ImpostaLayoutMulticolonna(1)

    sdt = New SdtBlock()

    sdt.InnerXml = ReturnTOCContent()

    body.AppendChild(sdt)

    'Forzo l'aggiornamento del sommario all'apertura
    With docPart.AddNewPart(Of DocumentSettingsPart)()
      .Settings = New Settings() With {.BordersDoNotSurroundFooter = New BordersDoNotSurroundFooter() With {.Val = True}}
      .Settings.Append(New UpdateFieldsOnOpen() With {.Val = True})
    End With

    'Aggiungo un'interruzione di sezione
    ChiudiSezioneTOC()
    ImpostaLayoutMulticolonna(1)

    If nuovaPaginaDopo Then NuovaPagina()

  End Sub

  Private Sub ChiudiSezioneTOC()
    Dim para As New Wordprocessing.Paragraph()
    Dim paraProp As ParagraphProperties
    Dim sectProp As SectionProperties
    Dim secType As SectionType
    Dim pgSZ As PageSize
    Dim pgMrg As PageMargin

    paraProp = New ParagraphProperties()

    secType = New SectionType() With {.Val = SectionMarkValues.Continuous}
    pgSZ = New PageSize() With {
      .Width = 11906UI,
      .Height = 16838UI
    }
    ' 2896 twips per side, against 1440 elsewhere, narrows the text of the section that holds the
    ' TOC.
    pgMrg = New PageMargin() With {
      .Top = 1440,
      .Bottom = 1440,
      .Left = 2896UI,
      .Right = 2896UI,
      .Header = 720UI,
      .Footer = 720UI
    }
    sectProp = New SectionProperties(secType, pgSZ, pgMrg)

    paraProp.Append(sectProp)

    para.Append(paraProp)

    body.Append(para)

  End Sub

End Class
