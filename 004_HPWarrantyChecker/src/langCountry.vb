' Works out the user's language-country tag from the Windows geographic settings and maps country
' codes to region codes, default languages and localized country names. GetLangCountryCode queries
' Kernel32 once and caches the lower-cased tag, and GetRegion takes its default country from that
' cached tag. Country names come from an XML resource embedded in the assembly, loaded on first
' use and kept for later calls.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class LangCountry
   Private Declare Auto Function GetUserGeoID Lib "Kernel32.dll" (ByVal geoclass As Integer) As Integer
   ''' <summary>
   ''' Bound to the ANSI entry point, with the StringBuilder marshalled as an ANSI string to match.
   ''' </summary>
   Private Declare Auto Function GetGeoInfo Lib "Kernel32.dll" Alias "GetGeoInfoA" (ByVal geoid As Integer,
   ByVal GeoType As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpGeoData As StringBuilder,
   ByVal cchData As Integer, ByVal langid As Integer) As Integer


   Private Const GEO_NATION As Integer = 1
   Private Const GEO_LATITUDE As Integer = 2
   Private Const GEO_LONGITUDE As Integer = 3
   Private Const GEO_ISO2 As Integer = 4
   Private Const GEO_ISO3 As Integer = 5
   Private Const GEO_RFC1766 As Integer = 6
   Private Const GEO_LCID As Integer = 7
   Private Const GEO_FRIENDLYNAME As Integer = 8
   Private Const GEO_OFFICIALNAME As Integer = 9
   Private Const GEO_TIMEZONES As Integer = 10
   Private Const GEO_OFFICIALLANGUAGES As Integer = 11
   Private Const GEOCLASS_NATION As Integer = 16
   Private Const GEOCLASS_REGION As Integer = 14
   Private Const GEOID_NOT_AVAILABLE As Integer = -1

   Private Shared cachedLangCountry As String = Nothing

   Public Shared Function GetLangCountryCode(Optional forceUpdate As Boolean = False) As String
      If (cachedLangCountry Is Nothing) Or forceUpdate Then
         Dim countryCode As New StringBuilder(64)
         ' Requests the RFC 1766 tag of the user's nation in the UI culture's language, using a
         ' 64-character buffer. A result such as "en-US " is trimmed and lower-cased to "en-us".
         GetGeoInfo(GetUserGeoID(GEOCLASS_NATION), GEO_RFC1766, countryCode, 64, System.Globalization.CultureInfo.CurrentUICulture.LCID)
         cachedLangCountry = countryCode.ToString.Trim.ToLower
      End If
      Return cachedLangCountry
   End Function
   Public Shared Function GetRegion(Optional ByVal countryCode As String = "") As String
      Dim returnRegion As String
      ' With no argument, the country is read from the cached tag starting at index 3, so "en-us"
      ' gives "US" and then "NA". The tag must be at least three characters long, or Substring
      ' throws.
      If countryCode = "" Then countryCode = GetLangCountryCode.Substring(3).ToUpper
      Select Case countryCode
         Case "US", "CA"
            returnRegion = "NA"
         Case "AR", "BR", "CL", "CO", "EC", "MX", "PE", "VE"
            returnRegion = "LA"
         Case "FR", "GB", "IE", "AT", "BE", "DE", "DK", "ES", "FI", "IT", "NL", "PL", "PT", "SE"
            returnRegion = "EMEA"
         Case "AU", "SG", "MY", "HK"
            returnRegion = "APJ"
         Case "CN", "ID", "IN", "JP", "KR", "NZ", "PH", "TH", "TW"
            returnRegion = "APJ_SIM"
         ' Any code that is not listed above maps to WW.
         Case Else
            returnRegion = "WW"
      End Select
      Return returnRegion
   End Function
   Private Shared countryNamesXmlDoc As New Xml.XmlDocument
   ''' <summary>
   ''' Searches under the XML root for an element named language-country, then one named for the
   ''' language alone, then en. Inside the first element found, it takes the element named by the
   ''' country code. For ("DE", "de") it tries de-DE, then de, then en, and then DE within that
   ''' element. If the country is missing there, or nothing matches, it returns United States.
   ''' </summary>
   Public Shared Function GetLocalizedCountryName(ByVal countryCode As String, ByVal languageCode As String) As String
      ' load CountryNames.xml if not done already
      If countryNamesXmlDoc.DocumentElement Is Nothing Then
         ' The empty document has no DocumentElement, so this branch loads the resource named
         ' after the assembly plus .CountryNames.xml only once.
         If debugLog.isDebug Then debugLog.debugMessage("loading country names from xml")
         Dim asy = System.Reflection.Assembly.GetExecutingAssembly
         Dim appnsp As String = asy.GetName.Name.ToString
         countryNamesXmlDoc.Load(asy.GetManifestResourceStream(appnsp & ".CountryNames.xml"))
      End If
      ' see if language-country is in xml
      Dim xmlNode As Xml.XmlNode = countryNamesXmlDoc.DocumentElement.SelectSingleNode(languageCode & "-" & countryCode)
      ' now just select language
      If xmlNode Is Nothing Then
         xmlNode = countryNamesXmlDoc.DocumentElement.SelectSingleNode(languageCode)
      End If
      ' default to english
      If xmlNode Is Nothing Then
         xmlNode = countryNamesXmlDoc.DocumentElement.SelectSingleNode("en")
      End If
      If xmlNode IsNot Nothing Then
         ' check if specifically requested country is in xml
         Dim countryNameNode As Xml.XmlNode = xmlNode.SelectSingleNode(countryCode)
         If countryNameNode IsNot Nothing Then
            Return countryNameNode.InnerText
         End If
      End If
      Return "United States"
   End Function

   ''' <summary>
   ''' Maps a country code to a two-letter language code, and returns en for every code that is not
   ''' listed.
   ''' </summary>
   Public Shared Function getDefaultLanguageForCountry(ByVal countryCode As String)
      Dim defaultLanguage As String = "en"
      Select Case countryCode
         Case "US", "CA", "IE", "GB"
            defaultLanguage = "en"
         Case "AR", "CL", "CO", "EC", "MX", "PE", "VE"
            defaultLanguage = "es"
         Case "BR"
            defaultLanguage = "pt"
         Case "AT", "DE"
            defaultLanguage = "de"
         Case "BE"
            defaultLanguage = "nl"
         Case "DK"
            defaultLanguage = "da"
         Case "ES"
            defaultLanguage = "es"
         Case "FI"
            defaultLanguage = "fi"
         Case "FR"
            defaultLanguage = "fr"
         Case "IT"
            defaultLanguage = "it"
         Case "NL"
            defaultLanguage = "nl"
         Case "PL"
            defaultLanguage = "pl"
         Case "PT"
            defaultLanguage = "pt"
         Case "SE"
            defaultLanguage = "sv"
         Case "TR"
            defaultLanguage = "tr"
         Case Else
            defaultLanguage = "en"
      End Select
      Return defaultLanguage
   End Function
End Class
