' Sets up the body-level section, an A4 page with 1440-twip margins and a default footer
' reference, then creates the footer that reference names. The FooterReference id rId2 must stay
' equal to the id that CreaFooter passes to AddNewPart. GetLarghezzaPaginaInTwips and
' GetAltezzaPaginaInPunti read the page size and margins stored here.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Partial Public Class WordGenerator

  Private Sub ImpostaLayoutSezione()
    Dim sectionParam As SectionProperties
    Dim footerRef As FooterReference

    'Impostazioni sezione iniziale
    sectionParam = New SectionProperties(
                                        New PageSize() With {
                                            .Width = 11906UI, 'a4
                                            .Height = 16838UI 'a4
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

    'Riferimento al footer
    footerRef = New FooterReference() With {
                                            .Type = HeaderFooterValues.Default,
                                            .Id = "rId2"
                                           }
    ' Prepended because the footer reference comes before the page size in the section's child
    ' order.
    sectionParam.PrependChild(footerRef)

    body.Append(sectionParam)

    CreaFooter(docPart)

  End Sub

End Class
