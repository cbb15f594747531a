Imports CyveDex

''' <summary>
''' Example caller of CyveDex's utilities that the program itself does not use: the status window,
''' LZW compression, zipping a folder and a file, window positions, the debug log to a file and
''' ending a process. Works in the folder given as argument and prints what each call did.
'''   CyveDexExample.exe <folder>
''' </summary>
Module Program
    <STAThread>
    Sub Main(args As String())
        Dim dir = args(0)
        Directory.CreateDirectory(dir)
        BRATELIOGlobals.BRATELIOInit("CyveDexExample", "CDX", "1.0", 1)

        ' status window with progress
        BRATELIOStatusForm.StatusFormShow()
        BRATELIOStatusForm.UpdateStatus("Beispiel läuft", 0.5, "Schritt 1 von 2")
        Application.DoEvents()
        Console.WriteLine("Status: " & BRATELIOStatusForm.m_Form_Progress.Text & " sichtbar: " & BRATELIOStatusForm.m_Form_Progress.Visible)
        BRATELIOStatusForm.StatusFormHide()

        ' LZW: compress and back
        Dim text = "ABABABABABAB Berechtigung Berechtigung Berechtigung"
        Dim count As Integer
        Dim codes() As Integer = Nothing
        ' one byte per character: a dictionary of 256 entries to start with
        Dim lzw As New SWBLCLZW
        lzw.CharacterBytesCount(1)
        Dim packed = lzw.Compress(text, count, codes)
        Dim unpack As New SWBLCLZW
        unpack.CharacterBytesCount(1)
        Console.WriteLine("LZW: " & text.Length & " Zeichen, " & count & " Codes, zurück: " & (unpack.Decompress(packed) = text))

        ' zip a folder and a file
        Dim src = Path.Combine(dir, "daten")
        Directory.CreateDirectory(src)
        File.WriteAllText(Path.Combine(src, "a.txt"), text)
        Console.WriteLine("Ordner gezippt: " & BRATELIOPacker.BRATELIOZipFolder(src, Path.Combine(dir, "daten.zip")))
        Console.WriteLine("Datei gezippt: " & BRATELIOPacker.BRATELIOZipFile(Path.Combine(src, "a.txt"), Path.Combine(dir, "a.zip")))

        ' window position saved and restored
        Using f As New Form With {.Name = "Beispiel", .StartPosition = FormStartPosition.Manual, .Left = 120, .Top = 80, .Width = 400, .Height = 300}
            BRATELIOWindows.SaveWindowPositionAndSize(f)
            f.SetBounds(0, 0, 200, 100)
            BRATELIOWindows.LoadWindowPositionAndSize(f)
            Console.WriteLine("Fenster: " & f.Left & "," & f.Top & " " & f.Width & "x" & f.Height)
        End Using

        ' debug log into a file
        BRATELIOGlobals.G_LogPfad = dir
        BRATELIOGlobals.G_LogEnabled = True
        BRATELIODebug.BRATELIODeleteFileLog()
        BRATELIODebug.BRATELIODebugPrint(BRATELIODebug.DebType.tINFO, "Beispiel protokolliert")
        Console.WriteLine("Log: " & Directory.GetFiles(dir, "CDX-Log-*.txt").FirstOrDefault())

        ' ending a process (through WMI, which only Windows has)
        Dim child = Process.Start(New ProcessStartInfo("sleep", "60") With {.UseShellExecute = False})
        Try
            Console.WriteLine("Prozess beendet: " & BRATELIOProcess.BRATELIOTerminateExeByPID(child.Id))
        Catch ex As Exception
            Console.WriteLine("Prozess beenden: auf diesem System nicht verfügbar (" & ex.Message & ")")
            child.Kill()
        End Try
    End Sub
End Module
