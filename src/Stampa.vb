''' <summary>
''' Prints a text spool file made of printer control bytes on a Windows printer, or shows a preview
''' of it, using System.Drawing.Printing. Main reads the command-line switches and picks and checks
''' the printer, remembering the choice in the user's settings. It then reads the whole file into
''' the module-level Lines array, measures the widest line, chooses A4 portrait, A4 landscape or A3,
''' and starts printing. PD1_PrintPage walks Lines from where the previous page stopped and draws
''' each byte in a fixed-width cell, keeping pitch, style, colour and position in Static locals
''' between pages. Ruled lines go through the helper subs and the VettLO and VettLV fields, and are
''' drawn only when closed, so Main must fill Lines and Carta before PD1 prints.
''' </summary>
Module Stampa
  Public Enum Stile
    Sottile = 0
    Spessa = 1
  End Enum

  ''' <summary>
  ''' Declared WithEvents so that PD1_PrintPage, through its Handles clause, receives every
  ''' PrintPage raised by printing or by the preview.
  ''' </summary>
  Friend WithEvents PD1 As Printing.PrintDocument
  Dim ExeName As String
  ''' <summary>
  ''' Holds every byte of the file as an Integer from 0 to 255, in file order. Main fills it during
  ''' the measuring pass and PrintPage reads it by index.
  ''' </summary>
  Dim Lines() As Integer
  ''' <summary>
  ''' Margin in hundredths of an inch, as PageSettings.Margins expects, so the default 38 is 0.38
  ''' in. It is used for all four margins and for the bottom limit in PrintPage, and -m replaces it.
  ''' </summary>
  Dim Margins As Integer = 38
  ''' <summary>
  ''' Paper kind confirmed in Main against the printer's sizes. PrintPage reads it to pick the row
  ''' height and the width scaling.
  ''' </summary>
  Dim Carta As Printing.PaperKind
  Dim Anteprima As Boolean = False
  Dim Deletefile As Boolean
  ''' <summary>
  ''' These three are set by -s and by the ESC 110 and ESC 111 bytes found while measuring. They
  ''' override the paper chosen from the line width.
  ''' </summary>
  Dim ForceA3 As Boolean = False
  Dim ForceA4o As Boolean = False
  Dim ForceA4v As Boolean = False
  Dim FileName As String
  Dim BrshN As New SolidBrush(Color.Black)
  Dim BrshR As New SolidBrush(Color.Red)
  Dim BrshG As New SolidBrush(Color.Green)
  Dim BrshB As New SolidBrush(Color.Blue)
  ''' <summary>
  ''' Pen widths are in inches, because PrintPage switches the Graphics to GraphicsUnit.Inch.
  ''' </summary>
  Dim PennSmall As New Pen(Color.Black, 0.007)
  Dim PennLarge As New Pen(Color.Black, 0.014)
  ''' <summary>
  ''' True while a horizontal line is pending or any vertical line is open. InGrafica reads these
  ''' flags.
  ''' </summary>
  Dim InLineaOr As Boolean = False
  Dim InLineaVert As Boolean = False
  ''' <summary>
  ''' Row 0 holds the single pending horizontal line as start x, row top y and Stile value. A zero x
  ''' marks it empty.
  ''' </summary>
  Dim VettLO(1, 2) As Single
  ''' <summary>
  ''' Each column is one open vertical line, with x, y and Stile in rows 0 to 2. Columns are used
  ''' because ReDim Preserve can only grow the last dimension.
  ''' </summary>
  Dim VettLV(2, 0) As Single

  ''' <summary>
  ''' STAThread is required for the Windows Forms print, preview and message dialogs opened from
  ''' Main.
  ''' </summary>
  <STAThread()> _
  Sub Main()
    'Convert the command line arguments into a single array. 
    Dim CommandLine() As String
    PD1 = New Printing.PrintDocument
    Dim NomeStampante As String
    Dim lp As Integer

    Try
      CommandLine = System.Environment.GetCommandLineArgs
      Dim NotDef As Boolean = False

      ' LastIndexOf is 0-based and Mid is 1-based, so +2 starts just after the last backslash. For
      ' "C:\x\P.exe" the index is 4 and Mid starts at 6, giving "P.exe". With no backslash, -1 + 2
      ' = 1 keeps the whole argument.
      ExeName = Mid(CommandLine(0), CommandLine(0).LastIndexOf("\") + 2)

      For lp = 1 To CommandLine.Length - 1
        ' Only the first two characters choose the switch, compared in lower case. A bare "-" is
        ' skipped, and any other argument raises the syntax message.
        Select Case Left(CommandLine(lp), 2).ToLower
          Case "-p"
            If CommandLine(lp).IndexOf("'") > 0 Then
              ' Takes the text after the first quote. For "-p:'HP" the quote is at index 3, so Mid
              ' starts at 5 and takes 6 - 1 - 3 = 2 characters, giving "HP". For "-p:'HP'" it
              ' gives "HP'".
              NomeStampante = Mid(CommandLine(lp), CommandLine(lp).IndexOf("'") + 2, Len(CommandLine(lp)) - 1 - CommandLine(lp).IndexOf("'"))
            Else
              ' An empty message makes the Catch show only the syntax text (without one the exception
              ' has a default message).
              Throw New System.ApplicationException("")
            End If
            Do Until Right(CommandLine(lp), 1) = "'"
              lp += 1
              NomeStampante &= " " & CommandLine(lp)
              If lp > CommandLine.Length Then Throw New System.ApplicationException("")
            Loop
            NomeStampante = Left(NomeStampante, NomeStampante.Length - 1)
          Case "-f"
            If CommandLine(lp).IndexOf("'") > 0 Then
              FileName = Mid(CommandLine(lp), CommandLine(lp).IndexOf("'") + 2, Len(CommandLine(lp)) - 1 - CommandLine(lp).IndexOf("'"))
            Else
              Throw New System.ApplicationException("")
            End If

            Do Until Right(CommandLine(lp), 1) = "'"
              lp += 1
              FileName &= " " & CommandLine(lp)
              If lp > CommandLine.Length Then Throw New System.ApplicationException("")
            Loop
            FileName = Left(FileName, FileName.Length - 1)
          Case "-c"
            NotDef = True
          Case "-d"
            Deletefile = True
          Case "-a"
            Anteprima = True
          Case "-s"
            ForceA3 = True
          Case "-m"
            Dim lpm As Object
            If CommandLine(lp).IndexOf("'") > 0 Then
              ' Unlike -p and -f, the extra -1 drops the closing quote here, so "-m:'25'" gives
              ' "25". The value must fit in one argument.
              lpm = Mid(CommandLine(lp), CommandLine(lp).IndexOf("'") + 2, Len(CommandLine(lp)) - 1 - CommandLine(lp).IndexOf("'") - 1)
            Else
              Throw New System.ApplicationException("")
            End If
            If IsNumeric(lpm) Then
              Margins = lpm
            Else
              Throw New System.ApplicationException("")
            End If
          Case "-"
            ' Non fa niente : è un opzione non riconosciuta.
          Case Else
            Throw New System.ApplicationException("")
        End Select
      Next

      ' In Visual Basic a Nothing string equals "", so a missing -f also stops here, with the
      ' message shown above the syntax text.
      If FileName = "" Then Throw New System.ApplicationException("Inserire il percorso del file da stampare")

      ' Determina il nome di default della stampante
      If NomeStampante = "" Then NomeStampante = GetSetting("RendaliaPrn", "Configurazione", "Nome Stampante", "")

      ' With -c the dialog is always shown. Without it, a known name skips straight to validation,
      ' and an empty name still opens the dialog.
      If NotDef = True Then
      ElseIf NomeStampante <> "" Then
        GoTo StampanteScelta
      End If

SelPrinter:
      With New PrintDialog
        ' Preselects the remembered or requested printer in the dialog.
        If NomeStampante <> "" Then PD1.DefaultPageSettings.PrinterSettings.PrinterName = NomeStampante
        .Document = PD1
        If .ShowDialog() = DialogResult.OK Then
          NomeStampante = PD1.DefaultPageSettings.PrinterSettings.PrinterName
          SaveSetting("RendaliaPrn", "Configurazione", "Nome Stampante", NomeStampante)
        Else
          ' Cancelling ends the program without printing and without deleting the file.
          Exit Sub
        End If
        .Dispose()
      End With
StampanteScelta:

      Try
        PD1.DefaultPageSettings.PrinterSettings.PrinterName = NomeStampante
      Catch ex As NullReferenceException
        ' Mono throws for a printer that is not installed, after taking the name; Windows takes it
        ' and leaves IsValid False, which the test below handles.
      End Try

      ' An invalid name loops back to the dialog, which repeats until a valid printer is chosen or
      ' the dialog is cancelled.
      If PD1.DefaultPageSettings.PrinterSettings.IsValid = False Then
        MsgBox("La stampante selezionata non e' valida." & vbCrLf & "Selezionarne un altra.")
        GoTo SelPrinter
      End If

      PD1.DocumentName = FileName

      ' FileMode.Open requires the file to exist. Otherwise the exception is caught below and
      ' shown with the syntax text.
      Dim MyFile As IO.Stream = New IO.FileStream(FileName, IO.FileMode.Open)

      ' PS is the page length read from ESC 67, and Pitch is the characters per inch. Both start
      ' at 66 and 10 and feed the paper choice.
      Dim PS As Integer = 66
      Dim Pitch As Integer = 10

      Dim LarghezzaMassima, LarghezzaRiga As Single
      Dim Compresso, Espanso As Boolean
      Dim TipoCarta As Printing.PaperKind
      Dim Lunghezza As Integer = 0
      ' The array is sized to the file length. Every ReadByte below stores its byte at the next
      ' Lunghezza, including the bytes read inside an escape sequence.
      ReDim Lines(MyFile.Length - 1)
      Do While MyFile.Position < MyFile.Length

        Lines(Lunghezza) = MyFile.ReadByte
        Select Case Lines(Lunghezza)
          Case 12, 13
            ' A CR or form feed as the last byte ends the pass without reading past the end of the
            ' file.
            If Lunghezza = MyFile.Length - 1 Then Exit Do
            ' LarghezzaMassima keeps the widest line seen, in inches; it drives the paper choice below.
            LarghezzaMassima = IIf(LarghezzaRiga > LarghezzaMassima, LarghezzaRiga, LarghezzaMassima)
            LarghezzaRiga = 0

            Lunghezza = Lunghezza + 1
            Lines(Lunghezza) = MyFile.ReadByte
            ' After CR or form feed the next byte is read at once. LF also clears expanded mode,
            ' which PrintPage likewise clears on CR LF.
            Select Case Lines(Lunghezza)
              Case 10
                Espanso = False
                LarghezzaMassima = IIf(LarghezzaRiga > LarghezzaMassima, LarghezzaRiga, LarghezzaMassima)
                LarghezzaRiga = 0
              Case Else
            End Select
          Case 27
            Lunghezza = Lunghezza + 1
            Lines(Lunghezza) = MyFile.ReadByte
            Select Case Lines(Lunghezza)
              ' ESC 67 takes one parameter byte, which becomes PS. A value above 66 makes the
              ' paper choice below fail.
              Case 67 ' 343/479/...
                Lunghezza = Lunghezza + 1
                Lines(Lunghezza) = MyFile.ReadByte
                PS = Lines(Lunghezza)
              Case 80
                Pitch = 10
              Case 77
                Pitch = 12
              Case 103
                Pitch = 15
              Case 71
              Case 72
              Case 52
              Case 53
              Case 101
                Lunghezza = Lunghezza + 1
                Lines(Lunghezza) = MyFile.ReadByte
                ' Only colour codes 1 to 6 are accepted. Any other code stops the program with a
                ' message before anything is printed.
                Select Case Lines(Lunghezza)
                  Case 1
                  Case 2
                  Case 3
                  Case 4
                  Case 5
                  Case 6
                  Case Else
                    MsgBox("Carattere di impostazione colori non riconosciuto in sequenza" & vbCrLf & "27 + 101 + chr(" & Lines(Lunghezza) & ")" & vbCrLf & "Contattare il programmatore.", MsgBoxStyle.Critical)
                    Exit Sub
                End Select
              Case 110
                ' ESC 110 forces A4 portrait and ESC 111 forces A4 landscape. Each is set only if
                ' the other is still False, so the first one in the file wins.
                If ForceA4o = False Then ForceA4v = True
              Case 111
                If ForceA4v = False Then ForceA4o = True
            End Select

          Case 18
            Compresso = False
          Case 15
            Compresso = True
          Case 14
            Espanso = True
          Case 20
            Espanso = False
          Case 26 ' Carattere di chiusura forzata del file txt
          Case Else
            ' At 15 cpi, compressed and expanded modes are ignored for width, and each character
            ' adds 1/15 in.
            If Pitch = 15 Then
              LarghezzaRiga += 1 / Pitch
            Else
              If Espanso = False And Compresso = False Then
                LarghezzaRiga += 1 / Pitch
              ElseIf Compresso = True And Espanso = False Then
                Select Case Pitch
                  Case 10
                    LarghezzaRiga += 0.058343057176196034
                  Case 12
                    LarghezzaRiga += 0.04861921431349669
                End Select
              ElseIf Compresso = True And Espanso = True Then
                Select Case Pitch
                  Case 10
                    LarghezzaRiga += 0.11668611435239207
                  Case 12
                    LarghezzaRiga += 0.09723842862699338
                End Select
              ElseIf Compresso = False And Espanso = True Then
                ' Expanded mode halves the pitch, so at 10 cpi each character adds 1 / 5 = 0.2 in.
                LarghezzaRiga += 1 / (Pitch / 2)
              End If
            End If
        End Select

        Lunghezza += 1
      Loop
      MyFile.Close()
RifCarta:
      ' A forced orientation jumps straight into the matching branch. This skips the margin setup
      ' and the width and PS tests.
      If ForceA4v = True Then GoTo StampaA4_10_12
      If ForceA4o = True Then GoTo StampaA4_15

      ' Margin values are in hundredths of an inch.
      PD1.DefaultPageSettings.Margins.Left = Margins
      PD1.DefaultPageSettings.Margins.Right = Margins
      PD1.DefaultPageSettings.Margins.Top = Margins
      PD1.DefaultPageSettings.Margins.Bottom = Margins

      ' Truncates to hundredths so that accumulated float error passes the 8 in limit. For
      ' example, 80 × 0.1 summing to 8.0000001 becomes Int(800.00001) / 100 = 8.
      LarghezzaMassima = Int(LarghezzaMassima * 100) / 100

      ' Se la foratura non è quella classica.
      If ForceA3 = True Then
        TipoCarta = Printing.PaperKind.A3
        PD1.DefaultPageSettings.Landscape = True
      Else
        ' A widest line up to 8.0 in goes portrait, e.g. 80 columns at 10 cpi, since PrintPage
        ' scales A4 portrait to 8 in. Landscape takes above 8.0 to 13.6 in, e.g. 132 at 15 cpi =
        ' 8.8 in, 132 at 10 cpi = 13.2 in. Wider lines, or PS above 66, stop with a message unless
        ' -s is given.
        If LarghezzaMassima <= 8 And PS <= 66 Then
StampaA4_10_12:
          TipoCarta = Printing.PaperKind.A4
          PD1.DefaultPageSettings.Landscape = False
        ElseIf LarghezzaMassima <= 13.6F And PS <= 66 Then
StampaA4_15:    TipoCarta = Printing.PaperKind.A4
          PD1.DefaultPageSettings.Landscape = True
        Else
          MsgBox("Formato carta non supportato!")
          Exit Sub
        End If
      End If

      ' Applies -s again after the branches, so A3 landscape still wins when an ESC 110 or ESC 111
      ' jump went past the first test.
      If ForceA3 = True Then
        TipoCarta = Printing.PaperKind.A3
        PD1.DefaultPageSettings.Landscape = True
      End If

      Dim intCarta As Integer = -1
      Dim cnt As Integer = 0

      ' Legge tutti i formati foglio supportati da questa stampante
      For Each s As Printing.PaperSize In PD1.DefaultPageSettings.PrinterSettings.PaperSizes
        If s.Kind = TipoCarta Then
          ' Carta is set only when the printer lists the kind, and PrintPage depends on it.
          Carta = TipoCarta
          intCarta = cnt
        End If
        cnt += 1
      Next

      If intCarta = -1 Then Throw New System.ApplicationException("Questa Stampante non supporta il formato " & TipoCarta.ToString)

      PD1.DefaultPageSettings.PaperSize = PD1.PrinterSettings.PaperSizes(intCarta)

      ' StandardPrintController prints without the status dialog that PrintDocument shows by
      ' default.
      PD1.PrintController = New Drawing.Printing.StandardPrintController

      ' Both paths raise PrintPage. Printing from the preview window runs the pages again, which
      ' the index reset in PrintPage supports.
      If Anteprima = True Then
        With New PrintPreviewDialog
          .Document = PD1
          .ShowDialog()
        End With
      Else
        PD1.Print()
      End If

      PD1.Dispose()

      ' With -d the spool file is deleted only after a completed print or preview. Errors and
      ' cancellation return earlier.
      If Deletefile = True Then IO.File.Delete(FileName)


    Catch ex As Exception
      ' The syntax text shows the current Margins, which -m may already have changed before the
      ' error.
      MsgBox(IIf(ex.Message = "", "", ex.Message & vbCrLf & vbCrLf) & "Sintassi : " & vbCrLf & ExeName & " -p:'PrinterName -f:'FileName' -c" & vbCrLf & "-p:'Nome della stampante Windows'" & vbCrLf & "-f:'Percorso del file'" & vbCrLf & "-c Forza la selezione della stampante" & vbCrLf & "-d Elimina il file di spool dopo la stampa" & vbCrLf & "-a Esegue solo l'anteprima" & vbCrLf & "-s Forza formato A3" & vbCrLf & "-m:'00' Imposta la dimensione dei margini (default: " & Margins & ")" & vbCrLf & vbCrLf & "Caratteri di controllo personalizzati (colori/forzatura foglio)" & vbCrLf & " Versione : " & Windows.Forms.Application.ProductVersion & vbCrLf & "(C) Rendalia di Mario Rossi." & vbCrLf & "Tutti i diritti riservati.")
    End Try

  End Sub

  ''' <summary>
  ''' Draws one page per call, resuming at the Static Lines_Index. It stops at a form feed, at CR LF
  ''' when a page break is pending, or when the next row would pass the bottom margin, and sets
  ''' HasMorePages if at least two bytes remain.
  ''' </summary>
  Private Sub PD1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PD1.PrintPage

    ' Stampa riga per riga
    Dim NewPage As Boolean
    Dim SpostX As Single
    Dim SpazioRighe As Single
    Static dFontSize As Single ' indica l'altezza dei caratteri
    Static Grassetto As Boolean
    Static Corsivo As Boolean
    Static Compresso As Boolean
    Static Espanso As Boolean
    Static Verde As Boolean
    Static Rosso As Boolean
    Static Blu As Boolean
    Static LineeDaNonStampare As Integer
    Static Lines_Index As Integer
    Static fontFace As Font
    Dim px As Single
    Dim py As Single
    Dim StileFont As FontStyle
    Dim Orizzontale As Boolean
    Dim Carattere As Char

    Try

      ' Azzera le precedenti
      ReDim VettLO(1, 2)
      ReDim VettLV(2, 0)

      Orizzontale = e.PageSettings.Landscape
      NewPage = False

      ' Drawing is in inches, while MarginBounds and PageBounds are in hundredths, hence the /100
      ' conversions below.
      e.Graphics.PageUnit = GraphicsUnit.Inch

      ' Row height in inches. A4 landscape uses a shorter row than portrait or A3.
      If Carta = Drawing.Printing.PaperKind.A3 Then
        SpazioRighe = 0.1559
      ElseIf Carta = Drawing.Printing.PaperKind.A4 Then
        If Orizzontale = False Then
          SpazioRighe = 0.1559
        Else
          SpazioRighe = 0.1039
        End If
      End If


      SpostX = 0
      py = e.MarginBounds.Top / 100
      px = e.MarginBounds.Left / 100

      ' A Static initializer runs only on the first call, so Cpi starts at 10 and afterwards keeps
      ' the last ESC pitch across pages and later print runs.
      Static Cpi As Single = IIf(Cpi = 0, 10, Cpi) ' indica la larghezza in cpi

      Static dCpi As Single = Cpi

      ' Resumes from the index saved by the previous page instead of restarting at 0.
      For Lines_Index = Lines_Index To Lines.Length - 1
        Select Case Lines(Lines_Index)
          Case 27
            Lines_Index += 1
            Select Case Lines(Lines_Index)
              Case 67 ' 343/479/...
                ' Skips the page-length parameter, which Main has already read.
                Lines_Index += 1
               
              ' These font sizes are provisional. The Case Else branch recomputes dFontSize from
              ' Cpi and the modes before each drawn byte.
              Case 80
                Cpi = 10
                dFontSize = 7.5
              Case 77
                Cpi = 12
                dFontSize = 7
              Case 103
                Cpi = 15
                dFontSize = 4
              Case 71
                Grassetto = True
              Case 72
                Grassetto = False
              Case 52
                Corsivo = True
              Case 53
                Corsivo = False
              Case 101
                Lines_Index += 1
                Select Case Lines(Lines_Index)
                  Case 1
                    ' Turning a colour on clears the other two, while each off code clears only
                    ' its own colour.
                    Verde = True : Rosso = False : Blu = False
                  Case 2
                    Verde = False
                  Case 3
                    Rosso = True : Verde = False : Blu = False
                  Case 4
                    Rosso = False
                  Case 5
                    Blu = True : Verde = False : Rosso = False
                  Case 6
                    Blu = False
                End Select
              ' ESC 110 and ESC 111 only matter to the paper choice in Main.
              Case 110
                ' Nothing
              Case 111
                ' Nothing
            End Select

          Case 18
            Compresso = False
          Case 15
            Compresso = True
          Case 14
            Espanso = True
          Case 20
            Espanso = False
          Case 12
            NewPage = True
