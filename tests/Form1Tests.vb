Imports System.Reflection

''' <summary>
''' Each test starts Form1 on a fresh layout made by the 1C stand-in (stubs/1cv8.sh).
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Message text Form1 must show when its profile or starter file is absent; J1 expects it once
    ''' for each form it opens.
    ''' </summary>
    Private Const NotInstalled As String = "1С:Предприятие 8 не установлено на данном компьютере"
    ''' <summary>
    ''' Message text expected when a cache folder is cleared after it has been removed from disk.
    ''' </summary>
    Private Const Gone As String = "Ошибка! Директория с кешем не существует или была удалена вручную"
    ' ID of the first base, Бухгалтерия
    Private Const Id As String = "0a1b2c3d-0000-4000-8000-000000000001"
    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with the GUID in "N" form
    ''' (32 hex digits, no dashes), so runs never share a layout; Dispose deletes it.
    ''' </summary>
    Private ReadOnly root As String = Path.GetTempPath() & "1cc-" & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Text of every modal box Answer closes, in closing order; tests compare the whole list, so an
    ''' unexpected box fails the assertion.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)
    ''' <summary>
    ''' Set only by J2; when set, Dispose kills it and waits until no 1cv8 process is left.
    ''' </summary>
    Private client As Process
    ''' <summary>
    ''' Ticks are dispatched by whichever message loop is running, including a modal box's own loop,
    ''' so Answer still runs while a test is blocked inside a box.
    ''' </summary>
    Private WithEvents answering As New Timer With {.Interval = 50}

    Public Sub New()
        ' The stand-in prints: export APPDATA=... LOCALAPPDATA=... TEMP=... USERPROFILE=...
        For Each pair In Stub(root).Substring(7).Split(" "c)
            ' Substring(7) drops the seven characters of "export ", and each NAME=VALUE pair is
            ' set for this process, so Form1, which runs in-process, finds its folders under root.
            Environment.SetEnvironmentVariable(pair.Split("="c)(0), pair.Split("="c)(1))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the timer first keeps Answer from running during teardown.
        answering.Dispose()
        If client IsNot Nothing Then
            ' The client was started from root/client, so it is killed and awaited before the tree
            ' below is deleted.
            client.Kill()
            ' The client is not this process's child: it is gone once whoever adopted it reaps it.
            Threading.SpinWait.SpinUntil(Function() Process.GetProcessesByName("1cv8").Length = 0, 10000)
        End If
        ' Deleted last, once the client no longer runs from it; recursive, so every folder the
        ' script made goes too.
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Runs 1cv8.sh from the test output folder through bash, with args appended after a space, and
    ''' returns its trimmed output: with root it builds the layout and prints the environment line,
    ''' with "run" it prints the ID of the process it starts.
    ''' </summary>
    Private Shared Function Stub(ParamArray args() As String) As String
        Dim info As New ProcessStartInfo("bash", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "1cv8.sh ") & String.Join(" ", args)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            ' Reading all output before WaitForExit prevents a deadlock in which the script blocks
            ' on a full pipe while this side waits for it to exit.
            Dim output = p.StandardOutput.ReadToEnd().Trim()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>Records and closes each message box, since they are modal.</summary>
    Private Sub Answer() Handles answering.Tick
        ' ToList takes a snapshot, because Close changes OpenForms during the loop; only modal
        ' forms are taken, so Form1, shown modelessly, stays open.
        For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Modal).ToList()
            ' The box type must declare a non-public instance field named msgbox_text; its value
            ' is read by reflection.
            messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
            box.Close()
        Next
    End Sub

    ''' <summary>Shows Form1 as the program's start does, which runs Form1_Load.</summary>
    Private Function Open() As Form1
        Dim form As New Form1()
        ' The timer starts before Show because Form1_Load may open a box during Show, and Show
        ' returns only after that box is answered.
        answering.Start()
        form.Show()
        Return form
    End Function

    Private Shared Function Rows(form As Form1) As String()
        ' Each item reads "[tags]  name"; the order matches the list's display.
        Return form.BaseListBox1.Items.Cast(Of String)().ToArray()
    End Function

    ''' <summary>
    ''' For example, Cache("Local") gives root &amp; "/Local/1C/1cv8/" &amp; Id, and
    ''' Cache("Roaming", "1Cv82") gives the fallback profile's folder.
    ''' </summary>
    Private Function Cache(kind As String, Optional version As String = "1cv8") As String
        Return root & "/" & kind & "/1C/" & version & "/" & Id
    End Function

    <Fact>
    Public Sub J1_WithoutProfileOrStarterFileItSaysNotInstalledAndEnds()
        Dim forms As New List(Of Form1)
        ' The loop restores nothing, so the first form opens without the profile and the second
        ' without both files.
        For Each missing In {"/Roaming/1C/1cv8/1cv8strt.pfl", "/Roaming/1C/1CEStart/ibases.v8i"}
            File.Delete(root & missing)
            forms.Add(Open())
            ' Application.Exit posts a quit message, which would end the next message box's loop.
            Application.DoEvents()
        Next
        Assert.Equal({NotInstalled, NotInstalled}, messages)
        ' Both forms must end hidden after their message.
        Assert.False(forms(0).Visible Or forms(1).Visible)
    End Sub

    <Fact>
    Public Sub J2_RunningClientGivesRestrictedMode()
        client = Process.GetProcessById(CInt(Stub("run", root & "/client")))
        Dim form = Open()
        Assert.Equal({"Внимание! На вашем компьютере запущена одна или несколько программ 1С:Предприятие. Приложение будет работать в ограниченном режиме."}, messages)
        ' Compared with J3, a running client turns LCK and CDN into RUN, and the server base's OK
        ' into RUN as well, while the OK and ERR of file bases stay.
        Assert.Equal({"[OK]  Бухгалтерия", "[RUN]  Locked", "[RUN]  Backup", "[LAN, OK]  Share", "[LAN, RUN]  ShareLocked", "[SRV, RUN]  Server", "[ERR]  Missing"}, Rows(form))
        ' Rows 1, 2 and 5 are the RUN rows; each must show its warning in DimGray with every base
        ' button off.
        For Each selected In {(1, "ИБ возможно запущена, операции с ней невозможны."),
                              (2, "Выполняется резервное копирование ИБ, операции с ней невозможны."),
                              (5, "Серверная ИБ возможно запущена, операции с ней невозможны.")}
            form.BaseListBox1.SelectedIndex = selected.Item1
            Assert.Equal(selected.Item2, form.Label1.Text)
            Assert.Equal(Drawing.Color.DimGray, form.Label1.ForeColor)
            Assert.False(form.Button1.Enabled Or form.Button2.Enabled Or form.Button3.Enabled Or form.Button4.Visible)
        Next
        ' The running client's temporary folders stay.
        Assert.False(form.Button5.Enabled)
    End Sub

    <Fact>
    Public Sub J3_ListsEachBaseWithItsState()
        Assert.Equal({"[OK]  Бухгалтерия", "[LCK]  Locked", "[CDN]  Backup", "[LAN, OK]  Share", "[LAN, LCK]  ShareLocked", "[SRV, OK]  Server", "[ERR]  Missing"}, Rows(Open()))
        Assert.Empty(messages)
        ' Entries of three lines each, shorter than the stand-in's eleven, all fit in the list.
        File.WriteAllLines(root & "/Roaming/1C/1CEStart/ibases.v8i", {"A", "B", "C"}.SelectMany(Function(name) {"[" & name & "]", "Connect=Srvr=""host"";Ref=""" & name & """;", "ID=" & name}))
        ' A Connect line with Srvr= makes a server base, and rows keep the order of the file.
        Assert.Equal({"[SRV, OK]  A", "[SRV, OK]  B", "[SRV, OK]  C"}, Rows(Open()))
    End Sub

    <Fact>
    Public Sub J4_SelectingABaseShowsItsPathAndTheButtonsItAllows()
        Dim form = Open()
        form.BaseListBox1.SelectedIndex = 0
        ' The path appears Windows-style: root with its slashes turned into backslashes, followed
        ' by \bases\ and the name.
        Assert.Equal(root.Replace("/", "\") & "\bases\Бухгалтерия", form.Label1.Text)
        Assert.Equal({True, True, True, False}, {form.Button1.Enabled, form.Button2.Enabled, form.Button3.Enabled, form.Button4.Visible})
        ' The server base has only its local cache folder.
        form.BaseListBox1.SelectedIndex = 5
        Assert.Equal("Серверная ИБ", form.Label1.Text)
        ' Only Button2, the configuration cache, is on, matching the single local folder.
        Assert.Equal({False, True, False, False}, {form.Button1.Enabled, form.Button2.Enabled, form.Button3.Enabled, form.Button4.Visible})
        form.BaseListBox1.SelectedIndex = 1
        Assert.Equal("Информационная база заблокирована!", form.Label1.Text)
        Assert.Equal(Drawing.Color.DarkRed, form.Label1.ForeColor)
        Assert.True(form.Button4.Visible)
        ' With nothing selected, no base is shown and no button is on.
        form.BaseListBox1.SelectedIndex = -1
        Assert.Equal({"", False, False, False, False}, {form.Label1.Text, form.Button1.Enabled, form.Button2.Enabled, form.Button3.Enabled, form.Button4.Visible})
    End Sub

    ''' <summary>Button1 clears the infobase cache (J5), Button2 the configuration cache (J6), Button3 both (J7).</summary>
    <Theory>
    <InlineData(1, True, False)>
    <InlineData(2, False, True)>
    <InlineData(3, True, True)>
    Public Sub J5_J6_J7_ClearingACacheDeletesItsFoldersAndTheirButtons(button As Integer, roaming As Boolean, local As Boolean)
        Dim form = Open()
        form.BaseListBox1.SelectedIndex = 0
        ' Buttons are found by name in form.Controls, so they must be direct children of the form;
        ' for example, 3 gives Button3, which removes both folders.
        CType(form.Controls("Button" & button), Button).PerformClick()
        Assert.Equal({Not roaming, Not local}, {Directory.Exists(Cache("Roaming")), Directory.Exists(Cache("Local"))})
        ' Selecting the base again makes the buttons follow the folders now on disk, so each
        ' cleared cache's button must be off.
        form.BaseListBox1.SelectedIndex = 0
        Assert.Equal({Not roaming, Not local, False}, {form.Button1.Enabled, form.Button2.Enabled, form.Button3.Enabled})
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub J8_UnlockDeletesLockAndBackupFiles()
        ' A .cdn file beside the lock must be removed by the same unlock click.
        File.Create(root & "/bases/Locked/1Cv8.cdn").Close()
        Dim form = Open()
        form.BaseListBox1.SelectedIndex = 1
        form.Button4.PerformClick()
        Assert.Equal({"1Cv8.1CD"}, Directory.GetFiles(root & "/bases/Locked").Select(AddressOf Path.GetFileName))
        ' The row is refreshed in place to OK, without reopening the form.
        Assert.Equal("[OK]  Locked", Rows(form)(1))
        Assert.False(form.Button4.Visible)
    End Sub

    <Fact>
    Public Sub J9_ClearTemporaryFilesKeepsOtherFolders()
        Dim form = Open()
        form.Button5.PerformClick()
        ' The expected path is built the same way GetDirectories builds it from the root string.
        Assert.Equal({root & "/Temp/other"}, Directory.GetDirectories(root & "/Temp"))
        Assert.Equal({"Временные файлы успешно очищены"}, messages)
    End Sub

    <Fact>
    Public Sub J10_LinkIsMarkedVisitedAndAFailureIsReported()
        Dim link = Open().LinkLabel1
        ' OnLinkClicked is protected, so it is invoked by reflection to raise LinkClicked for the
        ' first link, as a user click would.
        Dim onLinkClicked = GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance)
        onLinkClicked.Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
        Assert.True(link.LinkVisited)
        Assert.Equal({"Unable to open link that was clicked."}, messages)
    End Sub

    <Fact>
    Public Sub SelectionPutsMissingBaseFirstAndFailedBackupBeforeLock()
        ' With a .cdn file next to the lock, the row shows CDN rather than LCK.
        File.Create(root & "/bases/Locked/1Cv8.cdn").Close()
        Dim form = Open()
        Assert.Equal("[CDN]  Locked", Rows(form)(1))
        ' The missing base has both cache folders, yet no button.
        form.BaseListBox1.SelectedIndex = 6
        Assert.Equal("Информационная база не существует!", form.Label1.Text)
        Assert.False(form.Button1.Enabled Or form.Button2.Enabled Or form.Button3.Enabled Or form.Button4.Visible)
        form.BaseListBox1.SelectedIndex = 1
        Assert.Equal("Сбой резервного копирования!", form.Label1.Text)
        Assert.True(form.Button4.Visible)
    End Sub

    <Fact>
    Public Sub ClearingACacheFolderThatIsGoneSaysSo()
        Dim form = Open()
        form.BaseListBox1.SelectedIndex = 0
        Directory.Delete(Cache("Roaming"), True)
        ' Button3 must still remove the local folder although the roaming one is gone.
        form.Button3.PerformClick()
        Assert.False(Directory.Exists(Cache("Local")))
        form.BaseListBox1.SelectedIndex = 0
        form.Button1.PerformClick()
        ' Together the two clicks must report the missing folder exactly twice.
        Assert.Equal({Gone, Gone}, messages)
    End Sub

    <Fact>
    Public Sub ProfileOf1Cv82IsUsedWhen1cv8IsMissing()
        For Each kind In {"Roaming", "Local"}
            ' Renaming both profile folders makes Form1 fall back to 1Cv82, and Cache with that
            ' version points at the moved folders.
            Directory.Move(root & "/" & kind & "/1C/1cv8", root & "/" & kind & "/1C/1Cv82")
        Next
        Dim form = Open()
        form.BaseListBox1.SelectedIndex = 0
        form.Button3.PerformClick()
        Assert.False(Directory.Exists(Cache("Roaming", "1Cv82")) Or Directory.Exists(Cache("Local", "1Cv82")))
        Assert.Empty(messages)
    End Sub

End Class
