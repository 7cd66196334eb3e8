''' <summary>
''' Region, country name and default language of a country code (langCountry.vb).
''' </summary>
Public Class LangCountryTests
    <Theory>
    <InlineData("US", "NA")>
    <InlineData("BR", "LA")>
    <InlineData("GB", "EMEA")>
    <InlineData("HK", "APJ")>
    <InlineData("JP", "APJ_SIM")>
    <InlineData("us", "WW")>
    <InlineData("CH", "WW")>
    Public Sub RegionOfACountry(ByVal countryCode As String, ByVal region As String)
        Assert.Equal(region, LangCountry.GetRegion(countryCode))
    End Sub

    <Fact>
    Public Sub CountryNamesFallBackToEnglishAndUnknownCountriesToTheUnitedStates()
        Assert.Equal("Germany", LangCountry.GetLocalizedCountryName("DE", "de"))
        Assert.Equal("United States", LangCountry.GetLocalizedCountryName("ZZ", "en"))
        Assert.Equal({"nl", "de", "en"}, {LangCountry.getDefaultLanguageForCountry("BE"), LangCountry.getDefaultLanguageForCountry("AT"), LangCountry.getDefaultLanguageForCountry("CH")})
    End Sub
End Class
