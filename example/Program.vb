' Writes a short report to the .docx named by the first argument, calling each job once; a second
' argument names a .docx to include at the end.
Module Program

  Sub Main(args As String())
    ' Disposing the generator at End Using writes the package, so every call, including the width
    ' query, has to come before it.
    Using wg As New WordGenerator(args(0))
      wg.AggiungiSezione("Relazione tecnica", False, True, True, "Esempio di ReportXML")
      wg.AggiungiTOC(False, True)

      wg.AggiungiCapitolo("Capitolo", True, True)
      wg.AggiungiSottoCapitolo("Sottocapitolo", True, True)
      wg.AggiungiSottoSottoCapitolo("Sotto-sottocapitolo", True, True)

      wg.ImpostaTabStops(New CustomTabStop(5, Wordprocessing.TabStopValues.Left), New CustomTabStop(15, Wordprocessing.TabStopValues.Right))
      ' AggiungiTesto turns each CR LF into a tab, so the second and third parts are placed by the
      ' stops at 5 cm and 15 cm.
      wg.AggiungiTesto("Voce" & vbCrLf & "a 5 cm" & vbCrLf & "a 15 cm", True)
      wg.ImpostaTabStops()
      wg.NuovaPagina()

      ' Width 0 takes the text width: 11906 − 2 × 1440 = 9026 twips, and 9026 \ 3 = 3008 twips for
      ' each column.
      Dim tabella = wg.AggiungiTabella(4, 3)
      wg.UnisciCelleRigaTabella(tabella, 0, 0, 1)
      wg.SetTestoCellaHeader(tabella, 0, 0, "Unite")
      ' The merge covers column 1, but that cell is still counted, so the third cell stays at
      ' index 2.
      wg.SetTestoCellaHeader(tabella, 0, 2, "Check")
      wg.SetTestoCella(tabella, 1, 0, "Prima riga" & vbCrLf & "seconda riga")
      wg.SetTestoCella(tabella, 1, 1, "Sfondo")
      wg.SetColoreSfondoCella(tabella, 1, 1, Color.LightYellow)
      wg.SetCheckCella(tabella, 1, 2, True)
      wg.SetCheckCella(tabella, 2, 2, False)
      wg.SetTestoCella(tabella, 2, 0, "In colonna")
      wg.UnisciCelleColonnaTabella(tabella, 2, 3, 0)

      Using immagine As New Bitmap(200, 100)
        Using g = Graphics.FromImage(immagine)
          g.Clear(Color.White)
          g.FillEllipse(Brushes.SteelBlue, 10, 10, 180, 80)
        End Using
        wg.AggiungiImmagine(immagine, 6)
      End Using

      wg.ImpostaLayoutMulticolonna(1)
      For i = 1 To 60
        wg.AggiungiTesto("Riga " & i & " su due colonne", True)
      Next
      wg.ImpostaLayoutMulticolonna(2)

      If args.Length > 1 Then wg.IncludiFile(args(1))

      ' With 1440-twip margins this prints 9026 twips, about 15.92 cm.
      Console.WriteLine("Larghezza utile: {0:0.00} cm", wg.TwipsToCentimeters(wg.GetLarghezzaPaginaInTwips(True)))
    End Using
  End Sub

End Module
