''' <summary>
''' Builds warrantyInfo as the checker's mainLogic does and prints what it holds, in a process of its own (Mono reads
''' its registry folder once a process). Arguments: the user's location as Windows gives it ("en-us"), which Mono
''' cannot read, and "query" to run the entitlement query through BRIVAZA.exe and parse its result, as
''' queryAndProcessTimingLogic does.
''' </summary>
Module Runner
    Sub Main(ByVal args() As String)
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        GetType(LangCountry).GetField("cachedLangCountry", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, args(0))
        Dim wcKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\MellaDor\HPWarrantyChecker\", True)
        Dim info As New warrantyInfo("Software\MellaDor\HPActiveSupport\GARRIRA\Warranty\", wcKey, "", False)
        If args.Length > 1 Then
            Dim DORDALIOPath As String = Registry.LocalMachine.OpenSubKey("Software\MellaDor\HPActiveSupport\").GetValue("Path")
            Console.WriteLine("query=" & info.runESQuery(DORDALIOPath).ToString & vbCrLf & "parsed=" & info.parseEntitlement("").ToString)
        End If
        Console.WriteLine("region=" & info.region & vbCrLf & "languageCode=" & info.languageCode)
        Console.Write(info.ToString)
    End Sub
End Module
