Imports CyveDex

''' <summary>The program's translation file, read as the program reads it (Translate\Libs_de-de.txt beside the binaries).</summary>
Public Class TranslationTests
    Shared Sub New()
        ' The shared constructor runs once, before the first test, and loads the translation file
        ' from the folder of the test binaries, with any trailing slash or backslash trimmed off.
        BRATELIOTranslation.InitTranslation(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c), "Libs", Nothing, "Libs")
    End Sub

    <Fact>
    Public Sub FormatsTextsWithTheirArguments()
        Assert.Equal("Reportauswahl", BRATELIOTranslation.SWBLFMT0("ReportEngine_35", "Libs"))
        ' The digit in the method name is the number of arguments, and the last parameter names
        ' the translation module.
        Assert.Equal("5 Datensätze (3 Sekunden)", BRATELIOTranslation.SWBLFMT2("ReportEngine_32", "5", "3", "Libs"))
        ' The arguments fill the text's placeholders by number, so the file name, passed second,
        ' can still come first in the message.
        Assert.Equal("report_x.cfg, Zeile 7: unbekannte Variable ABC", BRATELIOTranslation.SWBLFMT3("CfgReader_6", "ABC", "report_x.cfg", "7", "Libs"))
    End Sub

    <Fact>
    Public Sub TenParametersBecomeTheirPlaces()
        Dim table As New Dictionary(Of String, String)
        ' The key is stored upper-cased and each %n becomes {n-1}; %10 must become {9}, not %1's
        ' {0} followed by a 0.
        Assert.True(New SWBLCTranslation().ExtractString("Liste_1 %1 %2 %3 %4 %5 %6 %7 %8 %9 %10", table))
        Assert.Equal("{0} {1} {2} {3} {4} {5} {6} {7} {8} {9}", table("LISTE_1"))
    End Sub

    <Fact>
    Public Sub UnknownKeyIsMarkedMissing()
        ' An unknown key gives text carrying a marker rather than an exception.
        Assert.Contains("***MISSING***", BRATELIOTranslation.SWBLFMT0("NoSuchKey_1", "Libs"))
    End Sub

    <Fact>
    Public Sub UnknownVariableInSqlRaisesTranslatedError()
        Dim vars As New Collection From {{"Berlin", "OE"}}
        ' An undefined #Var# throws, and its message is the translated text naming the variable
        ' and the whole SQL.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() SWBLDB.SQLTranslateVariables("SELECT #Var KUNDE#", vars, False, True))
        Assert.Equal("Die Variable 'KUNDE' ist nicht definiert: SELECT #Var KUNDE#", ex.Message)
    End Sub
End Class
