' Lists the print drivers installed on the machine in a grid, read from the 64-bit and 32-bit
' Version-3 driver keys under HKLM. On load the form builds one table column per readable Driver
' property, then parses the admin-set isolation groups from the registry, then walks each driver
' tree recursively. Each leaf key becomes a Driver: its INF is scanned for isolation support, its
' isolation in use is looked up against the parsed groups, and its version is compared with the
' same-named driver of the other architecture. The hashtables and the three group arrays are form
' state shared by these steps, so the groups must be parsed before any driver is read.
Imports System.Reflection
Imports Microsoft.Win32
Imports System.IO
Public Class frmMain
    ''' <summary>
    ''' Driver names in each admin-set isolation group, filled only when the registry value splits
    ''' into exactly three groups; while empty they match nothing.
    ''' </summary>
    Public arrIsoNone As String() = New String() {}
    Public arrIsoShared As String() = New String() {}
    Public arrIsoIsolated As String() = New String() {}
    Public str64bitDrivers As String = "SYSTEM\CurrentControlSet\Control\Print\Environments\Windows x64\Drivers\Version-3"
    Public str32bitDrivers As String = "SYSTEM\CurrentControlSet\Control\Print\Environments\Windows NT x86\Drivers\Version-3"

    Public oTable As New DataTable
    ''' <summary>
    ''' True only after three groups were parsed; otherwise GetCurrentIsoMode reports a detection
    ''' failure for drivers found in no group.
    ''' </summary>
    Public bActiveIsoDetection As Boolean = False
    ''' <summary>
    ''' Drivers read so far, keyed by name for each architecture and used by DriverHealthCheck; a
    ''' later driver with the same name replaces the earlier one.
    ''' </summary>
    Public ht32Drivers As New Hashtable
    Public ht64drivers As New Hashtable
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i32 As Integer = 0
        Dim i64 As Integer = 0
        ' Order matters: columns must exist before rows are added, and the groups must be parsed
        ' before ReadDriver calls GetCurrentIsoMode. Because 64-bit drivers load first,
        ' ht32Drivers is still empty while they are checked, so only 32-bit drivers can get a
        ' version mismatch message.
        setup()
        GetIsolationExplicit()
        LoadDrivers(str64bitDrivers)
        i64 = oTable.Rows.Count
        status("64-bit drivers: " & i64 & vbTab)
        LoadDrivers(str32bitDrivers)
        ' The table holds the 64-bit rows too, so the difference is the 32-bit count. For example,
        ' 40 rows after the 64-bit load and 55 after both gives 15.
        i32 = oTable.Rows.Count - i64
        status("  32-bit drivers: " & i32)
        dgvMain.Text = "rows " & oTable.Rows.Count
    End Sub
    Public Sub status(ByVal txt As String)
        ' Appends rather than replaces, so both counts end up on the one label.
        lblStatus.Text &= txt
    End Sub
    Public Sub log(ByVal strmsg As String)
        ' Each call opens log.txt beside the executable in append mode, writes one timestamped
        ' line and closes it; any failure is swallowed so logging never stops the scan.
        Dim strLogFile As String = System.Windows.Forms.Application.StartupPath & "\log.txt"
        Dim IO As StreamWriter
        Try
            IO = New StreamWriter(strLogFile, True)
            IO.WriteLine(Now & " - " & strmsg)
            IO.Close()
            IO.Dispose()
            IO = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds one column per readable Driver property, named after it, so LoadDrivers can fill cells
    ''' by property name and the grid can find columns such as infpath and DriverName. A name
    ''' containing "date" gets a DateTime column, falling back to an untyped column if that add
    ''' fails.
    ''' </summary>
    Public Sub setup()
        Dim dv As New Driver()
        Dim props() As PropertyInfo = dv.GetType.GetProperties()
        Dim prop As PropertyInfo

        For Each prop In props
            If prop.CanRead Then
                If prop.Name.ToLower.IndexOf("date") <> -1 Then
                    Try
                        Dim dt As Type = System.Type.GetType("System.DateTime")
                        oTable.Columns.Add(prop.Name, dt)
                    Catch ex As Exception
                        oTable.Columns.Add(prop.Name)
                    End Try
                Else
                    oTable.Columns.Add(prop.Name)
                End If
            End If
        Next
    End Sub


    Public Sub GetIsolationExplicit()
        Dim str As String = ""
        Dim strarr As String()
        Dim delim As String = "\"
        ' When the value is absent the default "" skips parsing, leaving all arrays empty and
        ' bActiveIsoDetection False.
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Print")
        str = key.GetValue("PrintDriverIsolationGroups", "")
        key.Close()
        If Trim(str) <> "" Then
            ' Groups are separated by a double backslash and names within a group by a single one;
            ' the separator count is the piece count minus one.
            log("double slashes found: " & (Split(str, "\\").Length - 1))
            ' More than two separators means more than three groups. Four backslashes are padded
            ' with filler, then every double backslash collapses to one, so A\\\\B becomes
            ' A\\filler\\B and splits into A, filler and B, while former two-backslash separators
            ' become single and no longer split groups.
            If Split(str, "\\").Length > 3 Then
                'too many delim found, using smart mode
                log("found abnormal delims in reg. using loose mode!")
                log("refore replace: " & str)
                str = Replace(str, "\\\\", "\\\\filler\\\\")
                str = Replace(str, "\\", "\")
                log("after replace: " & str)
                strarr = Split(str, "\\")
                delim = "\"
            Else
                'normal delim process mode
                log("using normal delim mode")
                strarr = Split(str, "\\")
                delim = "\"
            End If

            ' Exactly three groups are read as none, shared and isolated, in that order; any other
            ' count is only logged.
            If strarr.Length = 3 Then
                log("found 3 isolation modes in reg")
                bActiveIsoDetection = True
                arrIsoNone = Split(strarr(0), delim)
                log("isolation none: " & arrIsoNone.Length)
                arrIsoShared = Split(strarr(1), delim)
                log("isolation shared: " & arrIsoShared.Length)
                arrIsoIsolated = Split(strarr(2), delim)
                log("isolation isolated: " & arrIsoIsolated.Length)
            Else

                log("primary isolation modes found in registry: " & strarr.Length)
                log("debug: regkey - " & str)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches case-insensitively when a group entry contains the driver name, so a name that is
    ''' part of a longer listed name also matches. Groups are tried none, shared, isolated and the
    ''' first hit wins. With no hit the INF result decides: "YES" gives shared, anything else (No,
    ''' Unknown, Not Found in INF) gives none.
    ''' </summary>
    Public Function GetCurrentIsoMode(ByVal drv As Driver) As String
        Dim strDRVname As String = drv.DriverName
        For Each strNone As String In arrIsoNone
            If strNone.ToLower.IndexOf(strDRVname.ToLower) <> -1 Then
                Return "None - By Admin"
            End If
        Next
        For Each strShare As String In arrIsoShared
            If strShare.ToLower.IndexOf(strDRVname.ToLower) <> -1 Then
                Return "Shared - By Admin"
            End If
        Next
        For Each strIsolated As String In arrIsoIsolated
            If strIsolated.ToLower.IndexOf(strDRVname.ToLower) <> -1 Then
                Return "Isolated - By Admin"
            End If
        Next
        If bActiveIsoDetection Then
            If drv.IsolationSupport.ToLower = "yes" Then
                Return "Shared - System Default"
            Else
                Return "None - System Default"
            End If
        Else
            Return "Detection Failed Check Registry"
        End If
    End Function

    ''' <summary>
    ''' Walks the tree depth-first: a key with subkeys is only descended into, and a leaf key
    ''' becomes a row only if it has a Version value. A missing key is skipped silently.
    ''' </summary>
    Public Sub LoadDrivers(ByVal strKey As String)
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(strKey)
        If key Is Nothing Then Exit Sub
        If key.GetSubKeyNames.Length > 0 Then
            'most likely folder
            For Each skey As String In key.GetSubKeyNames
                LoadDrivers(strKey & "\" & skey)
            Next


        Else
            'most likely driver
            If key.GetValue("Version", -1) <> -1 Then
                Dim drv As Driver
                drv = ReadDriver(strKey)
                DriverHealthCheck(drv)

                Dim r As DataRow
                Try
                    r = oTable.NewRow
                    ' Each readable property is copied by late-bound call into the column of the
                    ' same name, with Nothing stored as DBNull. If any assignment throws, the
                    ' message is shown and the row is never added, because Rows.Add comes last.
                    Dim props() As PropertyInfo = drv.GetType.GetProperties()
                    Dim prop As PropertyInfo
                    For Each prop In props
                        If prop.CanRead Then
                            r.Item(prop.Name) = If(CallByName(drv, prop.Name, CallType.Get), DBNull.Value)
                        End If
                    Next
                    oTable.Rows.Add(r)

                    ' Rebinding and DoEvents after each row let the grid show rows and the form
                    ' respond while the scan runs.
                    dgvMain.DataSource = oTable
                    System.Windows.Forms.Application.DoEvents()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            End If

        End If

        key.Close()
    End Sub

    ''' <summary>
    ''' Looks up the same-named driver in the other architecture's table and, if the DriverVersion
    ''' strings differ, overwrites errormsg, replacing any INF message. A driver of unknown
    ''' architecture is never checked.
    ''' </summary>
    Public Sub DriverHealthCheck(ByRef drv As Driver)
        If drv.ProcArch.IndexOf("32") <> -1 Then
            'check 64 bit version
            If ht64drivers.ContainsKey(drv.DriverName) Then
                Dim x As Driver = ht64drivers.Item(drv.DriverName)
                If x.DriverVersion <> drv.DriverVersion Then
                    'driver versions are not in sych btwn 32/64
                    drv.errormsg = "32 ver. not match 64 ver."
                End If
            End If
        ElseIf drv.ProcArch.IndexOf("64") <> -1 Then
            If ht32Drivers.ContainsKey(drv.DriverName) Then
                Dim x As Driver = ht32Drivers.Item(drv.DriverName)
                If x.DriverVersion <> drv.DriverVersion Then
                    'driver versions are not in sych btwn 32/64
                    drv.errormsg = "64 ver. not match 32 ver."
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a Driver from one leaf key. DriverName must be set before infpath, because the
    ''' infpath setter already scans the INF and logs the name; the explicit scan below runs it a
    ''' second time. The driver is stored in its architecture's table before the health check in
    ''' LoadDrivers.
    ''' </summary>
    Public Function ReadDriver(ByVal strkey As String) As Driver
        Dim ver As Driver = New Driver
        Dim k As RegistryKey = Registry.LocalMachine.OpenSubKey(strkey)
        ver.DriverName = GetLastName(strkey)
        ' A missing value becomes "-1", but a missing InfPath becomes "" so it reports "NO INF Key",
        ' and a missing DriverDate becomes Nothing, an empty cell of the date column.
        ver.ConfigFile = k.GetValue("Configuration File", "-1")
        ver.URL = k.GetValue("OEM URL", "-1")
        ver.PrintProcessor = k.GetValue("Print Processor", "-1")
        ver.infpath = k.GetValue("InfPath", "")
        ver.DriverVersion = k.GetValue("DriverVersion", "-1")

        ver.WinDrvVersion = k.GetValue("Version", "-1")
        ver.DataFile = k.GetValue("Data File", "-1")
        ver.DriverDate = k.GetValue("DriverDate", Nothing)
        ver.ProcArch = DriverArch(strkey)
        If ver.ProcArch.IndexOf("32") <> -1 Then
            ht32Drivers.Item(ver.DriverName) = ver
        ElseIf ver.ProcArch.IndexOf("64") <> -1 Then
            ht64drivers.Item(ver.DriverName) = ver
        End If
        ver.GetIsolationSupportFromInf()
        ' Must follow the INF scan, since the fallback reads IsolationSupport.
        ver.IsolationInUse = GetCurrentIsoMode(ver)
        k.Close()
        Return ver
    End Function




    ''' <summary>
    ''' Judged from the key path only; x86 is tested first, so a path containing both is reported as
    ''' 32-bit.
    ''' </summary>
    Public Function DriverArch(ByVal strkey As String) As String
        If strkey.ToLower.IndexOf("x86") <> -1 Then
            Return "32-BIT"
        ElseIf strkey.ToLower.IndexOf("x64") <> -1 Then
            Return "64-BIT"
        Else
            Return "unknown"
        End If
    End Function

    ''' <summary>
    ''' Returns the last path segment; a trailing backslash leaves an empty last piece, so for
    ''' Drivers\Version-3\Foo\ it returns Foo.
    ''' </summary>
    Public Function GetLastName(ByVal strval As String) As String
        Dim sarr() As String = strval.Split("\")
        Dim t As String = sarr(sarr.Length - 1)
        If t = "" Then
            t = sarr(sarr.Length - 2)
        End If
        Return t
    End Function

    Private Sub dgvMain_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgvMain.DoubleClick
        Try
            ' The column name comes from the Driver property; with no current row the exception is
            ' caught and shown.
            Dim strInfPath As String = dgvMain.Item("infpath", dgvMain.CurrentRow.Index).Value
            If File.Exists(strInfPath) Then
                System.Diagnostics.Process.Start(strInfPath)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLog.Click
        Try
            ' Opens the log with its associated program; any error is ignored.
            System.Diagnostics.Process.Start(System.Windows.Forms.Application.StartupPath & "\log.txt")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtbxFilter_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtbxFilter.TextChanged
        ' Shows rows whose DriverName contains the trimmed filter case-insensitively; an empty
        ' filter shows every row, since IndexOf of an empty string is 0. A row that throws keeps
        ' its visibility.
        For Each row As DataGridViewRow In dgvMain.Rows
            Try
                If dgvMain.Item("DriverName", row.Index).Value.ToString.ToLower.IndexOf(Trim(txtbxFilter.Text.ToLower)) <> -1 Then
                    row.Visible = True
                Else
                    row.Visible = False
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub
End Class

''' <summary>
''' One print driver's data: its readable properties define the table columns and their order, and
''' their values fill one row. Setting infpath runs the INF scan.
''' </summary>
Public Class Driver
    Private _infpath As String
    Property DriverVersion As String
    Property DriverDate As String
    Property URL As String
    Property infpath As String
        Set(ByVal value As String)
            _infpath = value
            GetIsolationSupportFromInf()
        End Set
        Get
            Return _infpath
        End Get
    End Property
    Property DriverName As String
    Property ProcArch As String
    Property WinDrvVersion As String 'win server version
    Property DataFile As String
    Property ConfigFile As String
    Property PrintProcessor As String
    Property IsolationSupport As String
    Property IsolationInUse As String
    Property errormsg As String
    ''' <summary>
    ''' Takes the first INF line containing driverisolation that also has a 2 or a 0. The 2 is
    ''' tested first, so DriverIsolation=2 gives YES and a line with both digits also gives YES;
    ''' lines with neither digit are skipped. Without an INF path or file it sets errormsg and
    ''' Unknown.
    ''' </summary>
    Public Sub GetIsolationSupportFromInf()
        If Trim(infpath) = "" Then
            'no inf defined
            errormsg = "NO INF Key"
            Me._IsolationSupport = "Unknown"
            Exit Sub
        End If

        If Not File.Exists(infpath) Then
            errormsg = "Inf Missing From Disk"
            Me._IsolationSupport = "Unknown"
            Exit Sub
        End If
        Try
            Dim str As String
            ' Kept when no matching line is found, and tested below to log the not-found case.
            Me._IsolationSupport = "Not Found in INF"
            Dim IO As StreamReader
            IO = New StreamReader(Me._infpath)
            While IO.Peek <> -1
                str = IO.ReadLine
                str = str.ToLower
                If str.IndexOf("driverisolation") <> -1 Then
                    If str.IndexOf("2") <> -1 Then
                        Me._IsolationSupport = "YES"
                        ' Logs through the default form instance.
                        My.Forms.frmMain.log("driver: " & Me._DriverName & ", isolation: 2")
                        Exit While
                    ElseIf str.IndexOf("0") <> -1 Then
                        Me._IsolationSupport = "No"
                        My.Forms.frmMain.log("driver: " & Me._DriverName & ", isolation: 0")
                        Exit While
                    End If
                End If
            End While
            If Me._IsolationSupport = "Not Found in INF" Then My.Forms.frmMain.log("driver: " & Me._DriverName & ", isolation: unknown")
            IO.Close()
            IO.Dispose()
            IO = Nothing
        Catch ex As Exception
            ' A read failure keeps whatever IsolationSupport was set before it.
            errormsg = "err: " & ex.Message
        End Try

    End Sub


End Class
