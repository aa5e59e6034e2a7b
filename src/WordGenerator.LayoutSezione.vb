Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Partial Public Class WordGenerator

  ''' <summary>
  ''' The body-level section governs the last section of the document. Its page size and margins are
  ''' read by the width and height helpers.
  ''' </summary>
  Private Sub ImpostaLayoutSezione()
    Dim sectionParam As SectionProperties
    Dim footerRef As FooterReference

    'Impostazioni sezione iniziale
    sectionParam = New SectionProperties(
                                        New PageSize() With {
                                            .Width = CType(11906UI, UInt32Value), 'a4
                                            .Height = CType(16838UI, UInt32Value) 'a4
                                        },
                                        New PageMargin() With {
                                            .Top = 1440,
                                            .Bottom = 1440,
                                            .Left = CType(1440UI, UInt32Value),
                                            .Right = CType(1440UI, UInt32Value),
                                            .Header = CType(720UI, UInt32Value),
                                            .Footer = CType(720UI, UInt32Value)
                                        }
                                      )

    'Riferimento al footer
    footerRef = New FooterReference() With {
                                            .Type = HeaderFooterValues.Default,
                                            .Id = "rId2"
                                           }
    ' The id must equal the one given to the FooterPart in CreaFooter.
    sectionParam.PrependChild(footerRef)

    ' Must be appended before CreaFooter and before any width or height query.
    body.Append(sectionParam)

    ' Adds the footer part under the id referenced above.
    CreaFooter(docPart)

  End Sub

End Class
