Imports CyveDex

Public Class CfgReaderTests
    ''' <summary>
    ''' Each test gets its own folder under the system temp path, because xUnit builds a new
    ''' instance for every test, so files written by one test never meet those of another.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "cfgtests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_Dir)
    End Sub

    ''' <summary>
    ''' Writes the given lines as one file in the test folder and returns its full path, so one call
    ''' builds a whole cfg file inline.
    ''' </summary>
    Private Function Write(name As String, ParamArray lines() As String) As String
        Dim p = Path.Combine(m_Dir, name)
        File.WriteAllLines(p, lines)
        Return p
    End Function

    <Fact>
    Public Sub ReadsValuesAndSectionText()
        ' Covers a header matched regardless of case, spaces around "=", a value with a second
        ' "=", a blank line, and two raw-text sections ([Select] and [Filter]) whose lines have no
        ' "=".
        Dim p = Write("Report1.cfg", "[Database]", "UseSQL = True", "Name=A=B", "", "[Select]", "SELECT *", "FROM T", "[Filter]", "Kunde", "SYSTEM.Stichtag,False")
        Dim cfg As New SWBLCCfgReader(Text.Encoding.UTF8)
        Assert.True(cfg.GetCFG(p))
        ' The lookup "database" finds "[Database]", and this section then serves the one-argument
        ' GetValue calls below.
        Assert.True(cfg.GetSection("database"))
        Assert.Equal("True", cfg.GetValue("usesql"))
        ' "Name=A=B" splits only at the first "=", so the value keeps "A=B".
        Assert.Equal("A=B", cfg.GetValue("Name"))
        ' An unknown key gives an empty string, not Nothing.
        Assert.Equal("", cfg.GetValue("Missing"))
        Assert.Equal("True", cfg.GetValue("Database", "UseSQL"))
        ' The section text is its raw lines joined with vbCrLf, up to the next header.
        Assert.Equal("SELECT *" & vbCrLf & "FROM T", cfg.GetSectionText("Select"))
        ' Switching the current section feeds the count and line calls: [Filter] holds 2 lines,
        ' and GetSectionLine(2) returns the second, so numbering starts at 1.
        cfg.GetSection("Filter")
        Assert.True(cfg.HasSectionValues())
        Assert.Equal(2, cfg.GetSectionCount())
        Assert.Equal("SYSTEM.Stichtag,False", cfg.GetSectionLine(2))
        ' A failed lookup also leaves no current section, which is why HasSectionValues turns
        ' False.
        Assert.False(cfg.GetSection("Nope"))
        Assert.False(cfg.HasSectionValues())
    End Sub

    <Fact>
    Public Sub SubstFileReplacesAndIndivFileOverrides()
        ' The _subst file beside Config.cfg replaces its values, and _subst_indiv then overrides
        ' only Level: LogPath comes out "/subst" and Level comes out "9".
        Dim p = Write("Config.cfg", "[LOG]", "LogPath=/a", "Level=1")
        Write("Config_subst.cfg", "[LOG]", "LogPath=/subst", "Level=2")
        Write("Config_subst_indiv.cfg", "[LOG]", "Level=9")
        Dim cfg As New SWBLCCfgReader(Text.Encoding.UTF8)
        Assert.True(cfg.GetCFG(p))
        Assert.Equal("/subst", cfg.GetValue("LOG", "LogPath"))
        Assert.Equal("9", cfg.GetValue("LOG", "Level"))
    End Sub

    <Fact>
    Public Sub MissingFileIsNotRead()
        Dim cfg As New SWBLCCfgReader(Text.Encoding.UTF8)
        ' A missing file makes GetCFG return False instead of throwing.
        Assert.False(cfg.GetCFG(Path.Combine(m_Dir, "none.cfg")))
    End Sub

    <Fact>
    Public Sub WrittenEntriesReadBack()
        Dim p = Path.Combine(m_Dir, "new.cfg")
        ' This reader only builds entries and writes them, so it is given no encoding, while the
        ' reader that reads the file back uses UTF-8.
        Dim cfg As New SWBLCCfgReader(CType(Nothing, Text.Encoding))
        cfg.SetEntry("Database", "UseSQL", "True")
        cfg.SetEntry("LOG", "LogPath", "/tmp/x")
        ' Setting an existing key again replaces its value: the file read back holds "False", and
        ' GetSections lists "Database" only once, in the order the sections were first created.
        cfg.SetEntry("Database", "UseSQL", "False")
        Assert.True(cfg.WriteCFG(p))
        Dim back As New SWBLCCfgReader(Text.Encoding.UTF8)
        Assert.True(back.GetCFG(p))
        Assert.Equal("False", back.GetValue("Database", "UseSQL"))
        Assert.Equal("/tmp/x", back.GetValue("LOG", "LogPath"))
        Assert.Equal(New List(Of String) From {"Database", "LOG"}, back.GetSections())
    End Sub

    <Fact>
    Public Sub EntriesStayInTheirOwnSection()
        Dim cfg As New SWBLCCfgReader(CType(Nothing, Text.Encoding))
        ' The raw text puts the empty section [Leer] right before [LOG], which is the case where a
        ' new entry could slip into the wrong section.
        cfg.m_Text = "[Leer]" & vbCrLf & "[LOG]" & vbCrLf & "LogPathAlt=/alt" & vbCrLf & "Level=1"
        cfg.SetEntry("Leer", "Neu", "x")
        ' ParameterExists looks only inside the named section, so LOG's Level is not found under
        ' Leer, and removing it there leaves LOG untouched.
        Assert.False(cfg.ParameterExists("Leer", "Level"))
        Assert.True(cfg.ParameterExists("LOG", "Level"))
        cfg.RemoveEntry("Leer", "Level")
        ' "LogPath" is a prefix of "LogPathAlt", so the key must match whole: a new entry is added
        ' and "/alt" survives.
        cfg.SetEntry("LOG", "LogPath", "/p")
        Dim p = Path.Combine(m_Dir, "sections.cfg")
        Assert.True(cfg.WriteCFG(p))
        Dim back As New SWBLCCfgReader(Text.Encoding.UTF8)
        Assert.True(back.GetCFG(p))
        Assert.Equal("x", back.GetValue("Leer", "Neu"))
        Assert.Equal("/alt", back.GetValue("LOG", "LogPathAlt"))
        Assert.Equal("/p", back.GetValue("LOG", "LogPath"))
        Assert.Equal("1", back.GetValue("LOG", "Level"))
    End Sub

    <Fact>
    Public Sub CaseBranchesOverridesAndInsertedFilesAreRead()
        ' The CASE block is kept only when the variable Umgebung equals "test", which AddVar sets
        ' before reading; Umgebung_indiv.cfg then raises Level from 1 to 9.
        Dim p = Write("Umgebung.cfg", "CASE Umgebung = test", "[Umgebung]", "Name=Test", "CASE END", "[LOG]", "Level = 1")
        Write("Umgebung_indiv.cfg", "[LOG]", "Level=9")
        Dim extra = Write("extra.txt", "Farbe=blau")
        Dim cfg As New SWBLCCfgReader(Text.Encoding.UTF8)
        cfg.AddVar("Umgebung", "test")
        Assert.True(cfg.GetCFG(p))
        ' Reading the same file again with the same reader must succeed and give the same values.
        Assert.True(cfg.GetCFG(p))
        Assert.Equal("Test", cfg.GetValue("Umgebung", "Name"))
        Assert.Equal("9", cfg.GetValue("LOG", "Level"))
        ' InsertCFG puts header-less lines under the given section name, and the earlier values,
        ' including the indiv override, stay.
        Assert.True(cfg.InsertCFG(extra, "Extra"))
        Assert.Equal("blau", cfg.GetValue("Extra", "Farbe"))
        Assert.Equal("9", cfg.GetValue("LOG", "Level"))
    End Sub
End Class
