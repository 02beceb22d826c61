''' <summary>
''' CompanyContactUpdater.General: value tests, loose dates, network, downloads, the contact entry
''' file, the registry and closing named programs. The downloads pump window messages (App_Ready),
''' so these run apart from the tests that show forms.
''' </summary>
<Xunit.Collection("Framework")>
Public Class GeneralTests

    ''' <summary>
    ''' Wraps a value in a DictionaryEntry keyed "phone". The phone-blank rules are then checked
    ''' against the entry's Value; the bare values in the next test take other paths.
    ''' </summary>
    Private Shared Function Phone(ByVal value As Object) As Object
        Return New DictionaryEntry("phone", value)
    End Function

    <Xunit.Fact>
    Public Sub IsEmptyValueFindsBlankPhoneValues()
        ' Each of these counts as empty: the empty string, the bare markers, the lone letters "F"
        ' and "O", and the zeros "0" and "00". The text itself is passed as the assertion message
        ' so a failure names the value.
        For Each blank In {"", "HOM", "CELL", "SPHON", "F", "O", "0", "00"}
            Xunit.Assert.True(CompanyContactUpdater.General.IsEmptyValue(Phone(blank)), blank)
        Next
        ' "000" is filled where "00" is blank, and " F" with a leading space is filled where "F"
        ' is blank. "Fax" is filled too, so a single letter is empty only when it stands alone,
        ' not as a prefix.
        For Each filled In {"555-1234", "Fax", "000", " F"}
            Xunit.Assert.False(CompanyContactUpdater.General.IsEmptyValue(Phone(filled)), filled)
        Next
    End Sub

    <Xunit.Fact>
    Public Sub IsEmptyValueMarkersAndOtherKinds()
        ' A marker at the start of the value, within the compared width, is enough.
        Xunit.Assert.True(CompanyContactUpdater.General.IsEmptyValue(Phone("HOM 555")))
        ' Any character may follow a whole marker: a colon here, spaces in the next line.
        Xunit.Assert.True(CompanyContactUpdater.General.IsEmptyValue(Phone("CELL:555")))
        Xunit.Assert.True(CompanyContactUpdater.General.IsEmptyValue(Phone("SPHON   555")))
        ' "HO" is shorter than the marker "HOM", so it does not match: only a complete marker
        ' counts.
        Xunit.Assert.False(CompanyContactUpdater.General.IsEmptyValue(Phone("HO")))
        ' Booleans pass through, positive integers and a database null count as empty, other values without a Value are not.
        Xunit.Assert.True(CompanyContactUpdater.General.IsEmptyValue(True))
        ' A Boolean comes back unchanged, so False is not empty while True is.
        Xunit.Assert.False(CompanyContactUpdater.General.IsEmptyValue(False))
        Xunit.Assert.True(CompanyContactUpdater.General.IsEmptyValue(3))
        ' For integers only a positive value counts as empty; zero does not.
        Xunit.Assert.False(CompanyContactUpdater.General.IsEmptyValue(0))
        Xunit.Assert.True(CompanyContactUpdater.General.IsEmptyValue(DBNull.Value))
        Xunit.Assert.False(CompanyContactUpdater.General.IsEmptyValue(Nothing))
        ' A bare empty string is not empty here, although the same string inside a phone entry is.
        ' The blank rules apply only through an object that has a Value.
        Xunit.Assert.False(CompanyContactUpdater.General.IsEmptyValue(""))
        Xunit.Assert.False(CompanyContactUpdater.General.IsEmptyValue(Phone(Nothing)))
    End Sub

    <Xunit.Fact>
    Public Sub IsEmptyOrZeroFindsEmptyValues()
        ' Nothing, the empty string, Date.MinValue and a zero of Integer, Double, Decimal or Long
        ' all count as empty or zero.
        For Each empty In New Object() {Nothing, "", Date.MinValue, 0, 0.0, 0D, 0L}
            Xunit.Assert.True(CompanyContactUpdater.General.IsEmptyOrZero(empty), CStr(empty))
        Next
        ' CShort(0) and CSng(0) count as filled. So the zero check covers only the four numeric
        ' types above, and False is not treated as zero either.
        For Each filled In New Object() {"x", #1/1/2020#, 5, -1.5, 2D, 7L, CShort(0), CSng(0), False}
            Xunit.Assert.False(CompanyContactUpdater.General.IsEmptyOrZero(filled), CStr(filled))
        Next
    End Sub

    <Xunit.Fact>
    Public Sub HasSameCharactersComparesTheSortedCharacters()
        Xunit.Assert.True(CompanyContactUpdater.General.HasSameCharacters("abc", "cab"))
        ' The number 123 is read as the text "123", so its sorted characters equal those of "312".
        Xunit.Assert.True(CompanyContactUpdater.General.HasSameCharacters(123, "312"))
        ' "aab" and "abb" share the same set of letters but in different counts, so their sorted
        ' forms "aab" and "abb" differ.
        Xunit.Assert.False(CompanyContactUpdater.General.HasSameCharacters("aab", "abb"))
        ' A length difference alone is enough for False.
        Xunit.Assert.False(CompanyContactUpdater.General.HasSameCharacters("ab", "abc"))
    End Sub

    <Xunit.Fact>
    Public Sub NormalizeTextGivesTheTextBackWhileItsPatternsAreEmptied()
        ' The first Replace of an emptied literal throws; the Catch returns the text as it came.
        Xunit.Assert.Equal("  Some  Text. ", CompanyContactUpdater.General.NormalizeText("  Some  Text. "))
        ' A number comes back as its text "42", so the value is turned into a string before the
        ' Catch hands it back.
        Xunit.Assert.Equal("42", CompanyContactUpdater.General.NormalizeText(42))
    End Sub

    <Xunit.Fact>
    Public Sub ParseFlexibleDateReadsLooseText()
        ' Shorthand so each case below reads as input and expected date.
        Dim p = Function(v As Object) CompanyContactUpdater.General.ParseFlexibleDate(v)
        Xunit.Assert.Equal(#1/15/2024 10:30:00 AM#, p(#1/15/2024 10:30:00 AM#))
        ' Eight digits are read as yyyyMMdd with a midnight time.
        Xunit.Assert.Equal(New Date(2024, 1, 15), p("20240115"))
        ' Twelve digits add hours and minutes: 202401151030 gives 10:30 on 15 Jan 2024.
        Xunit.Assert.Equal(#1/15/2024 10:30:00 AM#, p("202401151030"))
        Xunit.Assert.Equal(#1/15/2024 10:30:00 AM#, p("2024-01-15 10:30"))
        Xunit.Assert.Equal(#1/15/2024 10:30:45 AM#, p("2024-01-15 10:30:45"))
        ' A 12-hour clock with PM moves 10:30 to 22:30.
        Xunit.Assert.Equal(#1/15/2024 10:30:00 PM#, p("01/15/2024 10:30 PM"))
        Xunit.Assert.Equal(#1/15/2024 10:30:45 PM#, p("01/15/2024 10:30:45 PM"))
        ' Text ending in GMT is taken as UTC and converted to local time, so the expected value
        ' applies ToLocalTime too.
        Xunit.Assert.Equal(New Date(2024, 1, 15, 10, 30, 0, DateTimeKind.Utc).ToLocalTime(), p("Mon, 15 Jan 2024 10:30:00 GMT"))
        ' A time of day with trailing text lands on today's date: 02:30 becomes Today plus 2.5
        ' hours.
        Xunit.Assert.Equal(Today.AddHours(2.5), p("02:30o FB"))
        ' The ISO branches format with a hidden pattern and fail; CDate then reads the text.
        Xunit.Assert.Equal(New Date(2024, 1, 15, 10, 30, 0, DateTimeKind.Utc).ToLocalTime(), p("2024-01-15T10:30:00.000Z"))
        Xunit.Assert.Equal(New Date(2024, 1, 15, 10, 30, 0, DateTimeKind.Utc).ToLocalTime(), p("2024-01-15T10:30:00Z"))
        ' A spelled-out month name is read as well.
        Xunit.Assert.Equal(#1/15/2024#, p("15 January 2024"))
        ' Failure gives the default date; so do the seconds-from-base forms, whose base date is hidden.
        For Each bad In New Object() {"not a date", " ", DBNull.Value, Nothing, "1700000000", "1700000000000000"}
            ' Every unreadable input, including DBNull and Nothing, gives Date.MinValue rather
            ' than throwing.
            Xunit.Assert.Equal(Date.MinValue, p(bad))
        Next
    End Sub

    <Xunit.Fact>
    Public Sub ParseFlexibleDateTriesTheDateOrdersWithinRange()
        Dim p = Function(v As Object) CompanyContactUpdater.General.ParseFlexibleDate(v)
        ' yyyyMMdd, then MMddyyyy, then ddMMyyyy: the first within range wins.
        Xunit.Assert.Equal(New Date(2024, 1, 15), p("01152024"))
        ' 1501 fails as a year and 15 fails as a month, so only ddMMyyyy is left and gives 15 Jan
        ' 2024.
        Xunit.Assert.Equal(New Date(2024, 1, 15), p("15012024"))
        ' Both MMddyyyy and ddMMyyyy fit "01022020", and MMddyyyy comes first, so the result is 2
        ' Jan, not 1 Feb.
        Xunit.Assert.Equal(New Date(2020, 1, 2), p("01022020"))
        ' The twelve-digit form tries the same orders on its first eight digits, then adds HHmm.
        Xunit.Assert.Equal(#1/15/2024 10:30:00 AM#, p("011520241030"))
        Xunit.Assert.Equal(#1/15/2024 10:30:00 AM#, p("150120241030"))
        ' Dashes with day first, plus PM, read as 22:30 on 15 Jan 2024.
        Xunit.Assert.Equal(#1/15/2024 10:30:00 PM#, p("15-01-2024 10:30 PM"))
        ' Years 1901-2099 only; a day 31 passes the check but not CDate.
        Xunit.Assert.Equal(#12/1/2099 10:30:00 AM#, p("209912011030"))
        ' The year 1900 is below the range and 2100 above it, in both the eight- and twelve-digit
        ' forms. A month 13 fits no order, and 31 April passes the day check but is refused when
        ' the date is built.
        For Each bad In {"19000115", "21000115", "20240431", "20241301", "210012011030"}
            Xunit.Assert.Equal(Date.MinValue, p(bad))
        Next
    End Sub

    <Xunit.Fact>
    Public Sub NetworkChecks()
        ' The expected outcome depends on this machine's adapters, so the test branches on their
        ' state rather than fixing one result.
        Dim nics = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        ' Mono has no GetIPStatistics: once an adapter is up, picking the busiest one throws.
        If nics.Any(Function(n) n.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up) Then
            Xunit.Assert.Throws(Of NotImplementedException)(Function() CompanyContactUpdater.General.GetOperationalIpAddress())
        Else
            Xunit.Assert.Null(CompanyContactUpdater.General.GetOperationalIpAddress())
        End If
        ' wininet.dll is Windows' own.
        Xunit.Assert.Throws(Of DllNotFoundException)(Function() CompanyContactUpdater.General.IsInternetConnected())
        ' No point-to-point or tunnel interface is up on this machine.
        Xunit.Assert.False(CompanyContactUpdater.General.CheckConnectivity())
    End Sub

    ''' <summary>
    ''' 700 bytes cycling 0 to 255. This is the body served for any path other than /page, and its
    ''' length is what the progress count must reach.
    ''' </summary>
    Private Shared ReadOnly Body() As Byte = Enumerable.Range(0, 700).Select(Function(i) CByte(i Mod 256)).ToArray()

    ''' <summary>Serves a few requests on 127.0.0.1 at a free port: /page, /missing (404), anything else the body.</summary>
    Private Shared Function Serve(ByVal requests As Integer) As String
        ' Port 0 lets the system choose a free port. The probe listener exists only to learn that
        ' number and is stopped so HttpListener can take the port.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, Net.IPEndPoint).Port & "/"
        probe.Stop()
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Dim worker As New Threading.Thread(
            Sub()
                ' The worker answers exactly the given number of requests and then closes the
                ' listener, so any later request finds nothing listening.
                For i = 1 To requests
                    Dim c = listener.GetContext()
                    Dim data = Body
                    ' /page echoes the request's user agent, which lets a test see the agent the
                    ' caller sends.
                    If c.Request.Url.AbsolutePath = "/page" Then data = Text.Encoding.UTF8.GetBytes("page for " & c.Request.UserAgent)
                    ' A 404 still carries the default body, so the callers must act on the status
                    ' rather than on an empty response.
                    If c.Request.Url.AbsolutePath = "/missing" Then c.Response.StatusCode = 404
                    ' Closing each connection makes every download use its own request, keeping
                    ' the count of GetContext calls equal to the calls made.
                    c.Response.KeepAlive = False
                    c.Response.OutputStream.Write(data, 0, data.Length)
                    c.Response.Close()
                Next
                listener.Close()
            End Sub)
        ' A background thread does not keep the test process alive if a request the server expects
        ' never arrives.
        worker.IsBackground = True
        worker.Start()
        Return url
    End Function

    <Xunit.Fact>
    Public Sub DownloadsReadTheServedBytesAndPage()
        ' Four requests, matching the four downloads below.
        Dim url = Serve(4)
        Xunit.Assert.Equal(Body, CompanyContactUpdater.General.DownloadBytes(url & "file.bin"))
        ' Starting at -1 proves the download wrote the progress value.
        Dim progress As Integer = -1
        Dim stopNow As Boolean = False
        Xunit.Assert.Equal(Body, CompanyContactUpdater.General.DownloadBytesCancellable(url & "file.bin", progress, stopNow))
        ' Progress ends at the number of bytes read, 700.
        Xunit.Assert.Equal(Body.Length, progress)
        ' bComplete set stops the read before the first byte is kept.
        stopNow = True
        Xunit.Assert.Empty(CompanyContactUpdater.General.DownloadBytesCancellable(url & "file.bin", progress, stopNow))
        ' The cancelled read also resets progress to 0.
        Xunit.Assert.Equal(0, progress)
        ' The echoed page shows that GetURL sends "TestUser" as its user agent.
        Xunit.Assert.Equal("page for TestUser", CompanyContactUpdater.General.GetURL(url & "page"))
    End Sub

    <Xunit.Fact>
    Public Sub DownloadFailuresGiveWhatWasReadOrTheMessage()
        ' Two requests, for the two /missing calls; the two calls after the pause then meet a
        ' closed listener.
        Dim url = Serve(2)
        ' A 404 makes DownloadBytes return an empty array instead of the served body.
        Xunit.Assert.Empty(CompanyContactUpdater.General.DownloadBytes(url & "missing"))
        ' GetURL does not throw on a 404; it returns text containing the status.
        Xunit.Assert.Contains("404", CompanyContactUpdater.General.GetURL(url & "missing"))
        ' Nothing listens there once the server has answered its two requests.
        Threading.Thread.Sleep(200)
        Xunit.Assert.Empty(CompanyContactUpdater.General.DownloadBytes(url & "file.bin"))
        ' A refused connection also yields non-empty message text from GetURL.
        Xunit.Assert.NotEqual("", CompanyContactUpdater.General.GetURL(url & "page"))
    End Sub

    <Xunit.Fact>
    Public Sub UpdateContactEntryWritesANewFileOnly()
        ' A unique folder per run keeps "entry.txt" from existing before the first write.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "h8entry" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        ' The entry text's own literals are emptied, so the file holds the value twice.
        CompanyContactUpdater.General.UpdateContactEntry("entry.txt", folder.Replace("/", "\"), "first")
        Xunit.Assert.Equal("firstfirst", IO.File.ReadAllText(IO.Path.Combine(folder, "entry.txt")))
        ' The file already exists, so this second call, with a trailing separator, leaves it as it
        ' was.
        CompanyContactUpdater.General.UpdateContactEntry("entry.txt", folder & "\", "second")
        Xunit.Assert.Equal("firstfirst", IO.File.ReadAllText(IO.Path.Combine(folder, "entry.txt")))
        ' An empty folder makes the method throw ArgumentException.
        Xunit.Assert.Throws(Of ArgumentException)(Sub() CompanyContactUpdater.General.UpdateContactEntry("x.txt", "", "v"))
        IO.Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Mono reads HOME once, at start, and keeps CurrentUser's registry under it. So a registry test
    ''' runs itself again in a fresh runner whose HOME is a new temporary folder; there it does its work.
    ''' </summary>
    Private Shared Function InTempHome(ByVal method As String) As Boolean
        ' In the child runner HOME is an "h8home" folder, so the Personal folder's name starts
        ' with it; True tells the caller to do its work in this process.
        If IO.Path.GetFileName(Environment.GetFolderPath(Environment.SpecialFolder.Personal)).StartsWith("h8home") Then Return True
        Dim home = IO.Path.Combine(IO.Path.GetTempPath(), "h8home" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(home)
        ' Runs this same runner executable, taken from the first command-line argument, on this
        ' test assembly, for the named method only.
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" -noshadow -method GeneralTests.{2}",
            Environment.GetCommandLineArgs()(0), GetType(GeneralTests).Assembly.Location, method))
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        ' The child's registry for CurrentUser will live under this new home.
        start.EnvironmentVariables("HOME") = home
        Dim child = Process.Start(start)
        ' Reading all output before WaitForExit keeps the child from blocking on a full output
        ' pipe.
        Dim output = child.StandardOutput.ReadToEnd()
        child.WaitForExit()
        ' The child must report exactly one test run, with no errors or failures.
        Xunit.Assert.True(output.Contains("Total: 1, Errors: 0, Failed: 0"), output)
        ' The registry folder under the temporary home proves the child's writes landed there and
        ' not in the real home.
        Xunit.Assert.True(IO.Directory.Exists(IO.Path.Combine(home, ".mono", "registry")), output)
        IO.Directory.Delete(home, True)
        ' False makes the calling test return at once, because its body has already run in the
        ' child.
        Return False
    End Function

    <Xunit.Fact>
    Public Sub RegistryFunctionsWriteUnderCurrentUser()
        ' The body below runs only inside the child runner.
        If Not InTempHome("RegistryFunctionsWriteUnderCurrentUser") Then Return
        Dim path = "Software\H8Test\Settings"
        Xunit.Assert.True(CompanyContactUpdater.General.SetRegistryValue(Microsoft.Win32.RegistryHive.CurrentUser, path, "Name", "text"))
        Xunit.Assert.True(CompanyContactUpdater.General.SetRegistryValueQuietly(Microsoft.Win32.RegistryHive.CurrentUser, path, "Quiet", "q"))
        Xunit.Assert.True(CompanyContactUpdater.General.SetRegistryIntValue(Microsoft.Win32.RegistryHive.CurrentUser, path, "Count", 5))
        ' WriteRegistryIntValue writes its value the same way.
        Xunit.Assert.True(CompanyContactUpdater.General.WriteRegistryIntValue(Microsoft.Win32.RegistryHive.CurrentUser, path, "Gone", 7))
        Dim key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(path)
        Xunit.Assert.Equal("text", key.GetValue("Name"))
        Xunit.Assert.Equal("q", key.GetValue("Quiet"))
        ' GetValue returns an integer 5, so the value is stored as a number rather than as text.
        Xunit.Assert.Equal(5, key.GetValue("Count"))
        Xunit.Assert.Equal(7, key.GetValue("Gone"))
    End Sub

    <Xunit.Fact>
    Public Sub RegistryHiveFallbackAndFailures()
        If Not InTempHome("RegistryHiveFallbackAndFailures") Then Return
        ' 0 is not a defined RegistryHive member, so it acts as an unset hive.
        Dim noHive = CType(0, Microsoft.Win32.RegistryHive)
        ' Only SetRegistryValue falls back to CurrentUser for an unset hive.
        Xunit.Assert.True(CompanyContactUpdater.General.SetRegistryValue(noHive, "Software\H8Test", "Name", "text"))
        Xunit.Assert.Equal("text", Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\H8Test").GetValue("Name"))
        Xunit.Assert.False(CompanyContactUpdater.General.SetRegistryIntValue(noHive, "Software\H8Test", "Count", 1))
        Xunit.Assert.False(CompanyContactUpdater.General.WriteRegistryIntValue(noHive, "Software\H8Test", "Count", 1))
        ' The quiet setter does not fall back; with no hive it throws NullReferenceException.
        Xunit.Assert.Throws(Of NullReferenceException)(Function() CompanyContactUpdater.General.SetRegistryValueQuietly(noHive, "Software\H8Test", "Name", "x"))
        ' A value that cannot be stored: False, quietly or after the error message.
        Xunit.Assert.False(CompanyContactUpdater.General.SetRegistryValue(Microsoft.Win32.RegistryHive.CurrentUser, "Software\H8Test", "Name", Nothing, True))
        ' This queues one exit so that the error message box shown by the next call ends at once
        ' instead of waiting for a user.
        System.Windows.Forms.Application.Exit()
        Xunit.Assert.False(CompanyContactUpdater.General.SetRegistryValue(Microsoft.Win32.RegistryHive.CurrentUser, "Software\H8Test", "Name", Nothing))
        ' Neither failed write touched the earlier value.
        Xunit.Assert.Equal("text", Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\H8Test").GetValue("Name"))
    End Sub

    ''' <summary>Starts a copy of sleep under the given name and waits until it shows under that name.</summary>
    Private Shared Function StartNamed(ByVal name As String) As Process
        ' Each copy goes in its own new folder, so the file name, and with it the process name,
        ' can be exactly the name asked for.
        Dim file = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "h8proc" & Guid.NewGuid().ToString("N"))).FullName, name)
        IO.File.Copy("/bin/sleep", file)
        ' Sixty seconds is far longer than the test needs, so the process is still running when
        ' the terminate call comes.
        Dim started = Process.Start(file, "60")
        ' Waits up to 50 × 100 ms = 5 s for the name to appear. It returns either way, leaving the
        ' exit assertion to report a failure.
        For i = 1 To 50
            If Process.GetProcessesByName(name).Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return started
    End Function

    Private Shared Sub EndsIt(ByVal name As String, ByVal terminate As Action)
        Dim running = StartNamed(name)
        Try
            terminate()
            Xunit.Assert.True(running.HasExited, name)
        Finally
            ' Finally kills any copy still running and deletes its folder whether or not the
            ' assertion held.
            If Not running.HasExited Then running.Kill()
            IO.Directory.Delete(IO.Path.GetDirectoryName(running.StartInfo.FileName), True)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub TerminateFunctionsEndTheirNamedProgram()
        ' Each terminate method is paired with the one process name it ends.
        EndsIt("DalteTorMonkey", AddressOf CompanyContactUpdater.General.TerminateNamedProcesses)
        EndsIt("sfPrintUtility", AddressOf CompanyContactUpdater.General.TerminatePrintUtility)
        EndsIt("SymphonyOrder", AddressOf CompanyContactUpdater.General.TerminateSymphonyOrder)
        EndsIt("KorLMMonkey", AddressOf CompanyContactUpdater.General.TerminateKorLMMonkey)
    End Sub

    <Xunit.Fact>
    Public Sub TerminateFindsYearlyEditionsAndEndsOneInstancePerCall()
        ' A name that extends DalteTor with a number is also ended by TerminateNamedProcesses.
        EndsIt("DalteTor7", AddressOf CompanyContactUpdater.General.TerminateNamedProcesses)
        Dim first = StartNamed("sfPrintUtility")
        Dim second = StartNamed("sfPrintUtility")
        Try
            CompanyContactUpdater.General.TerminatePrintUtility()
            ' With two copies running under the same name, one call ends exactly one of them.
            Xunit.Assert.Equal(1, {first, second}.Count(Function(p) p.HasExited))
        Finally
            For Each p In {first, second}
                If Not p.HasExited Then p.Kill()
                IO.Directory.Delete(IO.Path.GetDirectoryName(p.StartInfo.FileName), True)
            Next
        End Try
    End Sub
End Class
