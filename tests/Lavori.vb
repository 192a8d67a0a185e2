''' <summary>One test for each thing the program does.</summary>
Public Class Lavori
  ' A box of box-drawing bytes under one row of text.
  ReadOnly Riquadro As Byte() = Contenuto("Testo", 13, 10, 218, 196, 196, 191, 13, 10, 192, 196, 196, 217, 13, 10, 26)

  <Fact>
  Sub StampaUnFile()
    Dim righe As New List(Of Object), attesa As String = ""
    For n As Integer = 1 To 80
      righe.AddRange({"R" & n, 13, 10})
      attesa &= "R" & n
      ' 70 rows fill a page: the job ends when the file ends there.
      If n = 70 Then Assert.Equal({"A4"}, Stampa(Contenuto(righe.ToArray)).Pagine)
    Next
    righe.AddRange({12, "Fi", 26, "ne", 13, 10, 26})
    Dim esito As Esito = Stampa(Contenuto(righe.ToArray))
    ' 80 rows fill the first page and go on to the second; the form feed starts a third.
    Assert.Equal({"A4", "A4", "A4"}, esito.Pagine)
    Assert.Equal(attesa & "Fine", esito.Testo)
  End Sub

  <Fact>
  Sub StampanteRicordata()
    SaveSetting("RendaliaPrn", "Configurazione", "Nome Stampante", "Stampante")
    Assert.NotNull(Attendi(Avvia(Riquadro, ConFile)).PostScript)

    SaveSetting("RendaliaPrn", "Configurazione", "Nome Stampante", "")
    Dim annullato As Esito = Attendi(Avvia(Riquadro, ConFile), "Cancel")
    Assert.Equal(1, annullato.Premuti)
    Assert.Null(annullato.PostScript)

    SceltaConOK(ConFile)
  End Sub

  ''' <summary>OK in the print dialog prints on Stampante and saves it.</summary>
  Sub SceltaConOK(ParamArray opzioni() As String)
    Dim esito As Esito = Attendi(Avvia(Riquadro, opzioni), "OK")
    Assert.Equal(1, esito.Premuti)
    Assert.NotNull(esito.PostScript)
    Assert.Equal("Stampante", GetSetting("RendaliaPrn", "Configurazione", "Nome Stampante"))
  End Sub

  <Fact>
  Sub ForzaLaScelta()
    SaveSetting("RendaliaPrn", "Configurazione", "Nome Stampante", "Altra")
    SceltaConOK("-c", Stampante, ConFile)
  End Sub

  <Fact>
  Sub StampanteNonValida()
    Dim esito As Esito = Attendi(Avvia(Riquadro, "-p:'NoSuchPrinter'", ConFile), "Cancel")
    Assert.Equal({"La stampante selezionata non e' valida." & vbLf & "Selezionarne un altra."}, esito.Messaggi)
    Assert.Equal(1, esito.Premuti)
    Assert.Null(esito.PostScript)
  End Sub

  <Fact>
  Sub Anteprima()
    Dim esito As Esito = Attendi(Avvia(Riquadro, Stampante, ConFile, "-a"), "Close")
    Assert.Equal(1, esito.Premuti)
    Assert.Null(esito.PostScript)
    Assert.True(File.Exists(Spool))
  End Sub

  <Fact>
  Sub EliminaIlFile()
    Assert.NotNull(Stampa(Riquadro, "-d").PostScript)
    Assert.False(File.Exists(Spool))

    Assert.Equal(1, Attendi(Avvia(Riquadro, Stampante, ConFile, "-a", "-d"), "Close").Premuti)
    Assert.False(File.Exists(Spool))
  End Sub

  <Fact>
  Sub Margini()
    ' One inch is 72 points; the box's first line starts half a cell inside the margin, on the
    ' second row (11.2 points a row).
    Dim linea As Single() = Stampa(Riquadro, "-m:'100'").PrimaLinea
    Assert.InRange(linea(0), 72, 76)
    Assert.InRange(linea(1), 72 + 11, 72 + 22)
  End Sub

  <Fact>
  Sub SceltaDellaCarta()
    ' 132 columns at 10 cpi are 13.2 in wide; at 15 cpi 8.8 in, still wider than A4 portrait.
    Assert.Equal({"297x210mm"}, Stampa(Contenuto(New String("x"c, 132), 13, 10, 26)).Pagine)
    Assert.Equal({"297x210mm"}, Stampa(Contenuto(27, 103, New String("x"c, 132), 13, 10, 26)).Pagine)
  End Sub

  <Fact>
  Sub ForzaA3()
    ' Mono names no printer paper A3 (see README), so -s ends in the program's own message.
    ' A3 takes rows wider than 13.6 in.
    Dim esito As Esito = Stampa(Contenuto(New String("x"c, 140), 13, 10, "a", 13, 10, "b", 13, 10, 26), "-s")
    Assert.StartsWith("Questa Stampante non supporta il formato A3", esito.Messaggi.Single)
    Assert.Null(esito.PostScript)
  End Sub

  <Fact>
  Sub CaratteriDiControllo()
    Dim esito As Esito = Stampa(Contenuto("a", 27, 71, "G", 27, 72, 27, 52, "I", 27, 53, 27, 101, 3, "R", 27, 101, 4,
                                          27, 67, 66, 27, 77, "M", 130, 138, 133, 149, 151, 141, 135, 248, 13, 10, 218, 196, 191, 13, 10,
                                          192, 196, 217, 13, 10, 183, 13, 10, 26))
    ' Once the box is closed, 183 is a letter again.
    Assert.Equal("aGIRMéèàòùìç°À", esito.Testo)
    Assert.Equal("10 DejaVuSans 0", esito.Aspetto("a"c))
    Assert.Equal("10 DejaVuSans-Bold 0", esito.Aspetto("G"c))
    Assert.Equal("10 DejaVuSans-Oblique 0", esito.Aspetto("I"c))
    Assert.Equal("10 DejaVuSans 1 0 0", esito.Aspetto("R"c))
    ' 12 cpi takes a smaller font.
    Assert.Equal("9.333008 DejaVuSans 0", esito.Aspetto("M"c))
    Assert.Matches("m [\d.]+ [\d.]+ l S", esito.PostScript)
  End Sub

  <Fact>
  Sub Sintassi()
    Dim esito As Esito = Attendi(Avvia(Nothing, Stampante))
    Assert.StartsWith("Inserire il percorso del file da stampare" & vbLf & vbLf & "Sintassi :", esito.Messaggi.Single)
    Assert.Contains("-m:'00' Imposta la dimensione dei margini (default: 38)", esito.Messaggi.Single)
    Assert.Null(esito.PostScript)
  End Sub
End Class