' Also reached from CR LF and from a full page. A pending break starts a new page if at least two
' bytes follow. A break or LF at the second-to-last or last byte finishes the job and resets the
' position for a later print.
FinPag:     If NewPage = True And Lines_Index < Lines.Length - 2 Then
              ' Steps past the break byte, so the next page begins at the byte after it. For a
              ' 100-byte file with a break at index 50, the next call starts at 51.
              e.HasMorePages = True
              Lines_Index += 1
              Exit For
            ElseIf Lines_Index >= Lines.Length - 2 Then
              e.HasMorePages = False : LineeDaNonStampare = 0 : Lines_Index = 0
              Exit Sub
            End If
          Case 13
            ' Every CR returns to the left margin. Only CR followed by LF moves down a row and
            ' ends expanded mode, so a lone CR overprints the same row.
            px = e.MarginBounds.Left / 100
            Select Case Lines(Lines_Index + 1)
              Case 10
                Lines_Index += 1
                Espanso = False
                py += SpazioRighe
                ' Goes to FinPag, which ends the page only when a page break is pending and
                ' otherwise continues with the next byte.
                GoTo FinPag

            End Select
          Case 26 ' Carattere di chiusura forzata del file "end of file"
            ' Byte 26 draws nothing and takes no cell. Only the page-full check runs for it.
            GoTo PaginaPiena
          Case Else
            ' Picks the effective pitch dCpi and the font size from Cpi and the modes. For
            ' example, 10 cpi expanded gives dCpi 5, a cell twice as wide.
            If Espanso = False And Compresso = False Then
              If Cpi = 15 Then
                dCpi = 15
                dFontSize = 5
              Else
                dCpi = IIf(Cpi = 10, 10, 12)
                dFontSize = IIf(Cpi = 10, 7.5, 7)
              End If
            End If

            If Compresso = False And Espanso = True Then
              If Cpi = 15 Then
                dCpi = 7.5
                dFontSize = 7
              Else
                dCpi = IIf(Cpi = 10, 5, 6)
                dFontSize = IIf(Cpi = 10, 9, 8.5)
              End If

            End If

            If Compresso = True And Espanso = False Then
              If Cpi = 15 Then
                ' End terminates the whole application immediately, closing the job along with it.
                MsgBox("15 Cpi compresso - Non possibile!")
                End
              Else
                dCpi = IIf(Cpi = 10, 17.14, 20.568)
                dFontSize = IIf(Cpi = 10, 5.5, 4.5)
              End If
            End If
            If Compresso = True And Espanso = True Then
              If Cpi = 15 Then
                MsgBox("15 Cpi Compresso+Espanso - Non possibile!")
                End
              Else
                dCpi = IIf(Cpi = 10, 8.57, 10.284)
                dFontSize = IIf(Cpi = 10, 6.5, 5.5)
              End If
            End If

            ' Cell width: 1/dCpi in, scaled by the margin width over the nominal line width. For
            ' an A4 portrait margin width of 750, SpostX = 0.1 × 7.5 / 8 = 0.09375 in, so 80
            ' columns fill exactly 7.5 in.
            If Carta = Drawing.Printing.PaperKind.A3 Then
              SpostX = 1 / dCpi * (e.MarginBounds.Width / 100) / 16.5
            ElseIf Carta = Drawing.Printing.PaperKind.A4 Then
              If Orizzontale = False Then
                SpostX = 1 / dCpi * (e.MarginBounds.Width / 100) / 8
              Else
                SpostX = 1 / dCpi * (e.MarginBounds.Width / 100) / 13.8
              End If
            End If

            StileFont = FontStyle.Regular
            If Grassetto = True Then StileFont = FontStyle.Bold
            If Corsivo = True Then StileFont = StileFont Or FontStyle.Italic

            ' A new font is built for every printed byte, so the previous one is disposed first.
            If fontFace IsNot Nothing Then fontFace.Dispose()
            fontFace = New Font("Verdana", dFontSize, StileFont)

            ' Nothing marks a byte that draws no glyph. The ruled-line cases leave it that way.
            Carattere = Nothing
            Select Case Lines(Lines_Index)

              ' Bytes 179 to 218 open or close ruled lines instead of printing. A horizontal start
              ' records the cell's left edge (px) and a vertical one its right edge (px + SpostX);
              ' the helpers then draw through the cell centres.
              Case 179
              Case 180
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 181
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 182
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 183
                ' Bytes 183 and 212 act as line corners only while a line is open. Otherwise they
                ' print an accented capital.
                If InGrafica() = True Then
                  FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
                  IniziaLineaVert(px + SpostX, py, Stile.Spessa)
                Else
                  Carattere = "À"
                End If
              Case 184
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
                IniziaLineaVert(px + SpostX, py, Stile.Sottile)
              Case 185
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 186 ' Nothing
              Case 187
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
                IniziaLineaVert(px + SpostX, py, Stile.Spessa)
              Case 188
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 189
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 190
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 191
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
                IniziaLineaVert(px + SpostX, py, Stile.Sottile)
              Case 192
                IniziaLineaOrizz(px, py, Stile.Sottile)
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 193
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 194
                IniziaLineaVert(px + SpostX, py, Stile.Sottile)
              Case 195
                IniziaLineaOrizz(px, py, Stile.Sottile)
              Case 196 ' Nothing
              Case 197 ' Nothing
              Case 198
                IniziaLineaOrizz(px, py, Stile.Spessa)
              Case 199
                IniziaLineaOrizz(px, py, Stile.Sottile)
              Case 200
                IniziaLineaOrizz(px, py, Stile.Spessa)
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 201
                IniziaLineaOrizz(px, py, Stile.Spessa)
                IniziaLineaVert(px + SpostX, py, Stile.Spessa)
              Case 202
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 203
                IniziaLineaVert(px + SpostX, py, Stile.Spessa)
              Case 204
                IniziaLineaOrizz(px, py, Stile.Spessa)
              Case 205 ' Nothing
              Case 206 ' Nothing
              Case 207
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 208
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 209
                IniziaLineaVert(px + SpostX, py, Stile.Sottile)
              Case 210
                IniziaLineaVert(px + SpostX, py, Stile.Spessa)
              Case 211
                IniziaLineaOrizz(px, py, Stile.Sottile)
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)

              Case 212

                If InGrafica() = True Then
                  IniziaLineaOrizz(px, py, Stile.Spessa)
                  FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
                Else
                  Carattere = "È"
                End If
              Case 213
                IniziaLineaOrizz(px, py, Stile.Spessa)
                IniziaLineaVert(px + SpostX, py, Stile.Sottile)
              Case 214
                IniziaLineaOrizz(px, py, Stile.Sottile)
                IniziaLineaVert(px + SpostX, py, Stile.Spessa)
              Case 215 ' Nothing
              Case 216 ' Nothing
              Case 217
                FineLineaOrizz(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
                FineLineaVert(px + SpostX, py, e.Graphics, SpostX, SpazioRighe)
              Case 218
                IniziaLineaOrizz(px, py, Stile.Sottile)
                IniziaLineaVert(px + SpostX, py, Stile.Sottile)
              ' Bytes with a matching case are mapped to the accented letter named in their
              ' comment, not printed as the same code point.
              Case 130 ' é
                Carattere = "é"
              Case 138 ' è
                Carattere = "è"
              Case 149 ' ò
                Carattere = "ò"
              Case 141 ' ì
                Carattere = "ì"
              Case 151 ' ù
                Carattere = "ù"
              Case 133 ' à
                Carattere = "à"
              Case 135 ' ç
                Carattere = "ç"
              Case 167, 248 ' °
                Carattere = "°"
              Case 144 ' É
                Carattere = "É"
              Case 222 ' Ì
                Carattere = "Ì"
              Case 224 ' Ó
                Carattere = "Ó"
              Case 227 ' Ò
                Carattere = "Ò"
              Case 233 ' Ú
                Carattere = "Ú"
              Case 235 ' Ù
                Carattere = "Ù"

              Case Else
                ' Any other byte is printed as the Unicode character with the same number.
                Carattere = ChrW(Lines(Lines_Index))
            End Select

            ' A Char set to Nothing equals ChrW(0), so a 0 byte in the file also draws nothing.
            If Carattere = Nothing Then
            ElseIf Verde = True Then
              ' Centres the glyph in its cell: x = px + SpostX/2 minus half the text width, and y
              ' likewise within the row height. Green takes precedence over blue, then red, then
              ' black.
              e.Graphics.DrawString(Carattere, fontFace, BrshG, px + SpostX / 2 - e.Graphics.MeasureString(Carattere, fontFace).Width / 2, py + SpazioRighe / 2 - e.Graphics.MeasureString(Carattere, fontFace).Height / 2)
            ElseIf Blu = True Then
              e.Graphics.DrawString(Carattere, fontFace, BrshB, px + SpostX / 2 - e.Graphics.MeasureString(Carattere, fontFace).Width / 2, py + SpazioRighe / 2 - e.Graphics.MeasureString(Carattere, fontFace).Height / 2)
            ElseIf Rosso = True Then
              e.Graphics.DrawString(Carattere, fontFace, BrshR, px + SpostX / 2 - e.Graphics.MeasureString(Carattere, fontFace).Width / 2, py + SpazioRighe / 2 - e.Graphics.MeasureString(Carattere, fontFace).Height / 2)
            Else
              e.Graphics.DrawString(Carattere, fontFace, BrshN, px + SpostX / 2 - e.Graphics.MeasureString(Carattere, fontFace).Width / 2, py + SpazioRighe / 2 - e.Graphics.MeasureString(Carattere, fontFace).Height / 2)
            End If
            ' Line and blank bytes also advance by one cell, keeping the columns aligned with the
            ' text.
            px += SpostX
        End Select
' Runs after every byte. For A4 portrait at 11.69 in and the default margin, a row starting at py
' where py + 0.1559 ≥ 11.31 forces a page break.
PaginaPiena: If py + SpazioRighe >= (e.PageBounds.Height / 100 - Margins / 100) Then
          NewPage = True
          GoTo FinPag
        End If
      Next

      ' Reached after Exit For at a page break or when the loop passes the last byte.
      LineeDaNonStampare += 1
      ' The file ran out: a later print, e.g. from the preview, starts again from the first byte.
      If e.HasMorePages = False Then LineeDaNonStampare = 0 : Lines_Index = 0

      Exit Sub
    Catch ex As Exception
      ' An error is shown and the handler returns, leaving the Static state as it was.
      MsgBox(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' True while a horizontal line is pending or at least one vertical line is open.
  ''' </summary>
  Private Function InGrafica() As Boolean
    If InLineaOr = False And InLineaVert = False Then
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Only one horizontal line can be pending, so a second start replaces the first without drawing
  ''' it.
  ''' </summary>
  Private Sub IniziaLineaOrizz(ByVal x As Single, ByVal y As Single, ByVal penna As Stile)
    InLineaOr = True
    VettLO(0, 0) = x
    VettLO(0, 1) = y
    VettLO(0, 2) = penna
  End Sub
  Private Sub FineLineaOrizz(ByVal x As Single, ByVal y As Single, ByVal g As System.Drawing.Graphics, ByVal spostX As Single, ByVal spaziotrarighe As Single)
    ' A zero x in the stored start means no line is pending. For example, a start at px 1.0 with
    ' SpostX 0.1 and an end at x 2.1 draws from 1.05 to 2.05.
    If VettLO(0, 0) = 0 Or x = 0 Then Exit Sub

    ' An end on a different row leaves the pending line untouched and draws nothing.
    If VettLO(0, 1) <> y Then Exit Sub

    ' Runs from the centre of the start cell to the centre of the end cell, at the row's
    ' mid-height. The pen field holds Stile as a Single: Sottile is thin, anything else thick.
    g.DrawLine(IIf(VettLO(0, 2) = Stile.Sottile, PennSmall, PennLarge), VettLO(0, 0) + spostX / 2, VettLO(0, 1) + spaziotrarighe / 2, x - spostX / 2, y + spaziotrarighe / 2)

    ' Azzera il contenuto della variabile
    ReDim VettLO(1, 2)

    InLineaOr = False
  End Sub

  ''' <summary>
  ''' Stores a new open vertical line, reusing the first column whose x is 0 and growing VettLV by
  ''' one column when none is free.
  ''' </summary>
  Private Sub IniziaLineaVert(ByVal x As Single, ByVal y As Single, ByVal penna As Stile)
    InLineaVert = True

    Dim UBound As Integer = VettLV.GetUpperBound(1)
    For n As Integer = 0 To UBound
      If VettLV(0, n) = 0 Then
        VettLV(0, n) = x
        VettLV(1, n) = y
        VettLV(2, n) = penna
        Exit Sub
      End If
    Next
    ReDim Preserve VettLV(2, UBound + 1)
    VettLV(0, UBound + 1) = x
    VettLV(1, UBound + 1) = y
    VettLV(2, UBound + 1) = penna
  End Sub

  ''' <summary>
  ''' Closes the first open vertical line whose x equals x exactly, drawing from the start row's
  ''' mid-height to this row's mid-height at the cell centre.
  ''' </summary>
  Private Sub FineLineaVert(ByVal x As Single, ByVal y As Single, ByVal g As System.Drawing.Graphics, ByVal spostX As Single, ByVal spaziotrarighe As Single)
    If x = 0 Then Exit Sub
    If y = 0 Then Exit Sub


    Dim UBound As Integer = VettLV.GetUpperBound(1)

    For n As Integer = 0 To UBound

      ' The match uses exact Single equality, so the end must fall at the same px + SpostX as the
      ' start, which needs identical cell widths on both rows.
      If VettLV(0, n) = x Then

        g.DrawLine(IIf(VettLV(2, n) = Stile.Sottile, PennSmall, PennLarge), VettLV(0, n) - spostX / 2, VettLV(1, n) + spaziotrarighe / 2, x - spostX / 2, y + spaziotrarighe / 2)

        ' Zeroing the column frees it for reuse by IniziaLineaVert.
        VettLV(0, n) = 0
        VettLV(1, n) = 0
        VettLV(2, n) = 0
        Exit For
      End If
    Next
    ' The flag stays set while any vertical line is still open.
    InLineaVert = False
    ' Recomputes the flag from the remaining columns, so InGrafica stays True while any vertical
    ' line remains open.
    For n As Integer = 0 To UBound
      If VettLV(0, n) <> 0 Then InLineaVert = True
    Next
  End Sub
End Module
