Imports System.IO.Compression
Imports CyveDex

''' <summary>The utilities of CyveDex that MIDETRA-Miner itself does not call.</summary>
Public Class UtilityTests
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "cdxtests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_Dir)
        ' The short name "CDT" is the prefix of the log file names checked in the debug-log test.
        BRATELIOGlobals.BRATELIOInit("CyveDexTests", "CDT", "1.0", 1)
    End Sub

    <Fact>
    Public Sub LzwRoundTrip()
        ' Repeated words and "ABABABAB" give LZW repeats to find, so fewer codes than characters
        ' come out.
        Dim text = "Berechtigung Berechtigung Berechtigungsübersicht ABABABAB"
        Dim count As Integer
        Dim codes() As Integer = Nothing
        Dim packer As New SWBLCLZW
        ' The character width is set the same way on both coders, since the decompressor must read
        ' the codes as they were written.
        packer.CharacterBytesCount(1)
        ' Compress returns the codes joined by commas and sets count; the codes array can be
        ' longer than count, so only its first count entries are compared.
        Dim packed = packer.Compress(text, count, codes)
        Assert.True(count < text.Length)
        Assert.Equal(packed, String.Join(",", codes.Take(count)))
        Dim unpacker As New SWBLCLZW
        unpacker.CharacterBytesCount(1)
        Assert.Equal(text, unpacker.Decompress(packed))
        ' the same coders again give the same results
        Assert.Equal(packed, packer.Compress(text, count, codes))
        Assert.Equal(text, unpacker.Decompress(packed))
    End Sub

    <Fact>
    Public Sub TextHelpersKeepTheEndOfTheText()
        ' Letters at the end of the text are removed too, while the ")" or "+" before them stays.
        Assert.Equal(")", BRATELIOStringFuncs.RemoveVariableNames("abc)"))
        Assert.Equal("1+", BRATELIOStringFuncs.RemoveVariableNames("1+x"))
        Dim sql = "SELECT 1" & vbLf
        ' A text holding one line ended by LF gives that line without the LF.
        Assert.Equal("SELECT 1", BRATELIOStringFuncs.GetNextLine(sql))
        Assert.Equal("", SWBLIOFuncs.GetFilePath("a.txt"))
    End Sub

    <Fact>
    Public Sub GermanDatesAreReadUnderAnyCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under en-US, "25.12.2024" would not read as day.month.year, so ConvGermanDate must parse
        ' it the German way whatever the culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Assert.Equal(#2024-12-25 10:20:30#, BRATELIOConversions.ConvGermanDate("25.12.2024 10:20:30"))
            Assert.Equal(#2024-12-25#, BRATELIOConversions.ConvGermanDate("25.12.2024"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub MailWithSslSetToZeroGoesToAPlainServer()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint for
        ' G_SMTPPort.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim received As String = ""
        ' a plain SMTP server without STARTTLS, for one mail
        Dim server = Threading.Tasks.Task.Run(
            Sub()
                ' One connection only: the greeting is 220, each command gets 250, DATA gets 354,
                ' and its lines are collected until a lone "." before the 250 that ends the
                ' message; QUIT gets 221.
                Using client = listener.AcceptTcpClient(), stream = client.GetStream(), r As New StreamReader(stream), w As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    w.WriteLine("220 test")
                    Dim line = r.ReadLine()
                    While line IsNot Nothing AndAlso Not line.StartsWith("QUIT")
                        If line.StartsWith("DATA") Then
                            w.WriteLine("354 go")
                            line = r.ReadLine()
                            While line <> "."
                                received &= line & vbLf
                                line = r.ReadLine()
                            End While
                        End If
                        w.WriteLine("250 ok")
                        line = r.ReadLine()
                    End While
                    w.WriteLine("221 bye")
                End Using
            End Sub)
        BRATELIOMail.G_SMTPServer = "127.0.0.1"
        BRATELIOMail.G_SMTPPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        BRATELIOMail.G_SMTPSender = "reports@example.invalid"
        ' A value of 0 sends without TLS to match this plain server; Finally puts back -1 and
        ' stops the listener even when sending fails.
        BRATELIOMail.G_SMTPSSL = 0
        Try
            Assert.True(BRATELIOMail.BRATELIOSendMail("info@example.invalid", "Umsatz", "Anbei"))
            ' The wait lets the server task reach QUIT, so received is complete before the Subject
            ' check.
            Assert.True(server.Wait(10000))
        Finally
            BRATELIOMail.G_SMTPSSL = -1
            listener.Stop()
        End Try
        Assert.Contains("Subject: Umsatz", received)
    End Sub

    <Fact>
    Public Sub ZipsFolderAndFile()
        Dim src = Path.Combine(m_Dir, "daten")
        Directory.CreateDirectory(Path.Combine(src, "unter"))
        File.WriteAllText(Path.Combine(src, "a.txt"), "eins")
        File.WriteAllText(Path.Combine(src, "unter", "b.txt"), "zwei")
        ' The folder zip keeps the subfolder in the entry names; the names are compared with "/"
        ' separators and sorted, since their order is not fixed.
        Assert.True(BRATELIOPacker.BRATELIOZipFolder(src, Path.Combine(m_Dir, "ordner.zip")))
        ' A single-file zip holds one entry with that file's content.
        Assert.True(BRATELIOPacker.BRATELIOZipFile(Path.Combine(src, "a.txt"), Path.Combine(m_Dir, "datei.zip")))
        Using z = ZipFile.OpenRead(Path.Combine(m_Dir, "ordner.zip"))
            Assert.Equal({"a.txt", "unter/b.txt"}, z.Entries.Select(Function(e) e.FullName.Replace("\", "/")).OrderBy(Function(x) x).ToArray())
        End Using
        Using z = ZipFile.OpenRead(Path.Combine(m_Dir, "datei.zip"))
            Using r As New StreamReader(z.Entries.Single().Open())
                Assert.Equal("eins", r.ReadToEnd())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WindowPositionComesBack()
        ' A fresh name keeps positions stored by earlier runs apart, and manual start position
        ' makes Left and Top apply; the bounds are saved, changed, and then must come back.
        Using f As New Form With {.Name = "PosTest" & Guid.NewGuid().ToString("N"), .StartPosition = FormStartPosition.Manual, .Left = 33, .Top = 44, .Width = 321, .Height = 234}
            BRATELIOWindows.SaveWindowPositionAndSize(f)
            f.SetBounds(0, 0, 150, 120)
            BRATELIOWindows.LoadWindowPositionAndSize(f)
            Assert.Equal(New Drawing.Rectangle(33, 44, 321, 234), f.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub DebugLogGoesToItsFileOnlyWhenEnabled()
        BRATELIOGlobals.G_LogPfad = m_Dir
        BRATELIOGlobals.G_LogEnabled = False
        BRATELIODebug.BRATELIODebugPrint(BRATELIODebug.DebType.tINFO, "still")
        ' With logging disabled, no log file is written at all.
        Assert.Empty(Directory.GetFiles(m_Dir, "CDT-Log-*.txt"))
        BRATELIOGlobals.G_LogEnabled = True
        BRATELIODebug.BRATELIODebugPrint(BRATELIODebug.DebType.tERROR, "Fehler im Test")
        ' an unattended run shows no box, so its messages are logged unless the caller says not to
        BRATELIOGlobals.G_StartedByScheduler = True
        BRATELIODialogs.ErrMsgBox("Das Feld Mailadresse fehlt")
        BRATELIODialogs.InfoBox("nicht ins Log", "", False)
        BRATELIOGlobals.G_StartedByScheduler = False
        Dim log = File.ReadAllText(Directory.GetFiles(m_Dir, "CDT-Log-*.txt").Single())
        ' Errors from BRATELIODebugPrint and from ErrMsgBox during a scheduler run are both
        ' written with 1 and the quoted text; InfoBox with False stays out of the log, and
        ' everything goes into one file.
        Assert.Contains(";1;""Fehler im Test""", log)
        Assert.Contains(";1;""Das Feld Mailadresse fehlt""", log)
        Assert.DoesNotContain("nicht ins Log", log)
        ' Deleting the file log removes the file, and logging is switched off again because these
        ' globals are shared with the other tests.
        BRATELIODebug.BRATELIODeleteFileLog()
        Assert.Empty(Directory.GetFiles(m_Dir, "CDT-Log-*.txt"))
        BRATELIOGlobals.G_LogEnabled = False
    End Sub
End Class
