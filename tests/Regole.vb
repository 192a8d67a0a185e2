''' <summary>The rules that printing rests on, each through the program itself.</summary>
Public Class Regole
  ReadOnly Riga As Byte() = Contenuto("Riga", 13, 10, 26)

  ' Widest row at 10 cpi after the codes: 8.0 in, wider than 13.6 in, ESC C above 66, then ESC n
  ' and ESC o against the width.
  <Theory>
  <InlineData(New Integer() {}, 80, "A4")>
  <InlineData(New Integer() {}, 137, Nothing)>
  <InlineData(New Integer() {27, 67, 70}, 10, Nothing)>
  <InlineData(New Integer() {27, 110}, 132, "A4")>
  <InlineData(New Integer() {27, 111}, 10, "297x210mm")>
  Sub SceltaDellaCarta(codici As Integer(), colonne As Integer, carta As String)
    Dim esito As Esito = Stampa(Contenuto(codici.Cast(Of Object).Concat({New String("x"c, colonne), 13, 10, 26}).ToArray))
    If carta Is Nothing Then
      Assert.Equal("Formato carta non supportato!", esito.Messaggi.Last)
      Assert.Null(esito.PostScript)
    Else
      Assert.Equal({carta}, esito.Pagine)
    End If
  End Sub

  ' Narrow: 130 columns are 7.6 in, so A4 portrait; wide: 50 columns are 10 in, so landscape.
  <Theory>
  <InlineData(15, 18, 130, "A4", "7.333008")>
  <InlineData(14, 20, 50, "297x210mm", "12")>
  Sub ModiDiLarghezza(acceso As Integer, spento As Integer, colonne As Integer, carta As String, corpo As String)
    Dim esito As Esito = Stampa(Contenuto("a", acceso, New String("w"c, colonne), spento, "z", 13, 10, 26))
    Assert.Equal({carta}, esito.Pagine)
    Assert.Equal(corpo & " DejaVuSans 0", esito.Aspetto("w"c))
    Assert.Equal("10 DejaVuSans 0", esito.Aspetto("z"c))
  End Sub

  <Fact>
  Sub Colori()
    Dim esito As Esito = Stampa(Contenuto(27, 101, 1, "V", 27, 101, 2, 27, 101, 3, "R", 27, 101, 4, 27, 101, 5, "B", 27, 101, 6, "N", 13, 10, 26))
    Assert.Equal("10 DejaVuSans 0 0.501961 0", esito.Aspetto("V"c))
    Assert.Equal("10 DejaVuSans 1 0 0", esito.Aspetto("R"c))
    Assert.Equal("10 DejaVuSans 0 0 1", esito.Aspetto("B"c))
    Assert.Equal("10 DejaVuSans 0", esito.Aspetto("N"c))

    esito = Stampa(Contenuto("a", 27, 101, 7, 13, 10, 26))
    Assert.StartsWith("Carattere di impostazione colori non riconosciuto in sequenza", esito.Messaggi.Single)
    Assert.Null(esito.PostScript)
  End Sub

  <Fact>
  Sub RitornoCarrello()
    ' A bare CR goes back to the left margin (0.38 in, 27.4 points) of the same row, so the box
    ' drawn over the text starts in the first cell of the first row (11.2 points a row).
    Dim linea As Single() = Stampa(Contenuto("abc", 13, 218, 196, 191, 13, 10, 26)).PrimaLinea
    Assert.InRange(linea(0), 27.4, 34)
    Assert.InRange(linea(1), 27.4, 38)
  End Sub

  <Theory>
  <InlineData("-m:'xx'")>
  <InlineData("-p:Stampante")>
  <InlineData("-z")>
  Sub OpzioniErrate(opzione As String)
    Dim esito As Esito = Attendi(Avvia(Riga, opzione, ConFile))
    Assert.StartsWith("Sintassi :", esito.Messaggi.Single)
    Assert.Null(esito.PostScript)
  End Sub

  <Fact>
  Sub NomeSuPiuArgomenti()
    ' A lone "-" is ignored, and a file name split at its space is joined again.
    Dim parti As String() = ConFile.Split(" "c)
    Assert.NotNull(Attendi(Avvia(Riga, "-", Stampante, parti(0), parti(1))).PostScript)
  End Sub
End Class
