''' <summary>
''' Drives frmMain as the program does: created, shown (which runs its Load) and used through its
''' controls. Each test writes the registry keys and INF files it needs into the registry folder
''' that MONO_REGISTRY_PATH names, and removes them.
''' </summary>
Public Class FrmMainTests
    Implements IDisposable

    ''' <summary>
    ''' Registry path that SetGroups writes PrintDriverIsolationGroups under. X64 and X86 end in a
    ''' backslash, so appending a driver name gives that driver's subkey.
    ''' </summary>
    Const PrintKey As String = "SYSTEM\CurrentControlSet\Control\Print"
    Const X64 As String = PrintKey & "\Environments\Windows x64\Drivers\Version-3\"
    Const X86 As String = PrintKey & "\Environments\Windows NT x86\Drivers\Version-3\"
    ''' <summary>
    ''' xUnit builds a fresh instance for each test, so every test gets its own random INF folder,
    ''' and Dispose removes it with everything in it.
    ''' </summary>
    Private ReadOnly infDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private form As frmMain

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then form.Dispose()
        ' Passing False means no exception is thrown if no test created the SYSTEM tree. Removing
        ' it clears every driver and group key the test wrote.
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM", False)
        Directory.Delete(infDir, True)
    End Sub

    Private Sub SetGroups(ByVal value As String)
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(PrintKey)
            ' VB strings have no escapes, so "x\\y\\z" stores two literal backslashes between
            ' names. The form's log reports that value as 3 isolation modes.
            k.SetValue("PrintDriverIsolationGroups", value)
        End Using
    End Sub

    ''' <summary>
    ''' An inf of Nothing writes no InfPath; "" names an INF that is not on disk.
    ''' </summary>
    Private Sub AddDriver(ByVal env As String, ByVal name As String, Optional ByVal version As String = "1.0", Optional ByVal inf As String = Nothing)
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(env & name)
            k.SetValue("Version", 3)
            k.SetValue("DriverVersion", version)
            k.SetValue("DriverDate", "01/31/2020")
            If inf IsNot Nothing Then
                ' InfPath is set whenever inf is not Nothing, but the file is written only for
                ' non-empty text. Passing "" therefore leaves InfPath pointing at a missing file.
                Dim infFile As String = Path.Combine(infDir, name & ".inf")
                k.SetValue("InfPath", infFile)
                If inf <> "" Then File.WriteAllText(infFile, inf)
            End If
        End Using
    End Sub

    Private Sub LoadForm()
        ' Show runs the form's Load, which reads the registry, so every SetGroups and AddDriver
        ' call must come before LoadForm.
        form = New frmMain
        form.Show()
    End Sub

    ''' <summary>
    ''' The given columns of a driver's row, joined by "|".
    ''' </summary>
    Private Function Cells(ByVal arch As String, ByVal name As String, ByVal ParamArray columns As String()) As String
        ' The filter is built by concatenation, so names must not contain a single quote. Indexing
        ' with (0) throws if no row matches.
        Dim r As DataRow = form.oTable.Select("ProcArch = '" & arch & "' AND DriverName = '" & name & "'")(0)
        ' A DBNull cell gives "" here, which is why expected strings such as "YES|Shared - System
        ' Default|" end with an empty errormsg.
        Return String.Join("|", columns.Select(Function(c) r(c).ToString))
    End Function

    <Fact>
    Public Sub StartsWithMainFormThatLoads()
        SetGroups("x\\y\\z")
        Dim exe As String = GetType(frmMain).Assembly.Location
        Dim logFile As String = Path.Combine(Path.GetDirectoryName(exe), "log.txt")
        ' Deleting the old log first stops a stale file from satisfying the wait below.
        File.Delete(logFile)
        Using app As Process = Process.Start("mono", """" & exe & """")
            Dim deadline As Date = Now.AddSeconds(60)
            ' Polls every 100 ms for up to 60 seconds. It stops early if the process exits or the
            ' log gains the line.
            Do Until app.HasExited OrElse Now > deadline OrElse (File.Exists(logFile) AndAlso File.ReadAllText(logFile).Contains("found 3 isolation modes in reg"))
                Threading.Thread.Sleep(100)
            Loop
            ' If the process is still alive, the main form loaded rather than crashed. It is
            ' killed because the form never closes by itself.
            Assert.False(app.HasExited)
            app.Kill()
        End Using
        ' If the deadline passed without the line appearing, the test fails here.
        Assert.Contains("found 3 isolation modes in reg", File.ReadAllText(logFile))
    End Sub

    <Fact>
    Public Sub ListsDrivers64BitFirstAndCountsThem()
        SetGroups("a\\b\\c")
        AddDriver(X86, "charlie")
        AddDriver(X64, "alpha")
        AddDriver(X64, "bravo")
        ' The key with only DriverVersion is expected to be left out, while the one with only
        ' Version is listed. This shows listing depends on Version, not on DriverDate.
        Registry.LocalMachine.CreateSubKey(X64 & "no version").SetValue("DriverVersion", "1.0")
        Registry.LocalMachine.CreateSubKey(X64 & "no date").SetValue("Version", 3)
        LoadForm()
        Dim listed = (From r As DataRow In form.oTable.Rows Select CStr(r("ProcArch")) & " " & CStr(r("DriverName"))).ToList
        ' Order among 64-bit rows is not asserted, only that all of them come before the 32-bit
        ' rows.
        Assert.Equal({"64-BIT alpha", "64-BIT bravo", "64-BIT no date"}, listed.Take(3).OrderBy(Function(s) s))
        Assert.Equal({"32-BIT charlie"}, listed.Skip(3))
        Assert.Equal("64-bit drivers: 3" & vbTab & "  32-bit drivers: 1", form.Controls("lblStatus").Text)
    End Sub

    ''' <summary>
    ''' Rows: three groups (the job), loose mode, a count that leaves detection failed, and the
    ''' first group checked winning over a later exact entry.
    ''' </summary>
    <Theory>
    <InlineData("alpha\\bravo\\charlie", "None - By Admin", "Shared - By Admin", "Isolated - By Admin")>
    <InlineData("alpha\\bravo\\\\charlie", "None - By Admin", "None - By Admin", "Isolated - By Admin")>
    <InlineData("alpha\\bravo", "Detection Failed Check Registry", "Detection Failed Check Registry", "Detection Failed Check Registry")>
    <InlineData("charlie bravo\\alpha\\bravo", "Shared - By Admin", "None - By Admin", "None - By Admin")>
    Public Sub SetsIsolationInUseFromAdminGroups(ByVal groups As String, ByVal alpha As String, ByVal bravo As String, ByVal charlie As String)
        SetGroups(groups)
        AddDriver(X64, "alpha")
        AddDriver(X64, "bravo")
        AddDriver(X64, "charlie")
        LoadForm()
        Assert.Equal({alpha, bravo, charlie}, {"alpha", "bravo", "charlie"}.Select(Function(n) Cells("64-BIT", n, "IsolationInUse")))
    End Sub

    ''' <summary>
    ''' The INF's DriverIsolation (a line naming it without a value is passed over) and the system
    ''' default that follows for drivers no group lists; then no InfPath and an INF not on disk.
    ''' </summary>
    <Fact>
    Public Sub ReadsIsolationSupportFromInf()
        SetGroups("x\\y\\z")
        AddDriver(X64, "yes", inf:="[DriverInfo]" & vbCrLf & "DriverIsolation=2")
        AddDriver(X64, "no", inf:="; DriverIsolation follows" & vbCrLf & "DriverIsolation=0")
        AddDriver(X64, "neither", inf:="[Version]")
        AddDriver(X64, "noinf")
        AddDriver(X64, "lost", inf:="")
        LoadForm()
        ' The group value names none of these drivers, so IsolationInUse falls back to the system
        ' default: Shared for DriverIsolation=2, None otherwise.
        Assert.Equal({"YES|Shared - System Default|", "No|None - System Default|", "Not Found in INF|None - System Default|",
                      "Unknown|None - System Default|NO INF Key", "Unknown|None - System Default|Inf Missing From Disk"},
                     {"yes", "no", "neither", "noinf", "lost"}.Select(Function(n) Cells("64-BIT", n, "IsolationSupport", "IsolationInUse", "errormsg")))
    End Sub

    <Fact>
    Public Sub Flags32BitDriverWhoseVersionDiffersFrom64Bit()
        SetGroups("x\\y\\z")
        AddDriver(X64, "alpha", "2.0")
        AddDriver(X86, "alpha", "1.0")
        AddDriver(X64, "bravo", "1.0")
        AddDriver(X86, "bravo", "1.0")
        LoadForm()
        ' alpha has no INF either, yet shows only the version message. The mismatch message
        ' therefore replaces "NO INF Key" in errormsg.
        Assert.Equal({"32 ver. not match 64 ver.", "NO INF Key"}, {"alpha", "bravo"}.Select(Function(n) Cells("32-BIT", n, "errormsg")))
    End Sub

    <Fact>
    Public Sub FilterHidesEveryNonMatchingRowAndEmptyFilterShowsAll()
        SetGroups("x\\y\\z")
        For i As Integer = 0 To 59
            ' Alternating names give 30 rows that match "alpha" and 30 that don't.
            AddDriver(X64, If(i Mod 2 = 0, "alpha ", "beta ") & i)
        Next
        LoadForm()
        Dim grid As DataGridView = form.Controls("dgvMain")
        ' The new-row placeholder and the row holding the current cell are left out, since a
        ' DataGridView cannot hide the current row.
        Dim rows = (From r As DataGridViewRow In grid.Rows Where Not r.IsNewRow AndAlso r.Index <> grid.CurrentCell.RowIndex).ToList
        ' Setting Text raises TextChanged at once, so visibility can be checked on the next line.
        form.Controls("txtbxFilter").Text = "alpha"
        Assert.All(rows, Sub(r) Assert.Equal(r.Cells("DriverName").Value.ToString.StartsWith("alpha"), r.Visible))
        form.Controls("txtbxFilter").Text = ""
        Assert.All(rows, Sub(r) Assert.True(r.Visible))
    End Sub

    <Fact>
    Public Sub LogsIsolationBesideExecutableWithoutUnknownAfterFoundValue()
        ' Unlike the separate-process test, the form runs in the test host here, so the log lands
        ' beside the test host's startup path.
        Dim logFile As String = Path.Combine(Application.StartupPath, "log.txt")
        File.Delete(logFile)
        SetGroups("x\\y\\z")
        AddDriver(X64, "alpha", inf:="DriverIsolation=2")
        LoadForm()
        Dim logText As String = File.ReadAllText(logFile)
        Assert.Contains("found 3 isolation modes in reg", logText)
        Assert.Contains("driver: alpha, isolation: 2", logText)
        ' Once the INF gives a value, no "unknown" line may be logged for the same driver.
        Assert.DoesNotContain("driver: alpha, isolation: unknown", logText)
    End Sub
End Class
