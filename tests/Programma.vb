<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built program as its users start it, on the X display and the stand-in printer
''' Stampante of stubs/, answers its windows with xdotool and reads what the printer received.
''' </summary>
Module Programma
  ' Where stubs/stampante.sh makes the queue Stampante write each job.
  ReadOnly Uscita As String = If(Environment.GetEnvironmentVariable("STAMPANTE_FILE"), "/tmp/stampante.ps")
  Public ReadOnly Spool As String = Path.Combine(Path.GetTempPath(), "spool prova.txt")
  Public ReadOnly ConFile As String = "-f:'" & Spool & "'"
  Public Const Stampante As String = "-p:'Stampante'"
  Friend ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

  ''' <summary>
  ''' Writes the spool file (none when contenuto is Nothing), clears the last job and starts the
  ''' program with the options, each one argument.
  ''' </summary>
  Function Avvia(contenuto As Byte(), ParamArray opzioni() As String) As Process
    If contenuto IsNot Nothing Then File.WriteAllBytes(Spool, contenuto)
    File.Delete(Uscita)
    Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Stampa2002MOD.exe")
    Return Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & String.Join(""" """, opzioni) & """") With {.UseShellExecute = False})
  End Function

  ''' <summary>
  ''' Until the program ends (60 s at most): copies the text of each message box and answers it,
  ''' and presses the buttons named in pulsanti, in turn, in its other windows. Then waits for
  ''' the print queue to empty.
  ''' </summary>
  Function Attendi(p As Process, ParamArray pulsanti() As String) As Esito
    Dim esito As New Esito
    Dim limite As Date = Now.AddSeconds(60)
    Do Until p.WaitForExit(300)
      If Now > limite Then p.Kill() : Throw New TimeoutException("The program did not end.")
      Dim finestra As String = X("search --onlyvisible --name ^Stampa2002MOD$")
      If finestra <> "" Then
        ' Lets the box take the focus, then the copy land, before the clipboard is read.
        Threading.Thread.Sleep(300)
        X("windowfocus " & finestra.Split(vbLf)(0))
        X("key ctrl+c")
        Threading.Thread.Sleep(300)
        esito.Messaggi.Add(Regex.Split(Comando("xclip", "-o -selection clipboard").Replace(vbCr, ""), "-{20,}\n")(2).Trim)
        X("key Return")
      ElseIf esito.Premuti < pulsanti.Length Then
        Dim pulsante As String = X("search --onlyvisible --name ^" & pulsanti(esito.Premuti) & "$")
        If pulsante <> "" Then
          X("mousemove --window " & pulsante.Split(vbLf)(0) & " 5 5 click 1")
          esito.Premuti += 1
          Threading.Thread.Sleep(1000)
        End If
      End If
    Loop
    Do While Comando("lpstat", "-o") <> ""
      If Now > limite Then Throw New TimeoutException("The print queue did not empty.")
      Threading.Thread.Sleep(300)
    Loop
    If File.Exists(Uscita) Then esito.PostScript = File.ReadAllText(Uscita, Latin1)
    Return esito
  End Function

  ''' <summary>Prints contenuto on Stampante with the options and waits for the end.</summary>
  Function Stampa(contenuto As Byte(), ParamArray opzioni() As String) As Esito
    Return Attendi(Avvia(contenuto, {Stampante, ConFile}.Concat(opzioni).ToArray))
  End Function

  ''' <summary>The bytes of a spool file: strings as Latin-1, numbers as single bytes.</summary>
  Function Contenuto(ParamArray parti() As Object) As Byte()
    Dim b As New List(Of Byte)
    For Each parte As Object In parti
      If TypeOf parte Is String Then b.AddRange(Latin1.GetBytes(parte)) Else b.Add(parte)
    Next
    Return b.ToArray
  End Function

  Function X(argomenti As String) As String
    Return Comando("xdotool", argomenti)
  End Function

  ''' <summary>Runs a command for at most 20 s and returns what it printed.</summary>
  Function Comando(nome As String, argomenti As String) As String
    Dim p As Process = Process.Start(New ProcessStartInfo(nome, argomenti) With {.UseShellExecute = False, .RedirectStandardOutput = True})
    Dim testo = p.StandardOutput.ReadToEndAsync
    If Not p.WaitForExit(20000) Then p.Kill()
    Return testo.Result.Trim
  End Function
End Module

''' <summary>What one run left: the messages shown and the PostScript job (Nothing if none).</summary>
Public Class Esito
  Public Messaggi As New List(Of String)
  ' How many of the buttons asked for were pressed.
  Public Premuti As Integer
  Public PostScript As String

  ''' <summary>The paper of each page: A4 for portrait, 297x210mm for landscape.</summary>
  Function Pagine() As String()
    Return Regex.Matches(PostScript, "^%%PageMedia: (\S+)", RegexOptions.Multiline).Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray
  End Function

  ''' <summary>The drawn characters in drawing order.</summary>
  Function Testo() As String
    Dim ps As String = Path.GetTempFileName, pdf As String = ps & ".pdf"
    File.WriteAllText(ps, PostScript, Latin1)
    Comando("ps2pdf", ps & " " & pdf)
    Return Comando("pdftotext", "-raw " & pdf & " -").Replace(vbLf, "").Replace(vbFormFeed, "")
  End Function

  ''' <summary>Size, font and colour with which the glyph carattere is first drawn.</summary>
  Function Aspetto(carattere As Char) As String
    Dim prima As String = PostScript.Substring(0, PostScript.IndexOf("(" & carattere & ")"))
    Dim font As Integer = Regex.Matches(prima, "/f-(\d+)-0 1 Tf").Cast(Of Match).Last.Groups(1).Value
    Return Regex.Matches(prima, "^([\d.]+) 0 0 -[\d.]+ \S+ \S+ Tm$", RegexOptions.Multiline).Cast(Of Match).Last.Groups(1).Value & " " &
      Regex.Matches(PostScript, "%%BeginResource: font (\S+)")(font).Groups(1).Value & " " &
      Regex.Matches(prima, "^([\d. ]+) (rg|g)$", RegexOptions.Multiline).Cast(Of Match).Last.Groups(1).Value
  End Function

  ''' <summary>The first ruled line's start, in points from the page's top left corner.</summary>
  Function PrimaLinea() As Single()
    Dim m As Match = Regex.Match(PostScript, "([\d.]+) ([\d.]+) m [\d.]+ [\d.]+ l S")
    Return {m.Groups(1).Value, m.Groups(2).Value}
  End Function
End Class
