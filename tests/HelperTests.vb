Imports WELMERIA.Web.Libraries
Imports WELMERIA.Web.Structures.WELMERIAStructures
Imports Xunit

Public Class HelperTests
    <Fact>
    Public Sub HashItGivesUpperCaseHexMd5()
        ' The digest comes back as 32 upper-case hexadecimal characters.
        Assert.Equal("5F9706BFAF87B74CDA08AE7B830DC6D0", SHARC_Cryptography.MD5Hash.HashIt("password"))
    End Sub

    <Fact>
    Public Sub DateConversionsReorderPadAndDropTime()
        ' Day and month swap places, while the separator, the unpadded numbers and the time stay
        ' as given: 31-1-2010 10:00 gives 1-31-2010 10:00.
        Assert.Equal("1-31-2010 10:00", ConvertDDMMYYYYtoMMDDYYYY("31-1-2010 10:00"))
        ' The reverse conversion pads to two digits, writes slashes and drops the time, so
        ' 3-7-2010 10:00 AM gives 07/03/2010.
        Assert.Equal("07/03/2010", ConvertMMDDYYYYtoDDMMYYYY("3-7-2010 10:00 AM"))
        Assert.Equal("25/12/2020", ConvertMMDDYYYYtoDDMMYYYY("12/25/2020"))
        ' Dot-separated input is not reordered. Only the leading space and the time are dropped.
        Assert.Equal("03.07.2010", ConvertMMDDYYYYtoDDMMYYYY(" 03.07.2010 10:00"))
        Assert.Equal("", ConvertMMDDYYYYtoDDMMYYYY(""))
        ' The order of the numbers stays; they are padded and slash-separated and the time goes,
        ' so 3-7-2010 10:00 gives 03/07/2010.
        Assert.Equal("03/07/2010", removeTimeFromDate("3-7-2010 10:00"))
        Assert.Equal("", removeTimeFromDate(""))
        ' Dashes are turned into padded slashes, while the dotted form on the next line comes back
        ' untouched.
        Assert.Equal("05/03/2010", ConvertDDMMYYYYtoDDMMYYYY("5.3.2010".Replace(".", "-")))
        Assert.Equal("5.3.2010", ConvertDDMMYYYYtoDDMMYYYY("5.3.2010"))
        Assert.Equal("", ConvertDDMMYYYYtoDDMMYYYY(""))
    End Sub

    <Fact>
    Public Sub UrlPathKeepsLastSegmentsWithoutQuery()
        ' Only the last two path segments are kept and the query string is cut off. A path with
        ' one segment keeps just the file name.
        Assert.Equal("admin/users.aspx", GetformattedURLPATH("/app/admin/users.aspx?id=5"))
        Assert.Equal("admin/users.aspx", getTranslationSourcePage("/app/admin/users.aspx"))
        Assert.Equal("app/users.aspx", GetformattedURLPATH("/app/users.aspx"))
        Assert.Equal("users.aspx", GetformattedURLPATH("/users.aspx"))
    End Sub

    <Fact>
    Public Sub TranslationsAndLanguage()
        Assert.Equal("Budget Code is Invalid,Should be unique", getResourceTranslation("BO_CDP_BudgetCodeNotUnique", "EN"))
        Assert.Equal("", getResourceTranslation("unknown", "en"))
        Assert.Equal("Ajouter", GetStandardTranslation("New", "FR"))
        Assert.Equal("Delete_nl", GetStandardTranslation("btnDeleteCaption1", "nl"))
        Assert.Equal("", GetStandardTranslation("save", "xx"))
        Dim lang As String = "EN"
        ' A known code is stored upper case. An unknown one leaves the current language as it was.
        ' An empty code with an empty current language falls back to FR.
        SetCurrentLanguage("nl", lang)
        Assert.Equal("NL", lang)
        SetCurrentLanguage("xx", lang)
        Assert.Equal("NL", lang)
        lang = ""
        SetCurrentLanguage("", lang)
        Assert.Equal("FR", lang)
    End Sub

    <Fact>
    Public Sub NifValidationByCountry()
        Dim page As New SHARC_Page
        ' 9 matches the mod-11 check digit of 12345678: weights 9 down to 2 give a sum of 156, 156
        ' mod 11 is 2, and 11 - 2 = 9. A seven-digit number fails on length alone.
        Assert.True(page.NifValidation("123456789", NifCountries.Portugal))
        Assert.False(page.NifValidation("123456780", NifCountries.Portugal))
        Assert.False(page.NifValidation("1234567", NifCountries.Portugal))
        ' For the digits 5881850, the even positions give 8+1+5 = 14 and the doubled odd positions
        ' give digit sums 1+7+7+0 = 15. The total is 29, so the control is 10 - 9 = 1. A Z prefix
        ' or a missing digit is rejected.
        Assert.True(page.NifValidation("A58818501", NifCountries.Spain))
        Assert.False(page.NifValidation("A58818502", NifCountries.Spain))
        Assert.False(page.NifValidation("Z58818501", NifCountries.Spain))
        Assert.False(page.NifValidation("A5881850", NifCountries.Spain))
        ' A country value outside the enumeration is expected to pass without any check.
        Assert.True(page.NifValidation("anything", 99))
    End Sub

    <Fact>
    Public Sub NumbersQuotesAndUrls()
        Dim page As New SHARC_Page
        ' A sign, a decimal point and an exponent are accepted, but a comma as the decimal mark is
        ' not.
        Assert.True(page.isNumeric("-12.5e3"))
        Assert.False(page.isNumeric("12,5"))
        Assert.Equal("O''Neil", page.ReplaceSingleQuotesToDouble("O'Neil"))
        ' Arguments after the page come in name/value pairs. Each value is URL-encoded, so the
        ' space becomes +, & becomes %26 and = becomes %3d.
        Assert.Equal("list.aspx?mode=2&name=a+b%26c%3dd", page.BuildUrlWithQueryString("list.aspx", "mode", "2", "name", "a b&c=d"))
    End Sub
End Class
