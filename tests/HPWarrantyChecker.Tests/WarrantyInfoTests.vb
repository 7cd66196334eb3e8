''' <summary>
''' warrantyInfo as a scheduled run of the checker builds it, in a run folder of its own (registry, home, temp), on the
''' sample machine of the WMI stand-in (serial 5CD8123XQZ, product 4XJ71EA#ABD, product line AN).
''' </summary>
Public Class WarrantyInfoTests
    Implements IDisposable

    Const WarrantyKey As String = "Software\MellaDor\HPActiveSupport\GARRIRA\Warranty"
    Const UserKey As String = "Software\MellaDor\GARRIRA\Warranty"
    Shared ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
    ReadOnly root As String = Path.Combine(Path.GetTempPath(), "hpwc-" & System.Guid.NewGuid().ToString("N"))
    ReadOnly folder As String = root & "/home/.local/share/MellaDor/IXVEVO Support Framework/Warranty/"

    Public Sub New()
        SetValue("LocalMachine", "Software\MellaDor\HPWarrantyChecker", "version", "1.0.0")
        SetValue("LocalMachine", WarrantyKey, "WSD", "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    Function ValuesFile(ByVal hive As String, ByVal key As String) As String
        Dim hiveFolder As String = If(hive = "CurrentUser", root & "/home/.mono/registry/CurrentUser", root & "/registry/" & hive)
        Return Path.Combine(hiveFolder, key.ToLowerInvariant().Replace("\"c, "/"c), "values.xml")
    End Function

    Sub SetValue(ByVal hive As String, ByVal key As String, ByVal name As String, ByVal value As String)
        Dim file As String = ValuesFile(hive, key)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim values As XElement = If(IO.File.Exists(file), XElement.Load(file), New XElement("values"))
        values.Elements("value").Where(Function(v) v.@name = name).Remove()
        If value <> "" Then values.Add(New XElement("value", New XAttribute("name", name), New XAttribute("type", "string"), value))
        values.Save(file)
    End Sub

    Function GetValue(ByVal hive As String, ByVal key As String, ByVal name As String) As String
        Return XElement.Load(ValuesFile(hive, key)).Elements("value").Where(Function(v) v.@name = name).Select(Function(v) v.Value).FirstOrDefault()
    End Function

    ' Runs the runner (this assembly) under Mono and Xvfb with the run folder's environment; returns its "name=value" lines.
    ' MONO_PATH: Mono looks for the references of a program started through a backslashed path in the working folder.
    Function Run(ByVal geo As String, Optional ByVal query As Boolean = False) As Dictionary(Of String, String)
        Dim psi As New ProcessStartInfo("xvfb-run", "-a mono """ & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HPWarrantyChecker.Tests.exe") & """ " & geo & If(query, " query", ""))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables.Remove("XDG_DATA_HOME")
        For Each variable As String() In {({"MONO_IOMAP", "all"}), ({"MONO_REGISTRY_PATH", root & "/registry"}), ({"HOME", root & "/home"}),
                                          ({"TEMP", root}), ({"ProgramData", root}), ({"PROCESSOR_ARCHITECTURE", "x86"}),
                                          ({"IXVEVO_WMI_MACHINE", RepoRoot & "/stubs/System.Management/machine.xml"}), ({"IXVEVO_ES_RECORDS", root & "/records.txt"}),
                                          ({"MONO_PATH", root & "/app/Warranty"})}
            psi.EnvironmentVariables(variable(0)) = variable(1)
        Next
        Using p As Process = Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Contains("=")).ToDictionary(Function(l) l.Substring(0, l.IndexOf("=")), Function(l) l.Substring(l.IndexOf("=") + 1))
        End Using
    End Function

    Shared Function Day(ByVal text As String) As String
        Return Date.Parse(text, CultureInfo.InvariantCulture).ToString("yyyy-MM-dd")
    End Function

    <Fact>
    Public Sub FactsComeFromTheMachineTheUserLocationAndTheEntitlementXml()
        SetValue("CurrentUser", UserKey, "Optin", "1")
        Directory.CreateDirectory(folder)
        File.WriteAllText(folder & "Entitlement.xml", "<EsReply><CombinedUnitEntitlement><OverallWarrantyStartDate>2015-03-01</OverallWarrantyStartDate>" &
                          "<OverallWarrantyEndDate>2017-02-28</OverallWarrantyEndDate><OverallContractEndDate>2018-02-28</OverallContractEndDate></CombinedUnitEntitlement></EsReply>")

        Dim info = Run("de-de")

        Assert.Equal({"AN", "5CD8123XQZ", "4XJ71EA#ABD", "DE", "EMEA", "de", "True"},
                     {info("productLine"), info("serialNumber"), info("productNumber"), info("countryCode"), info("region"), info("languageCode"), info("optedIn")})
        Assert.Equal({"2015-03-01", "2017-02-28", "2018-02-28", "2", "False", "Unknown"},
                     {Day(info("warrantyStartDate")), Day(info("warrantyEndDate")), Day(info("overallWarrantyEndDate")), info("baseWarrantyPeriod"), info("carePackFound"), info("category")})
        Assert.Equal("DE", GetValue("LocalMachine", "Software\MellaDor\HPActiveSupport\GARRIRA", "Country"))
    End Sub

    ' Without an entitlement XML, or with one that has no start date, the start date is the registry's WSD (years 2009
    ' to 2019 only), else the serial's manufacture week plus 90 days; an invalid serial is dropped and leaves a start
    ' date in year 1, which the checker takes for unset ("invalid serial#", "invalid WSD/BOD").
    <Theory>
    <InlineData("20140315", "", "2014-03-15", "5CD8123XQZ", "")>
    <InlineData("20200101", "", "2008-06-23", "5CD8123XQZ", "")>
    <InlineData("", "5CD8X", "0001-04-01", "", "")>
    <InlineData("20140315", "", "2014-03-15", "5CD8123XQZ", "<OverallWarrantyEndDate>2017-02-28</OverallWarrantyEndDate>")>
    Public Sub StartDateWithoutEntitlementXml(ByVal wsd As String, ByVal simulatedSerial As String, ByVal startDate As String, ByVal serial As String, ByVal entitlement As String)
        SetValue("LocalMachine", WarrantyKey, "WSD", wsd)
        SetValue("LocalMachine", "Software\MellaDor\HPWarrantyChecker", "simulateSerial", simulatedSerial)
        If entitlement <> "" Then
            Directory.CreateDirectory(folder)
            File.WriteAllText(folder & "Entitlement.xml", "<EsReply><CombinedUnitEntitlement>" & entitlement & "</CombinedUnitEntitlement></EsReply>")
        End If

        Dim info = Run("en-us")

        Assert.Equal({startDate, serial, "NA"}, {Day(info("warrantyStartDate")), info("serialNumber"), info("region")})
    End Sub

    ' 004-5: BRIVAZA.exe (011) at the path the checker builds from the suite's Path value, with the user's opt-in
    ' forced on for the query only, leaves the entitlement XML and WSD that the checker reads.
    <Fact>
    Public Sub EntitlementQueryRunsBrivazaAndReadsWhatItLeaves()
        SetValue("CurrentUser", UserKey, "Optin", "0")
        SetValue("LocalMachine", "Software\MellaDor\HPActiveSupport", "Path", root & "/app/")
        File.WriteAllText(root & "/records.txt", "5CD8123XQZ 4XJ71EA#ABD 2015-03-01 2017-02-28 2018-02-28" & vbLf)
        Dim built As String = Path.Combine(RepoRoot, "011_BRIVAZA/src/bin/Debug/net48")
        For Each file As String In Directory.GetFiles(built, "*", SearchOption.AllDirectories)
            Dim target As String = root & "/app/Warranty/" & file.Substring(built.Length + 1)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next

        Dim info = Run("en-us", query:=True)

        Assert.Equal({"True", "True", "2015-03-01", "2018-02-28"}, {info("query"), info("parsed"), Day(info("warrantyStartDate")), Day(info("overallWarrantyEndDate"))})
        Assert.True(IO.File.Exists(folder & "Entitlement.xml"))
        Assert.Equal("20150301", GetValue("LocalMachine", WarrantyKey, "WSD"))
        Assert.Equal("0", GetValue("CurrentUser", UserKey, "Optin"))
    End Sub

    ' A query whose BRIVAZA.exe cannot be started fails and puts back the opt-in it forced on.
    <Fact>
    Public Sub FailedEntitlementQueryPutsBackTheOptin()
        SetValue("CurrentUser", UserKey, "Optin", "0")
        SetValue("LocalMachine", "Software\MellaDor\HPActiveSupport", "Path", root & "/app/")

        Dim info = Run("en-us", query:=True)

        Assert.Equal({"False", "False", "0"}, {info("query"), info("optedIn"), GetValue("CurrentUser", UserKey, "Optin")})
    End Sub
End Class
