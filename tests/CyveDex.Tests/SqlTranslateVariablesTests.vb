Imports CyveDex

Public Class SqlTranslateVariablesTests
    ''' <summary>
    ''' Collection.Add takes the item first and the key second, so "OE", "REPORTNUMBER" and "NAME"
    ''' are the variable names.
    ''' </summary>
    Private ReadOnly m_Vars As New Collection From {{"Berlin", "OE"}, {"42", "REPORTNUMBER"}, {"A/B:C", "NAME"}}
    ''' <summary>
    ''' A fixed reference time makes the relative dates repeatable; 2024 is a leap year, so February
    ''' ends on the 29th.
    ''' </summary>
    Private ReadOnly m_Day As Date = #2024-02-10 08:30:00#

    <Fact>
    Public Sub ReplacesVariablesAndOeCaseInsensitive()
        ' #OE# is replaced directly, while #Var ...# names match regardless of case and spacing;
        ' the values are inserted as they are, so 42 gets no quotes.
        Assert.Equal("SELECT * FROM T WHERE OE='Berlin' AND NR=42 AND X=42",
                     SWBLDB.SQLTranslateVariables("SELECT * FROM T WHERE OE='#OE#' AND NR=#Var reportnumber# AND X=#Var  REPORTNUMBER #", m_Vars, False, True, m_Day))
    End Sub

    <Fact>
    Public Sub FileNamePartsAreMadeSafe()
        ' With the third argument True, the value "A/B:C" becomes part of a file name, so its "/"
        ' and ":" must not survive.
        Dim s = SWBLDB.SQLTranslateVariables("Report_#Var NAME#.csv", m_Vars, True, False, m_Day)
        Assert.DoesNotContain("/", s)
        Assert.DoesNotContain(":", s)
        Assert.StartsWith("Report_A", s)
    End Sub

    <Fact>
    Public Sub RelativeAndLastDayDates()
        ' The parts read year/month/day: R0/R0/L gives 2024, February and its last day 29;
        ' R1/01/R1 gives 2025, January and day 10+1=11; R1 on the hour gives 08+1=09.
        Assert.Equal("convert(datetime, '2024-02-29 00:00:00', 120)", SWBLDB.SQLTranslateVariables("#Date R0/R0/L#", m_Vars, False, True, m_Day).Trim())
        Assert.Equal("convert(datetime, '2025-01-11 00:00:00', 120)", SWBLDB.SQLTranslateVariables("#Date R1/01/R1#", m_Vars, False, True, m_Day).Trim())
        Assert.Equal("convert(datetime, '2024-02-10 09:00:00', 120)", SWBLDB.SQLTranslateVariables("#Datetime R0/R0/R0 R1:00:00#", m_Vars, False, True, m_Day).Trim())
        ' past midnight the day moves on
        Assert.Equal("convert(datetime, '2024-02-11 04:30:00', 120)", SWBLDB.SQLTranslateVariables("#Datetime R0/R0/R0 R20:R0:00#", m_Vars, False, True, m_Day).Trim())
    End Sub

    <Fact>
    Public Sub DateLiteralsKeepTheirColonsUnderAnyCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Dim dotted = CType(culture.Clone(), Globalization.CultureInfo)
        dotted.DateTimeFormat.TimeSeparator = "."
        Threading.Thread.CurrentThread.CurrentCulture = dotted
        Try
            ' Even with "." as the culture's time separator, GetDBDate must still write colons in
            ' the style-120 literal; Finally restores the culture for the other tests.
            Assert.Equal("convert(datetime, '2024-02-10 08:30:00', 120)", SWBLDB.GetDBDate(m_Day).Trim())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub WithoutVariablesPlaceholdersStay()
        ' With no variable collection, the placeholders are left in the text unchanged.
        Assert.Equal("WHERE OE='#OE#'", SWBLDB.SQLTranslateVariables("WHERE OE='#OE#'", Nothing, False, True, m_Day))
    End Sub
End Class
