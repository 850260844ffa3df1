' A stand-in for the Windows programs SYNEVEL starts (cmd, net, mstsc.exe, lsgrab.exe, ...).
' One program, copied under each name in names.txt and appfiles.txt. It records every call as
' "yyyy-MM-dd HH:mm:ss<TAB>name<TAB>arguments" in the file named by SYNEVEL_CALLS (else calls.log
' beside it) and exits 0. cmd without /c runs the lines it reads with /bin/sh; lsgrab.exe writes a
' stand-in screen picture.
Module Program

    Function Main() As Integer
        Dim exe As String = Reflection.Assembly.GetEntryAssembly().Location
        Dim name As String = Path.GetFileName(exe)
        Dim rest As String = RawArguments()
        Record(exe, name, rest)
        Select Case name.ToLowerInvariant()
            Case "cmd", "cmd.exe"
                If Not Regex.IsMatch(rest, "(^|\s)/c(\s|$)", RegexOptions.IgnoreCase) Then RunLines(exe, name)
            Case "lsgrab.exe"
                Grab(rest)
        End Select
        Return 0
    End Function

    ' The command line after the program path, as far as the runtime keeps it.
    Function RawArguments() As String
        Dim line As String = Environment.CommandLine
        Dim first As String = Environment.GetCommandLineArgs()(0)
        If line.StartsWith("""" & first & """") Then
            line = line.Substring(first.Length + 2)
        ElseIf line.StartsWith(first) Then
            line = line.Substring(first.Length)
        End If
        Return line.Trim()
    End Function

    Sub Record(exe As String, name As String, text As String)
        Dim log As String = Environment.GetEnvironmentVariable("SYNEVEL_CALLS")
        If String.IsNullOrEmpty(log) Then log = Path.Combine(Path.GetDirectoryName(exe), "calls.log")
        Dim entry As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) &
            vbTab & name & vbTab & text.Replace(vbCr, " ").Replace(vbLf, " ") & vbLf
        ' Several copies may write at once, and an append is not atomic here: they take turns through
        ' a lock file (one left by a copy that died is taken over after 5 s).
        Dim lock As String = log & ".lock"
        For attempt As Integer = 1 To 500
            Try
                Using turn As New FileStream(lock, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose)
                    File.AppendAllText(log, entry)
                End Using
                Exit For
            Catch ex As IOException
                If File.GetLastWriteTime(lock) < DateTime.Now.AddSeconds(-5) Then File.Delete(lock)
                Threading.Thread.Sleep(10)
            End Try
        Next
    End Sub

    ' cmd with redirected input: each line is recorded and run by /bin/sh until "exit".
    Sub RunLines(exe As String, name As String)
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Record(exe, name, "stdin: " & line)
            If line.Trim().ToLowerInvariant() = "exit" Then Exit While
            If line.Trim() <> "" Then
                ' Single quotes keep the line as one argument for the runtime's argument splitting.
                Dim info As New ProcessStartInfo("/bin/sh", "-c '" & line.Replace("'", "'\''") & "'")
                info.UseShellExecute = False
                info.RedirectStandardInput = True
                info.RedirectStandardOutput = True
                Try
                    Using p As Process = Process.Start(info)
                        p.StandardInput.Close()
                        Console.Out.Write(p.StandardOutput.ReadToEnd())
                        p.WaitForExit()
                    End Using
                Catch ex As Exception
                    Console.Out.WriteLine(ex.Message)
                End Try
                Console.Out.Flush()
            End If
            line = Console.ReadLine()
        End While
        ' On Windows the caller sees cmd's exit as its output ends; Mono notices a child's exit a
        ' little later. A short sleep holding this output open lets the exit be seen first.
        Process.Start(New ProcessStartInfo("sleep", "0.3") With {.UseShellExecute = False})
    End Sub

    ' lsgrab.exe /c:<computer> /p:"<folder>\" writes <folder>/<computer>.jpg.
    Sub Grab(rest As String)
        Dim c As Match = Regex.Match(rest, "/c:""?([^""\s]+)", RegexOptions.IgnoreCase)
        Dim f As Match = Regex.Match(rest, "/p:(.*)$", RegexOptions.IgnoreCase)
        If Not c.Success Then Return
        Dim folder As String = If(f.Success, f.Groups(1).Value, ".").Replace("""", "").Trim().TrimEnd("\"c).Replace("\", "/")
        If folder = "" Then folder = "."
        Dim computer As String = c.Groups(1).Value
        Using bmp As New Bitmap(1024, 768), g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using back As New LinearGradientBrush(New Rectangle(0, 0, 1024, 768), Color.FromArgb(235, 242, 250), Color.FromArgb(200, 215, 235), 45.0F)
                g.FillRectangle(back, 0, 0, 1024, 768)
            End Using
            Dim rnd As New Random(computer.GetHashCode())
            For i As Integer = 0 To 24
                Using b As New SolidBrush(Color.FromArgb(60, rnd.Next(256), rnd.Next(256), rnd.Next(256)))
                    g.FillEllipse(b, rnd.Next(-100, 1000), rnd.Next(-100, 740), rnd.Next(40, 260), rnd.Next(40, 260))
                End Using
            Next
            g.FillRectangle(Brushes.SteelBlue, 0, 728, 1024, 40)
            Using big As New Font(FontFamily.GenericSansSerif, 40, FontStyle.Bold), small As New Font(FontFamily.GenericSansSerif, 20)
                g.DrawString(computer, big, Brushes.Black, 60, 280)
                g.DrawString(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), small, Brushes.Black, 64, 350)
                g.DrawString("stand-in screen", small, Brushes.White, 10, 732)
            End Using
            Dim jpeg As ImageCodecInfo = Array.Find(ImageCodecInfo.GetImageEncoders(), Function(e) e.MimeType = "image/jpeg")
            Dim ps As New EncoderParameters(1)
            ps.Param(0) = New EncoderParameter(Encoder.Quality, 100L)
            bmp.Save(Path.Combine(folder, computer & ".jpg"), jpeg, ps)
        End Using
    End Sub

End Module
