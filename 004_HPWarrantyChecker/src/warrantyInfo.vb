' Gathers warranty details for the local machine into one object. The constructor reads the
' product line, loads the CategoryMatch XML, opens or creates the registry keys, sets language and
' country, and applies simulation overrides from the passed key. It then reads the SKU and serial
' over WMI and takes the warranty start date from the entitlement XML, or else from the registry
' WSD value, or else from a service-id file or a serial decode. runESQuery launches BRIVAZA.exe
' and waits for it, and parseEntitlement then reads entitlement XML from a fixed list of places.
' findMatchingBandFromXML and GetCarePackLink both read patternXmlDoc, so category must be set
' before a care pack link is looked up.
Imports Microsoft.Win32
Imports System.IO
Imports System.Xml
Imports System.Management

Public Class warrantyInfo
    ''' <summary>
    ''' One entry from EsHeader/Warnings in the entitlement XML, filled by parseEntitlement from the
    ''' ErrorLevel, ErrorID and ErrorText children.
    ''' </summary>
    Public Class warning
        Public errorLevel As String
        Public errorID As String
        Public errorText As String
    End Class
    Public ESFile As String
    Private _optedIn As Boolean = False               'User has agreed to allow DORDALIO to access Entitlement web service
    Public Property optedIn() As Boolean
        Get
            Return _optedIn
        End Get
        Set(ByVal value As Boolean)
            ' The field changes even when the registry write below fails or the key is missing, so
            ' the value held in memory and the stored Optin value can differ.
            _optedIn = value
            If GARRIRAUserRegKey Is Nothing Then
                If isDebug Then debugMessage("Optin registry key cannot be set since GARRIRARegKey is null", False)
            Else
                Try
                    ' Stored as the string "1" or "0". The constructor reads it back with CType to
                    ' Boolean, which turns "1" into True and "0" into False.
                    GARRIRAUserRegKey.SetValue("Optin", IIf(_optedIn, "1", "0"))
                    GARRIRAUserRegKey.Flush()
                Catch ex As Exception
                    If isDebug Then debugMessage("Exception setting Optin registry key:" & ex.Message, False)
                End Try
            End If
        End Set
    End Property
    Public productLine As String
    Public countryCode As String                      'Country code in XX format that comes from the language/country page. Ex. US, CA, FR
    Public region As String                           'Region description. Examples are: "US/Canada" and "Asia Pacific/South Pacific"
    Public shipToCountryCode As String = ""           'Country code from ES that the unit shipped to
    Public shipFromCountryCode As String = ""         'Location that the unit's spares were shipped from
    Public languageCode As String                     'First language offered in a 2-character sub-country code. Ex. en, fr
    Public serialNumber As String = ""
    Public productNumber As String = ""
    Public productDesc As String = ""
    Public descMatchPattern As String = ""
    ''' <summary>
    ''' The four dates stay at Date.MinValue (year 1) until they are set. parseEntitlement uses year
    ''' &gt; 1 as its test for a date that was found.
    ''' </summary>
    Public warrantyStartDate As Date
    Public warrantyEndDate As Date
    Public overallWarrantyEndDate As Date
    Public contractEndDate As Date
    Public baseWarrantyPeriod As Int16 = 0            '1 = 1 year, 2 = 2 year, 0 = not set
    Public carePackFound As Boolean = False
    Public category As String = ""
    Public categoryNumber As Integer
    ''' <summary>
    ''' Rebuilt on each parseEntitlement call. errorIds holds the same IDs joined by commas, for
    ''' example "E1,E2".
    ''' </summary>
    Public warnings As New List(Of warning)
    Public errorIds As String = ""
    ''' <summary>
    ''' Opened only when the constructor's path ends in "Warranty\". While it is Nothing, the
    ''' constructor's fallback skips the registry WSD value.
    ''' </summary>
    Public DORDALIOWarrantyRegKey As RegistryKey
    Public HPSFLMRegKey As RegistryKey
    Public GARRIRAUserRegKey As RegistryKey
    ''' <summary>
    ''' Set by SimulateProductSerials when a simulated SKU or serial is present. It makes the
    ''' constructor skip WMI, changes the default entitlement file name, and changes the BRIVAZA
    ''' arguments.
    ''' </summary>
    Public simulatedSKU As Boolean = False
    Public isSimulatedForSampleUI As Boolean = False
    ''' <summary>
    ''' True only while runESQuery is waiting for BRIVAZA.exe, and reset on both the success and the
    ''' exception paths.
    ''' </summary>
    Public ESRunning As Boolean = False
    Public entitlementXmlFile As String = ""
    Public carePackLink As String
    ''' <summary>
    ''' The caller's settings key. It supplies the simulate* overrides and savedTime, and runESQuery
    ''' writes timelock to it.
    ''' </summary>
    Dim wcKey As RegistryKey = Nothing
    ''' <summary>
    ''' One instance is reused, so each parseEntitlement call reloads it from the chosen file.
    ''' </summary>
    Private entitlementXmlDoc As New XmlDocument
    ''' <summary>
    ''' Stays Nothing when no CategoryMatch file existed at construction. GetCarePackLink then
    ''' returns "".
    ''' </summary>
    Private patternXmlDoc As XmlDocument
    Public Sub updateLangCountry(Optional ByVal force As Boolean = False)
        ' The code expects at least three characters, language in 0-1 and country from index 3.
        ' For example "en-us" gives languageCode "en" and countryCode "US".
        Dim langCountryCode As String = LangCountry.GetLangCountryCode(force)
        ' check for language and country simulation
        Dim simulatedLC As String = ""
        ' In sample UI mode simulatedLocale replaces the whole code and simulatedLC is cleared, so
        ' language and country both come from it. Otherwise simulateLang overrides only the
        ' language.
        If isSimulatedForSampleUI Then
            If Not wcKey Is Nothing Then
                simulatedLC = CType(wcKey.GetValue("simulatedLocale", ""), String)

                If simulatedLC <> "" Then
                    langCountryCode = simulatedLC
                    simulatedLC = ""
                End If
            End If
        Else
            If Not wcKey Is Nothing Then simulatedLC = CType(wcKey.GetValue("simulateLang", ""), String)
        End If
        If simulatedLC = "" Then
            languageCode = langCountryCode.Substring(0, 2)
        Else
            languageCode = simulatedLC
        End If

        ' Written to the registry Country value when that key opened, and then used to look up the
        ' region text that EMEA checks and pattern region filters depend on.
        countryCode = langCountryCode.Substring(3).ToUpper()
        If Not HPSFLMRegKey Is Nothing Then
            HPSFLMRegKey.SetValue("Country", countryCode)
        End If
        region = LangCountry.GetRegion(countryCode)
    End Sub

    Public Function GetCarePackLink(ByVal campaignType As StatusType) As String
        Dim node As XmlNode
        ' Regions whose text starts with EMEA get a link built from product number, language,
        ' country and base period. The CategoryMatch XML is not consulted for them.
        If region.StartsWith("EMEA") Then
            '
            ' Carepack links for this region are not read from the category xml
            '
            Return ("http://www.warranty-shop.example/page/dordalio_landing?type=WEX&hardware_product=" + productNumber + "&localization=" + languageCode + "_" + countryCode + "&stand=" + baseWarrantyPeriod.ToString + "&voucher=")
        End If

        If patternXmlDoc Is Nothing Then Return ""

        Dim catElement As XmlElement = patternXmlDoc.DocumentElement

        ' First tries the link whose BaseWarrantyPeriod attribute equals the current period (for
        ' example "2"). If no such link exists, the next query takes the first Link for the same
        ' category, campaign and country with any attribute.
        node = catElement.SelectSingleNode("Category[Name='" + category + "']/CarePackLinks/Campaign[Name='" + campaignType.ToString + "']/Country[Name='" + countryCode + "']/Link[@BaseWarrantyPeriod='" + baseWarrantyPeriod.ToString + "']")
        If node Is Nothing Then
            node = catElement.SelectSingleNode("Category[Name='" + category + "']/CarePackLinks/Campaign[Name='" + campaignType.ToString + "']/Country[Name='" + countryCode + "']/Link")
        End If
        If node Is Nothing Then Return ""
        Return node.InnerText
    End Function
    Public Shared Function GetProductLine() As String
        ' Returned when the WMI query fails or yields nothing.
        Dim pd As String = "6J"
        Try
            Dim query As ManagementObjectSearcher
            Dim queryCollection As ManagementObjectCollection
            Dim m As ManagementObject

            Dim s As String = "Select SystemFamily from MS_SystemInformation"
            query = New ManagementObjectSearcher("root\wmi", s)
            queryCollection = query.Get()
            For Each m In queryCollection
                ' Only the first result is used. A null SystemFamily equals "" in VB's comparison
                ' below, so it skips the substring step.
                pd = m("SystemFamily")
                Exit For
            Next
        Catch ex As Exception
            If isDebug Then debugMessage("Exception in getProductLine: " + ex.Message, False)
        End Try
        ' Values of 11 or more characters are cut to characters 9-10, so "ABCDEFGHIJKL" gives
        ' "JK". Shorter values are returned whole, only uppercased.
        If Not pd = "" AndAlso pd.Length >= 11 Then pd = pd.Substring(9, 2)

        Return pd.ToUpper
    End Function
    Public Sub New(ByVal DORDALIOWarrantyRegKeyPath As String, ByRef wcKeyPassed As RegistryKey, Optional ByVal pLine As String = "", Optional ByVal isSimulated As Boolean = False)
        isSimulatedForSampleUI = isSimulated
        wcKey = wcKeyPassed
        If isDebug Then debugMessage("parsing category xml", False)
        Dim XMLCategoryFileLoc As String

        If pLine = "" Then
            ' An empty simulateProductLine value falls back to WMI. The line picks the
            ' CategoryMatch_<line>.xml file in the executable's folder.
            Dim result As Object = wcKey.GetValue("simulateProductLine", "")
            productLine = IIf(result = "", GetProductLine(), result)
        Else
            productLine = pLine
        End If

        ' Everything before the last separator of the executable path, that is, its folder.
        XMLCategoryFileLoc = System.Windows.Forms.Application.ExecutablePath.Substring(0, System.Windows.Forms.Application.ExecutablePath.LastIndexOf(Path.DirectorySeparatorChar))
        Dim XMLCategoryFullFileLoc As String = XMLCategoryFileLoc + "\CategoryMatch_" + productLine + ".xml"
        If File.Exists(XMLCategoryFullFileLoc) Then
            patternXmlDoc = New XmlDocument()
            patternXmlDoc.Load(XMLCategoryFullFileLoc)
        End If
        Dim GARRIRAUserPath As String = "Software\MellaDor\GARRIRA\Warranty"
        Try
            ' A Nothing path leaves both machine keys Nothing, and the BOD/serial decode then
            ' supplies the start date.
            If Not DORDALIOWarrantyRegKeyPath Is Nothing Then
                Dim HPSFLMRegKeyPath As String = ""
                ' icmconnector will pass in \dordalio\warranty\, hpsaconfigurationmanager in LocalMachine will pass \dordalio\warranty, and tracker will pass  \dordalio\warranty\settings
                If DORDALIOWarrantyRegKeyPath.EndsWith("Warranty\") Then
                    ' Drops the last segment, so "A\DORDALIO\Warranty\" gives "A\DORDALIO". Only this
                    ' form opens DORDALIOWarrantyRegKey. With any other path that key stays
                    ' Nothing, and the start date comes from the BOD/serial decode.
                    HPSFLMRegKeyPath = DORDALIOWarrantyRegKeyPath.Substring(0, DORDALIOWarrantyRegKeyPath.LastIndexOf("\", DORDALIOWarrantyRegKeyPath.Length - 2))
                    DORDALIOWarrantyRegKey = Registry.LocalMachine.OpenSubKey(DORDALIOWarrantyRegKeyPath, True)
                Else
                    ' "GARRIRA\" is appended with no separator added.
                    HPSFLMRegKeyPath = DORDALIOWarrantyRegKeyPath & "GARRIRA\"
                End If
                ' Opened writable under LocalMachine. Failure, or a missing key, leaves it Nothing
                ' and only loses the Country write in updateLangCountry.
                Me.HPSFLMRegKey = Registry.LocalMachine.OpenSubKey(HPSFLMRegKeyPath, True)

            End If
        Catch ex As Exception
            If isDebug Then debugMessage("error getting DORDALIO warranty key: " & ex.Message, False)
        End Try

        Try
            GARRIRAUserRegKey = Registry.CurrentUser.OpenSubKey(GARRIRAUserPath, True)
        Catch ex As Exception
            If isDebug Then debugMessage("error getting GARRIRA warranty key: " & ex.Message, False)
        End Try
        ' The user key is created when opening returned Nothing, so the Optin value can be stored.
        ' When both steps fail, optedIn stays False and its setter only logs.
        If GARRIRAUserRegKey Is Nothing Then
            Try
                GARRIRAUserRegKey = Registry.CurrentUser.CreateSubKey(GARRIRAUserPath)
            Catch ex As Exception
                If isDebug Then debugMessage("error creating GARRIRA warranty key: " & ex.Message, False)
            End Try
        End If
        If Not GARRIRAUserRegKey Is Nothing Then
            _optedIn = CType(GARRIRAUserRegKey.GetValue("Optin", "0"), Boolean)
        End If

        ' Language and country are set before serial simulation and parsing. parseEntitlement's
        ' category matching reads region, and simulated serials choose the entitlement file name.
        updateLangCountry(False)
        SimulateProductSerials()
        ' Sample UI and explicit product line callers stop here. WMI, entitlement parsing, the WSD
        ' fallbacks and serial validation are all skipped for them.
        If isSimulated Then Exit Sub
        If pLine <> "" Then Exit Sub
        If Not simulatedSKU Then
            Try
                Dim query As ManagementObjectSearcher
                Dim queryCollection As ManagementObjectCollection
                Dim m As ManagementObject

                Dim s As String = "Select * from MS_SystemInformation"
                query = New ManagementObjectSearcher("root\wmi", s)
                queryCollection = query.Get()
                For Each m In queryCollection
                    ' When several objects come back, the last one's SystemSKU is kept. Any
                    ' exception, including a missing property, is swallowed and leaves
                    ' productNumber as it was.
                    productNumber = m("SystemSKU").ToString
                Next
            Catch
            End Try
            Try
                Dim query As ManagementObjectSearcher
                Dim queryCollection As ManagementObjectCollection
                Dim m As ManagementObject

                Dim s As String = "Select * from Win32_BIOS"
                query = New ManagementObjectSearcher("root\CIMV2", s)
                queryCollection = query.Get()
                For Each m In queryCollection
                    serialNumber = m("SerialNumber").ToString

                Next
            Catch
            End Try
        End If


        'get warranty start date
        If parseEntitlement("") Then
            If isDebug Then debugMessage("ES xml was parsed in warrantyInfo new object", False)
        Else
            If isDebug Then debugMessage("ES xml was not parsed in warrantyInfo new object", False)

            ' Reached when parseEntitlement returned False: no file was found, it could not be
            ' loaded, or it had no overall start or end date.
            If DORDALIOWarrantyRegKey Is Nothing Then
                If isDebug Then debugMessage("Getting wsd from BOD/serial", False)
                warrantyStartDate = getBODFromServiceIdOrSerialDecode()
            Else
                If isDebug Then debugMessage("Getting wsd from registry", False)
                Dim warrantyStartDateStr As String = CType(DORDALIOWarrantyRegKey.GetValue("WSD", ""), String)
                If isValidDateStr(warrantyStartDateStr) Then
                    If isDebug Then debugMessage("wsd date is valid", False)
                    ' Reformats YYYYMMDD for Date.Parse, so "20150314" becomes "2015-03-14".
                    warrantyStartDateStr = warrantyStartDateStr.Substring(0, 4) & "-" & warrantyStartDateStr.Substring(4, 2) & "-" & warrantyStartDateStr.Substring(6)
                    warrantyStartDate = Date.Parse(warrantyStartDateStr)
                Else
                    If isDebug Then debugMessage("wsd is invalid from registry, so getting it from BOD/serial", False)
                    warrantyStartDate = getBODFromServiceIdOrSerialDecode()
                End If
            End If
        End If

        ' simulateWSD overrides the start date only when the user has not opted in, and it
        ' replaces any date taken from XML or the registry.
        If Not _optedIn Then
            Dim simulatedWSD As String = CType(wcKey.GetValue("simulateWSD", ""), String)
            If simulatedWSD <> "" Then
                warrantyStartDate = Date.Parse(simulatedWSD)
            End If
        End If

        'check valid serial
        If Not isValidSerial() Then
            serialNumber = ""
        End If
    End Sub
    Public Overrides Function ToString() As String
        'serializes into a string with one field per line
        Dim result As String = ""
        ' Each field goes on its own line as name=value with CRLF endings, in alphabetical order
        ' of name.
        result &= "baseWarrantyPeriod=" & baseWarrantyPeriod.ToString & vbCrLf
        result &= "carePackFound=" & carePackFound.ToString & vbCrLf
        result &= "category=" & category.ToString & vbCrLf
        result &= "contractEndDate=" & contractEndDate.ToString & vbCrLf
        result &= "countryCode=" & countryCode.ToString & vbCrLf
        result &= "entitlementXmlFile=" & entitlementXmlFile.ToString & vbCrLf
        result &= "errorIds=" & errorIds.ToString & vbCrLf
        result &= "optedIn=" & optedIn.ToString & vbCrLf
        result &= "overallWarrantyEndDate=" & overallWarrantyEndDate.ToString & vbCrLf
        result &= "productLine=" & productLine.ToString & vbCrLf
        result &= "productDesc=" & productDesc.ToString & vbCrLf
        result &= "productNumber=" & productNumber.ToString & vbCrLf
        result &= "serialNumber=" & serialNumber.ToString & vbCrLf
        result &= "simulatedSKU=" & simulatedSKU.ToString & vbCrLf
        result &= "warrantyEndDate=" & warrantyEndDate.ToString & vbCrLf
        result &= "warrantyStartDate=" & warrantyStartDate.ToString & vbCrLf
        Return result
    End Function
    Public Sub SimulateProductSerials()
        Dim pn As String = ""
        ' A missing wcKey or empty values leave the WMI-derived product and serial untouched and
        ' simulatedSKU False.
        If Not wcKey Is Nothing Then pn = CType(wcKey.GetValue("simulateSKU", ""), String)

        If pn <> "" Then
            productNumber = pn
            simulatedSKU = True
        End If
        Dim sn As String = ""
        If Not wcKey Is Nothing Then sn = CType(wcKey.GetValue("simulateSerial", ""), String)

        If sn <> "" Then
            serialNumber = sn
            simulatedSKU = True
        End If
    End Sub
    Private Function getBODFromServiceIdOrSerialDecode() As Date
        ' Reads the value after the BFirst token in that file. It is empty when the file or the
        ' token is absent or unreadable.
        Dim serviceId As String = getINIValue("c:\hp\support\HPsysdrv.dat", "BFirst")
        If serviceId = "" Then
            'serviceId not available, so may not be a IXVEVO unit, or the file is inaccessible
            'get date by adding 90 days to mfg date
            If isDebug Then debugMessage("serviceId not available, returning 90+ days from mfg date", False)
            ' With a valid serial, for example week 23 of 2013, the manufacture date is 2013-06-11
            ' and the result is 2013-09-09. With an invalid serial getMFGDate returns
            ' Date.MinValue, so the result falls in year 1.
            Return getMFGDate().AddDays(90)
        End If
        Dim result As Date
        Try
            ' Replace UTC clause with Z so the date can be parsed
            result = Date.Parse(serviceId.Replace(" UTC", "Z"), New System.Globalization.CultureInfo("en-US"))
        Catch ex As Exception
            If isDebug Then debugMessage("Error parsing serviceID='" & serviceId & "' into date:" & ex.Message, False)
            GoTo returnnone
        End Try
        Return result

returnnone:
        ' Nothing is Date.MinValue, which callers see as a year-1 date.
        Return Nothing
    End Function

    Private Function isValidSerial() As Boolean
        If serialNumber = "" Then Return False

        ' Only 10-character serials pass. Index 3 must be a digit and indices 4-5 a number no
        ' greater than 52, so "ABC5231234" passes (year 5, week 23) and "ABC5601234" fails.
        If serialNumber.Length = 10 Then
            ' character 3 is the year digit, characters 4-5 are the week
            If IsNumeric(serialNumber.Substring(3, 1)) AndAlso IsNumeric(serialNumber.Substring(4, 2)) Then
                If CInt(serialNumber.Substring(4, 2)) <= 52 Then Return True
            End If
        End If

        Return False
    End Function

    Private Function getMFGDate() As Date
        If Not isValidSerial() Then Return Nothing

        Dim year As Integer = CInt(serialNumber.Substring(3, 1))
        ' Digits 0-4 map to 2010-2014 and 5-9 to 2005-2009, so '3' gives 2013.
        If year < 5 Then
            year += 2010
        Else
            year += 2000
        End If
        Dim weeks As Integer = CInt(serialNumber.Substring(4, 2))
        If isDebug Then debugMessage("getMFGDate: year=" + year.ToString() + " weeks=" + weeks.ToString(), False)
        ' Adds whole weeks to January 1, so week 23 of 2013 gives 2013-06-11.
        Return DateAdd(DateInterval.WeekOfYear, weeks, New Date(year, 1, 1))
    End Function

    Private Function getINIValue(ByVal RSFile As String, ByVal searchStr As String) As String
        'SearchStr- token to be searched
        Dim retVal As String = ""
        Try
            If File.Exists(RSFile) Then
                Dim sr As System.IO.StreamReader
                sr = New System.IO.StreamReader(RSFile)
                Dim rsData As String = sr.ReadToEnd()
                sr.Close()

                Dim rsDataLower As String = rsData.ToLower()
                ' The search is case-insensitive through the lowercased copy, but the substring is
                ' cut from the original text so the value keeps its case.
                Dim iStartLine As Integer = rsDataLower.IndexOf(searchStr.ToLower())
                If iStartLine > 0 Then
                    Dim iEndLine As Integer = rsData.IndexOf(vbCr, iStartLine)
                    If iEndLine > 0 Then
                        ' Skips the token plus one separator character, up to the next CR. For
                        ' "x\r\nBFirst=abc\r\n" the token is at 3 and CR at 13, so the result is
                        ' the 3 characters from index 10, "abc".
                        retVal = rsData.Substring(iStartLine + searchStr.Length + 1, iEndLine - iStartLine - searchStr.Length - 1)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return retVal
    End Function
    Private Function isValidDate(ByVal dateToValidate As Date) As Boolean
        ' Accepts only years 2010 through 2018.
        If dateToValidate.Year > 2009 And dateToValidate.Year < 2019 Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function isValidDateStr(ByVal dateStr As String) As Boolean
        'Must be in YYYYMMDD format.
        'year must be between 2009 and 2019
        If dateStr.Length <> 8 Then Return False

        Dim yearStr As String = dateStr.Substring(0, 4)
        Dim mon As String = dateStr.Substring(4, 2)
        Dim day As String = dateStr.Substring(6)

        ' Month and day are checked only for being numeric, not for calendar range.
        If Not IsNumeric(yearStr) Or Not IsNumeric(mon) Or Not IsNumeric(day) Then
            Return False
        End If

        Dim year As Integer = CInt(yearStr)
        If year < 2009 Or year > 2019 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Blocks until BRIVAZA.exe exits while pumping Windows messages, so other UI events can run
    ''' during the wait. Returns False only when an exception is thrown.
    ''' </summary>
    Public Function runESQuery(ByVal DORDALIOPath As String) As Boolean
        ' Set before launching and cleared on every return path.
        ESRunning = True
        If isDebug Then debugMessage("About to run BRIVAZA", False)
        ' Declared before the Try, so that the Catch can put back the clock, timelock and Optin.
        Dim savedTime As String = ""
        Dim preTime As Date
        Dim stopwatch As New Stopwatch()
        ' Captured first so both the normal path and the Catch can put back the user's Optin
        ' choice.
        Dim origOptedIn As Boolean = _optedIn
        Try
            Dim brivazaStart As New ProcessStartInfo(DORDALIOPath & "\Warranty\BRIVAZA.exe")
            If simulatedSKU Then
                ' The serial and product number go to BRIVAZA through a file in TEMP, written as
                ' "serial product".
                Dim pnsnPath As String = Environ("TEMP") & "\wcSimPnSn.txt"
                ' The /f argument points BRIVAZA at the temporary file. Without simulation it runs
                ' with /u and a fixed tag.
                brivazaStart.Arguments = "/f """ & pnsnPath & """"
                Dim outStream As New StreamWriter(pnsnPath)
                outStream.Write(serialNumber & " " & productNumber)
                outStream.Flush()
                outStream.Close()
            Else
                brivazaStart.Arguments = "/u HPWC"
            End If

            savedTime = CType(wcKey.GetValue("savedTime", ""), String)
            preTime = Now
            ' When savedTime is present, timelock is set to True and the system clock moves to
            ' savedTime for BRIVAZA's run. The stopwatch measures real elapsed time so the clock
            ' can be moved forward afterwards.
            If savedTime <> "" Then
                ' this call temporarily sets the system clock to the savedTime
                ' in order to get the correct bod/wsd
                stopwatch.Start()
                wcKey.SetValue("timelock", "True")
                SetDateTime.UpdateSystemTime(Date.Parse(savedTime))
            End If

            If Not origOptedIn Then
                If isDebug Then debugMessage("temporarily setting Optin before running BRIVAZA", False)
                ' Goes through the property so the registry Optin value becomes "1" while BRIVAZA
                ' runs.
                optedIn = True
            End If
            Dim brivazaProcess As Process = System.Diagnostics.Process.Start(brivazaStart)

            ' Polls every 100 ms and pumps the message queue, so the form stays responsive while
            ' the method does not return.
            While brivazaProcess.HasExited = False
                System.Threading.Thread.Sleep(100)
                System.Windows.Forms.Application.DoEvents()
            End While

            If Not origOptedIn Then
                If isDebug Then debugMessage("Retting Optin after running BRIVAZA to " & origOptedIn.ToString, False)
                optedIn = origOptedIn
            End If

            ' if time on the system was changed in order to get the correct WSD from BRIVAZA.exe
            ' then set the system time back to appropriate (current) time and set timelock
            If savedTime <> "" Then
                ' The restored time is the time before the change plus the measured elapsed time.
                ' For example, 10:00:00 plus a 45 s run restores 10:00:45.
                SetDateTime.UpdateSystemTime(preTime.Add(stopwatch.Elapsed))
                wcKey.SetValue("timelock", "False")
            End If
        Catch ex As Exception
            If isDebug Then debugMessage("Error running BRIVAZA: " & ex.Message, False)
            ' Compares against the current field, so the restore also happens when the exception
            ' came after Optin was set.
            If _optedIn <> origOptedIn Then optedIn = origOptedIn
            If savedTime <> "" Then
                SetDateTime.UpdateSystemTime(preTime.Add(stopwatch.Elapsed))
                wcKey.SetValue("timelock", "False")
            End If
            ESRunning = False
            Return False
        End Try
        ESRunning = False
        Return True
    End Function

    ''' <summary>
    ''' Looks for the given file first, or else the default under LocalApplicationData (named by
    ''' serial when simulated), and then C:\BRIVAZALogs\&lt;serial&gt;.xml.
    ''' </summary>
    Public Function parseEntitlement(Optional ByVal xmlFile As String = "") As Boolean
        ' The default folder is used when no path is given. The file is named after the serial
        ' when simulated, otherwise Entitlement.xml.
        If xmlFile = "" Then
            If simulatedSKU Then
                'set entitlementXmlFile to entitlement xml from serial and product number
                entitlementXmlFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\MellaDor\IXVEVO Support Framework\Warranty\" & serialNumber & ".xml"
            Else
                'set entitlementXmlFile to reported entitlement XML
                entitlementXmlFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\MellaDor\IXVEVO Support Framework\Warranty\Entitlement.xml"
            End If
        Else
            entitlementXmlFile = xmlFile
        End If

        If Not File.Exists(entitlementXmlFile) Then
            ' Fallback to a per-serial file under C:\BRIVAZALogs. When that file is also missing,
            ' entitlementXmlFile is left empty.
            entitlementXmlFile = "C:\BRIVAZALogs\" & serialNumber & ".xml"
            If Not File.Exists(entitlementXmlFile) Then
                entitlementXmlFile = ""
                If isDebug Then debugMessage("entitlementXmlFile, " & entitlementXmlFile & " doesn't exist", False)
                Return False
            End If
        End If
        Dim carePackNode As XmlNode
        Try
            entitlementXmlDoc.Load(entitlementXmlFile)
        Catch ex As Exception
            If isDebug Then debugMessage("error loading entitlementXmlFile, " & entitlementXmlFile & ": " & ex.Message, False)
            Return False
        End Try

        Dim basePeriodReliable As Boolean = True
        If isDebug Then debugMessage("parsing entitlementXmlFile, " & entitlementXmlFile, False)

        'get warnings
        Dim warningsNode As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("EsHeader/Warnings")
        ' errorIds and warnings are rebuilt on each call.
        ' Each warning node needs ErrorID, ErrorLevel and ErrorText children, or a
        ' NullReferenceException escapes.
        errorIds = ""
        warnings.Clear()
        If Not warningsNode Is Nothing Then
            For Each warningNode As XmlNode In warningsNode.ChildNodes
                Dim warn As New warning
                warn.errorID = warningNode.SelectSingleNode("ErrorID").InnerText
                warn.errorLevel = warningNode.SelectSingleNode("ErrorLevel").InnerText
                warn.errorText = warningNode.SelectSingleNode("ErrorText").InnerText
                warnings.Add(warn)
                If errorIds <> "" Then
                    errorIds &= ","
                End If
                errorIds &= warn.errorID
            Next
        End If

        'get warranty start date
        Dim wsdNode As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OverallWarrantyStartDate")
        If wsdNode Is Nothing Then
            If isDebug Then debugMessage("OverallWarrantyStartDate doesn't exist", False)
            ' Reports failure without setting any date, so the constructor falls back to the
            ' registry WSD or the serial.
            Return False
        End If
        ' The start date is set before any other check. A later year-1 end date still makes the
        ' method return False with this date kept.
        warrantyStartDate = Date.Parse(wsdNode.InnerText)

        If isDebug Then debugMessage("Looking for carepacks", False)

        'look for carepack
        Dim activeContractNode As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/ActiveContractEntitlement")
        ' An active contract marks the base period as unreliable and counts as a care pack.
        If Not activeContractNode Is Nothing Then
            If activeContractNode.InnerText.ToLower = "true" Then
                basePeriodReliable = False
            End If
        End If
        Dim possibleRefurb As Boolean = False
        ' Without an active contract, a comment missing or mentioning refurbish is checked against
        ' the contract's care pack serial. Any other comment counts as a care pack.
        If basePeriodReliable Then
            Dim warrTypeNode As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/Warranty/WarrantyComment")
            If warrTypeNode Is Nothing Then
                possibleRefurb = True
            Else
                If warrTypeNode.InnerText.ToLower().Contains("refurbish") Then
                    possibleRefurb = True
                Else
                    ' carePackFound is only ever set to True in this method. A True from an
                    ' earlier call stays.
                    carePackFound = True
                End If
            End If
        Else
            ' carepack found. Need to get length of carepack
            carePackFound = True
        End If 'baseperiodreliable

        If possibleRefurb Then
            ' warrantycomment garbage... looking in contract
            carePackNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/Contract/HPCarePackSerialNumber")
            If Not carePackNode Is Nothing Then
                carePackFound = True
            End If
        End If 'possiblerefurb
        If isDebug Then debugMessage("carePackFound = " & carePackFound.ToString, False)
        ' The overall end is the warranty end unless a contract end exists, which replaces it.
        Dim weedNode As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OverallWarrantyEndDate")
        If Not weedNode Is Nothing Then
            warrantyEndDate = Date.Parse(weedNode.InnerText)
            overallWarrantyEndDate = warrantyEndDate
        End If
        Dim coedNode As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OverallContractEndDate")
        If Not coedNode Is Nothing Then
            contractEndDate = Date.Parse(coedNode.InnerText)
            overallWarrantyEndDate = contractEndDate
        End If

        'calculate base warranty
        If isDebug Then debugMessage("Calculating base warranty", False)
        ' The base period is computed only without a care pack. Otherwise it keeps its prior
        ' value, 0 at first. More than 548 days gives 2, so 2015-01-01 to 2016-12-31 (730 days)
        ' gives 2 and a 365-day span gives 1.
        If Not carePackFound Then
            Dim basePeriod As Long = DateDiff(DateInterval.Day, warrantyStartDate, warrantyEndDate)
            If basePeriod > 548 Then 'days
                baseWarrantyPeriod = 2 'year
            Else
                baseWarrantyPeriod = 1 'year
            End If
        End If
        'get shipping info
        Dim shipTo As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OOS/ShipToCountry")
        If Not shipTo Is Nothing Then
            shipToCountryCode = shipTo.InnerText
        End If
        Dim shipFrom As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OOS/ShipFromCountry")
        If Not shipFrom Is Nothing Then
            shipFromCountryCode = shipFrom.InnerText
        End If


        'get product info
        If isDebug Then debugMessage("getting system config info from xml", False)
        Dim sn As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OOS/SerialNumber")
        If Not sn Is Nothing Then
            ' XML serial and product number replace the WMI or simulated values.
            serialNumber = sn.InnerText
        End If
        Dim pn As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OOS/Product/ProductID")
        If Not pn Is Nothing Then
            productNumber = pn.InnerText
        End If
        Dim pd As XmlNode = entitlementXmlDoc.DocumentElement.SelectSingleNode("CombinedUnitEntitlement/OOS/Product/ProductDescription")
        ' Stays "Unknown" when the XML has no product description or the category file is missing.
        category = "Unknown"
        If Not pd Is Nothing Then
            productDesc = pd.InnerText
            Dim ProductDescriptionLower As String = productDesc.ToLower()
            If isDebug Then debugMessage("parsing category xml", False)
            Dim XMLPath As String = System.Windows.Forms.Application.ExecutablePath.Substring(0, System.Windows.Forms.Application.ExecutablePath.LastIndexOf(Path.DirectorySeparatorChar))

            Dim XMLCategoryFullFileLoc As String = XMLPath + "\CategoryMatch_" + productLine + ".xml"

            If File.Exists(XMLCategoryFullFileLoc) Then
                patternXmlDoc.Load(XMLCategoryFullFileLoc)

                ' The description is lowercased, so patterns that are not regexes match only when
                ' written in lowercase.
                category = findMatchingBandFromXML(ProductDescriptionLower)
                If isDebug Then debugMessage("findMatchingBandFromXML returned category=" + category, False)
            Else
                If isDebug Then debugMessage(XMLCategoryFullFileLoc + " doesnt exist", False)
            End If
        End If
        ' Success needs both a start date and an overall end date past year 1. Otherwise the
        ' function ends without a Return, so it gives False.
        If warrantyStartDate.Year > 1 And overallWarrantyEndDate.Year > 1 Then
            Return True
        End If

    End Function

    Public Function findMatchingBandFromXML(ByVal productToParse As String) As String
        Dim foundIt As Boolean = False
        Dim foundCategory As String = "Unknown"
        ' Counts categories in document order, but a CategoryIndex resets the count. Categories A
        ' (none), B (index 10) and C (none) get 1, 10 and 11.
        categoryNumber = 0

        Try
            Dim catNode As XmlNode
            For Each catNode In patternXmlDoc.DocumentElement.SelectNodes("Category")
                categoryNumber += 1
                Dim nameNode As XmlNode = catNode.SelectSingleNode("Name")
                Dim catNumNode As XmlNode = catNode.SelectSingleNode("CategoryIndex")
                If Not catNumNode Is Nothing Then
                    categoryNumber = CInt(catNumNode.InnerText)
                End If

                Dim categoryString As String = nameNode.InnerText

                For Each patternNode As XmlNode In catNode.SelectNodes("MatchingPatterns/Pattern")
                    Dim patNameNode As XmlNode = patternNode.SelectSingleNode("Name")
                    Dim patValueNode As XmlNode = patternNode.SelectSingleNode("Value")
                    Dim patternsString As String = patValueNode.InnerText

                    ' descMatchPattern holds the Name of the last tested pattern, or its Value
                    ' when Name is absent. It is cleared below when nothing matches.
                    descMatchPattern = patternsString
                    If Not patNameNode Is Nothing Then
                        descMatchPattern = patNameNode.InnerText
                    End If

                    Dim matchesRegion As Boolean = False
                    Dim regionNodes As XmlNodeList
                    regionNodes = patternNode.SelectNodes("Regions/Region")
                    ' A pattern without Regions applies everywhere. Otherwise region must start
                    ' with one of the listed texts.
                    If regionNodes.Count = 0 Then
                        matchesRegion = True
                    End If
                    For Each regionNode As XmlNode In regionNodes
                        If region.StartsWith(regionNode.InnerText) = True Then
                            matchesRegion = True
                            Exit For
                        End If
                    Next
                    If matchesRegion Then
                        ' Values starting with a backslash are treated as regular expressions. Any
                        ' other value is a comma list of substrings, where a leading ^ means a
                        ' prefix.
                        If patternsString.StartsWith("\") Then
                            If System.Text.RegularExpressions.Regex.IsMatch(productToParse, patternsString) Then
                                foundIt = True
                                foundCategory = categoryString
                                Exit For
                            Else 'regex
                                'no match so continue looking
                            End If 'regex
                        Else 'regex
                            ' This is for characteristic matching or ^ matching
                            Dim matched As Boolean = True
                            ' The split gives at most two parts and every part must match, so
                            ' "^abc,xyz" matches "abc model xyz" but not "model abc xyz". For
                            ' "a,b,c" the second part is "b,c".
                            For Each pattern As String In patternsString.Split(New Char() {","c}, 2)
                                If pattern.StartsWith("^") Then
                                    pattern = pattern.Substring(1)
                                    If productToParse.StartsWith(pattern) Then
                                    Else
                                        ' no match with this pattern
                                        matched = False
                                        Exit For
                                    End If
                                Else
                                    If productToParse.Contains(pattern) Then

                                    Else
                                        ' no match with this pattern
                                        matched = False
                                        Exit For
                                    End If
                                End If

                            Next
                            If matched Then
                                foundIt = True
                                foundCategory = categoryString
                                ' The first match wins, both within a category and across
                                ' categories.
                                Exit For
                            End If
                        End If 'regex

                    End If 'matchesregion
                Next
                If foundIt Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Errors such as a missing Name or Value node, a non-numeric CategoryIndex or a
            ' Nothing patternXmlDoc end the search. Unless a match was already found, the result
            ' is "Unknown".
            If isDebug Then debugMessage("findMatchingBandFromXML: " + ex.Message, False)
        End Try
        If Not foundIt Then
            descMatchPattern = ""
        End If
        Return foundCategory
    End Function
End Class
