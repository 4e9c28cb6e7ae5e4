Public Class PriceListTests
    Implements IClassFixture(Of SqlServerFixture)

    Private ReadOnly database As SqlServerFixture
    ''' <summary>Where Main writes: the folder of the loaded library (under xunit, its shadow copy).</summary>
    Private ReadOnly folder As String = Path.GetDirectoryName(GetType(HighLevelDll).Assembly.Location)

    Public Sub New(ByVal fixture As SqlServerFixture)
        database = fixture
    End Sub

    ''' <summary>Calls Main as the host does and returns the page that it wrote.</summary>
    Private Function RunPage(ByVal userId As Integer) As String
        Dim plugIn As clsNorvivex3HighLevelDll = New HighLevelDll
        Assert.Equal(0, plugIn.Main(database.ConnectionString, userId, "pw"))
        Return File.ReadAllText(Path.Combine(folder, "NorvivexPriceList.html"))
    End Function

    ''' <summary>The price table's cells in order; a group heading, which spans the table, as "#name".</summary>
    Private Shared Function Cells(ByVal page As String) As String()
        ' The pattern needs a line break right after each opening td tag and no line break inside
        ' the cell text, so a cell laid out another way is not matched and shifts every later
        ' entry of the expected list.
        Return Regex.Matches(page, "<td([^>]*)>\r\n(.*?)</td>").Cast(Of Match)().
            Select(Function(cell) If(cell.Groups(1).Value.Contains("colspan='4'"), "#", "") & cell.Groups(2).Value).ToArray()
    End Function

    Private Shared Function PersianDigits(ByVal number As Integer) As String
        ' Maps each ASCII digit onto U+06F0 to U+06F9, so 13 becomes "۱۳", matching what the page
        ' shows.
        Return New String(number.ToString().Select(Function(digit) ChrW(AscW(digit) - AscW("0"c) + &H6F0)).ToArray())
    End Function

    <Fact>
    Public Sub PageListsVisibleRowsDepthFirstNumberedInPersianUnderTodaysPersianDate()
        Dim page As String = RunPage(7)
        Dim calendar As New Globalization.PersianCalendar
        Assert.Contains(PersianDigits(calendar.GetDayOfMonth(Date.Now)) & "/" & PersianDigits(calendar.GetMonth(Date.Now)) & "/" &
                        PersianDigits(calendar.GetYear(Date.Now)) & "</td>", page)
        Assert.Equal({"#ابزار", "۱", "پیچ گوشتی", "", "۸۵۰۰۰", "۲", "دریل", "دریل چکشی ۱۳ میلیمتر", "۱۲۵۰۰۰۰",
                      "#لوازم برقی", "۳", "لامپ", "کم مصرف", "۴۵۰۰۰", "#کابل", "۴", "کابل مسی", "هر متر", "۳۲۰۰۰"}, Cells(page))
        Assert.True(File.Exists(Path.Combine(folder, "logo.jpg")))
    End Sub

    <Fact>
    Public Sub TelephoneFollowsTheAccessRowElseTheUserId()
        Assert.Contains("تلفن: 55501046", RunPage(900))
        Assert.Contains("تلفن: 55501030", RunPage(501))
        Assert.Contains("تلفن: 55501001", RunPage(7))
    End Sub

    <Fact>
    Public Sub SecondRunReplacesThePageAndNumbersFromOneAgain()
        RunPage(7)
        Dim page As String = RunPage(7)
        ' A single <html> tag shows that the file was replaced, not appended to, and cell 1, the
        ' first row number after the first heading, must start again at ۱.
        Assert.Single(Regex.Matches(page, "<html>").Cast(Of Match)())
        Assert.Equal("۱", Cells(page)(1))
    End Sub

End Class
