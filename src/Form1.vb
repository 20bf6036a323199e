' Reads the current user's ibases.v8i list of infobases and records each base's connection kind,
' path, cache folders and marker files. It lets the user delete a base's caches, its lock and
' backup marker files, or leftover temp folders. Form1_Load fills the shared ibases table once and
' sets Start if a 1cv8, 1cv8c or 1cv8s process is running. UpdateListbox renders that table into
' BaseListBox1 in the same order, so the list index kept in slb is also the ibases column of that
' base. The selection handler reads that column to pick a status text and the enabled buttons.
' Each button handler changes files on disk, patches the matching ibases cell and redraws the list
' without rescanning.
Imports System.IO

Public Class Form1

    'Datatypes
    Public ibases(,) As Object
    ''' <summary>
    ''' True when any of the three client process names was running at load. It is never rechecked,
    ''' so it gates lock and cache actions for the whole session.
    ''' </summary>
    Public Start As Boolean
    ''' <summary>
    ''' An OS major version of 5 selects the older Local Settings profile path for the local cache
    ''' root.
    ''' </summary>
    Public NT5 As Boolean
    ''' <summary>
    ''' Both cache roots end in the version folder plus a backslash, so a base's folder name can be
    ''' appended directly.
    ''' </summary>
    Public local1cv8 As String
    Public roaming1cv8 As String

    ''' <summary>
    ''' Number of parsed bases and the loop bound used by UpdateListbox.
    ''' </summary>
    Public basecount As Integer
    ''' <summary>
    ''' Selected list index, doubling as the ibases column of the selected base.
    ''' </summary>
    Public slb As Integer
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Program Version = 1.0.4.41
        If Environment.OSVersion.Version.Major = 5 Then
            NT5 = True
        Else
            NT5 = False
        End If

        ' A missing list file ends the program: Application.Exit queues shutdown and Exit Sub
        ' skips the rest of the load.
        Dim v8i_path As String = Environ("APPDATA") & "\1C\1CEStart\ibases.v8i"
        If System.IO.File.Exists(v8i_path) = False Then
            MsgBox("1С:Предприятие 8 не установлено на данном компьютере")

            Application.Exit()
            Exit Sub
        End If

        'Preparing the pathways
        Dim APPDATA As String = Environ("APPDATA") & "\1C\1cv8\1cv8strt.pfl"
        Dim version As String
        Dim APPDATA2 As String = Environ("APPDATA") & "\1C\1Cv82\1cv8strt.pfl"

        ' The first profile folder found wins, so when both exist the 1cv8 folder feeds both cache
        ' roots.
        If System.IO.File.Exists(APPDATA) = True Then
            version = "1cv8\"
        ElseIf System.IO.File.Exists(APPDATA2) = True Then
            version = "1Cv82\"
        Else
            MsgBox("1С:Предприятие 8 не установлено на данном компьютере")

            Application.Exit()
            Exit Sub
        End If

        If NT5 = False Then
            local1cv8 = Environ("LOCALAPPDATA") & "\1C\" & version
        Else
            local1cv8 = Environ("USERPROFILE") & "\Local Settings\Application Data\1C\" & version
        End If
        roaming1cv8 = Environ("APPDATA") & "\1C\" & version

        'Lockout mode
        Start = False
        ' A single running process under any of the three names is enough to set Start.
        If Not Process.GetProcessesByName("1cv8s").Length = 0 Then
            Start = True
        End If
        If Not Process.GetProcessesByName("1cv8c").Length = 0 Then
            Start = True
        End If
        If Not Process.GetProcessesByName("1cv8").Length = 0 Then
            Start = True
        End If

        If Start Then
            MsgBox("Внимание! На вашем компьютере запущена одна или несколько программ 1С:Предприятие. Приложение будет работать в ограниченном режиме.")
            ' Temp cleanup stays disabled for the whole session when clients were running at load.
            Button5.Enabled = False
        End If

        'Building an array
        Dim line As String
        Dim a, b, c As Integer
        Dim count As Integer = 0
        Dim ibname, im, catalogs, catalog, infobase, lockfile, cdnfile, lan As String
        Dim processpath As String
        ' The parser assumes each [name] header is followed directly by its connection line and
        ' then by the line holding the cache folder name. a tracks the current line's index so the
        ' loop can look ahead to both.
        Dim lines() As String = IO.File.ReadAllLines(v8i_path, System.Text.Encoding.UTF8)
        ' Each entry starts on a line of its own, so there are no more entries than lines. The
        ' array is trimmed to the real count after the loop.
        ReDim ibases(8, lines.Length)
        a = 0
        For Each line In lines
            If Strings.Left(line, 1) = "[" Then '[Сотрудники]
                c = Len(line)
                ' Strips the brackets: for "[Staff]", c is 7 and Mid(line, 2, 5) yields "Staff".
                ibname = Mid(line, 2, c - 2)
                b = a + 1
                im = lines(b) 'Connect="File="C:\temp\Сотрудники"
                c = Len(im)
                ' The eight characters "Connect=" are skipped, so position 9 starts the
                ' four-letter connection kind; anything other than "File" is treated as a server
                ' base.
                infobase = Mid(im, 9, 4)
                If infobase = "File" Then
                    ' Position 15 is just past Connect=File=". For Connect=File="C:\temp\Staff";
                    ' catalogs becomes C:\temp\Staff"; and dropping its last two characters leaves
                    ' C:\temp\Staff.
                    catalogs = Mid(im, 15, c)
                    c = Len(catalogs)
                    processpath = Strings.Left(catalogs, c - 2)
                    ' The first two characters are compared with "\\" to mark a UNC network path
                    ' as LAN.
                    catalog = Strings.Left(processpath, 2)
                    ' Without the 1Cv8.1CD database file both marker flags become ERROR, which
                    ' later outranks every other status.
                    If File.Exists(processpath & "\1Cv8.1CD") = False Then
                        lockfile = "ERROR"
                        cdnfile = "ERROR"
                    Else
                        ' A 1Cv8.1CL file marks the base as locked, and a 1Cv8.cdn file marks it
                        ' as under backup.
                        If File.Exists(processpath & "\1Cv8.1CL") = True Then
                            lockfile = "True"
                        Else
                            lockfile = "False"
                        End If
                        If File.Exists(processpath & "\1Cv8.cdn") = True Then
                            cdnfile = "True"
                        Else
                            cdnfile = "False"
                        End If
                        If catalog = "\\" Then
                            lan = "True"
                        Else
                            lan = "False"
                        End If
                    End If
                Else
                    ' Server bases get SRV in every file flag, so later checks can recognise them
                    ' without testing infobase.
                    infobase = "Server"
                    processpath = "none"
                    lockfile = "SRV"
                    cdnfile = "SRV"
                    lan = "SRV"
                End If

                Dim dir As String
                b = b + 1
                dir = lines(b)
                c = Len(dir)
                ' Skips the first three characters of the line after the connection line, so a
                ' line ID=abc gives the folder name abc, which is then looked up under both cache
                ' roots.
                im = Mid(dir, 4, c)

                Dim roamingcache As String
                If System.IO.Directory.Exists(roaming1cv8 & im) = True Then
                    roamingcache = "True"
                Else
                    roamingcache = "False"
                End If

                Dim localcache As String
                If System.IO.Directory.Exists(local1cv8 & im) = True Then
                    localcache = "True"
                Else
                    localcache = "False"
                End If

                'Option = DB name, Connection type, DB path, Folder, Local ChLC Clear, Roaming ChLC Clear, lockfile, cdnfile, LAN
                ibases(0, count) = ibname
                ibases(1, count) = infobase
                ibases(2, count) = processpath
                ibases(3, count) = im
                ibases(4, count) = localcache
                ibases(5, count) = roamingcache
                ibases(6, count) = lockfile
                ibases(7, count) = cdnfile
                ibases(8, count) = lan
                ' count advances only on header lines, so it always names the column for the next
                ' base.
                count = count + 1
            End If
            a = a + 1
        Next
        basecount = count
        ' Trims the spare columns left by the lines.Length bound. Preserve keeps the data because
        ' only the last dimension changes.
        ReDim Preserve ibases(8, basecount - 1)

        UpdateListbox()

        ' Until a base is selected, the label is empty and every base action is off.
        Label1.Text = ""
        Button1.Enabled = False
        Button2.Enabled = False
        Button3.Enabled = False
        Button4.Visible = False
    End Sub

    ''' <summary>
    ''' Deletes the selected base's roaming cache folder and sets row 5 to False, so the list and
    ''' buttons update without a rescan. ClearAttributes first empties the tree so read-only files
    ''' do not stop the recursive delete.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim im As String = Me.ibases(3, slb)
        Dim sPath As String = roaming1cv8 & im
        If System.IO.Directory.Exists(sPath) Then
            ClearAttributes(sPath)
            System.IO.Directory.Delete(sPath, True)
            Me.ibases(5, slb) = "False"
        Else
            MsgBox("Ошибка! Директория с кешем не существует или была удалена вручную")
        End If
        Button1.Enabled = False
        Button3.Enabled = False
        UpdateListbox()
    End Sub

    ''' <summary>
    ''' Works like the roaming handler but uses the local cache root and row 4. Here the tree is
    ''' deleted directly, without clearing attributes first.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim im As String = Me.ibases(3, slb)
        Dim sPath As String = local1cv8 & im
        If System.IO.Directory.Exists(sPath) Then
            System.IO.Directory.Delete(sPath, True)
            Me.ibases(4, slb) = "False"
        Else
            MsgBox("Ошибка! Директория с кешем не существует или была удалена вручную")
        End If
        Button2.Enabled = False
        Button3.Enabled = False
        UpdateListbox()
    End Sub

    ''' <summary>
    ''' Deletes both caches in turn. Each missing folder shows its own message, so the user may see
    ''' two, and the local delete still runs when the roaming folder was absent.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim im As String = Me.ibases(3, slb)

        Dim sPath1 As String = roaming1cv8 & im
        If System.IO.Directory.Exists(sPath1) Then
            ClearAttributes(sPath1)
            System.IO.Directory.Delete(sPath1, True)
            Me.ibases(5, slb) = "False"
        Else
            MsgBox("Ошибка! Директория с кешем не существует или была удалена вручную")
        End If

        Dim sPath2 As String = local1cv8 & im
        If System.IO.Directory.Exists(sPath2) Then
            System.IO.Directory.Delete(sPath2, True)
            Me.ibases(4, slb) = "False"
        Else
            MsgBox("Ошибка! Директория с кешем не существует или была удалена вручную")
        End If
        Button1.Enabled = False
        Button2.Enabled = False
        Button3.Enabled = False
        UpdateListbox()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ' Lock files are deleted only when the base was recorded as locked, but the backup marker
        ' is always tried because the button is offered for either state. Both flags are then set
        ' to False whatever existed.
        Dim processpath As String = Me.ibases(2, slb)
        Dim lockfile As String = Me.ibases(6, slb)
        Dim sPath As String
        If lockfile = "True" Then
            sPath = processpath & "\1Cv8.1CL"
            If File.Exists(sPath) Then
                File.Delete(sPath)
            End If
            sPath = processpath & "\1Cv8tmp.1CL"
            If File.Exists(sPath) Then
                File.Delete(sPath)
            End If
        End If
        Me.ibases(6, slb) = "False"
        sPath = processpath & "\1Cv8.cdn"
        If File.Exists(sPath) Then
            File.Delete(sPath)
        End If
        Me.ibases(7, slb) = "False"
        Button4.Visible = False
        UpdateListbox()
    End Sub


    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' Any failure while starting the link is shown as a message instead of propagating.
        Try
            VisitLink()
        Catch ex As Exception
            MessageBox.Show("Unable to open link that was clicked.")
        End Try
    End Sub

    Sub VisitLink()
        LinkLabel1.LinkVisited = True
        System.Diagnostics.Process.Start("https://tools-vendor.example")
    End Sub

    ''' <summary>
    ''' Checks the selected base's flags in priority order and returns at the first match, so
    ''' earlier checks hide later ones.
    ''' </summary>
    Private Sub BaseListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles BaseListBox1.SelectedIndexChanged
        Button1.Enabled = False
        Button2.Enabled = False
        Button3.Enabled = False

        Button4.Visible = False

        ' SelectedIndex is -1 when nothing is selected; the handler then shows no base and leaves
        ' the buttons off.
        slb = BaseListBox1.SelectedIndex
        If slb < 0 Then
            Label1.Text = ""
            Return
        End If
        Dim infobase As String = Me.ibases(1, slb)
        Dim cdnfile As String
        Dim lockfile As String
        Dim local1cv8clear As String = Me.ibases(4, slb)
        Dim roaming1cv8clear As String = Me.ibases(5, slb)
        lockfile = Me.ibases(6, slb)
        cdnfile = Me.ibases(7, slb)
        Dim lan As String = Me.ibases(8, slb)

        ' A missing database outranks everything and leaves all actions off.
        If lockfile = "ERROR" Then
            Label1.Text = "Информационная база не существует!"
            Label1.ForeColor = Drawing.Color.DarkRed
            Return
        End If

        ' While clients run, a server base, a locked base or one under backup is shown as possibly
        ' in use and every action stays off.
        If (lockfile = "SRV") And Start = True Then
            Label1.Text = "Серверная ИБ возможно запущена, операции с ней невозможны."
            Label1.ForeColor = Drawing.Color.DimGray
            Return
        End If

        If (lockfile = "True") And Start = True Then
            Label1.Text = "ИБ возможно запущена, операции с ней невозможны."
            Label1.ForeColor = Drawing.Color.DimGray
            Return
        End If

        If (cdnfile = "True") And Start = True Then
            Label1.Text = "Выполняется резервное копирование ИБ, операции с ней невозможны."
            Label1.ForeColor = Drawing.Color.DimGray
            Return
        End If

        ' A lock or backup marker is treated as stale only when no clients run, and the unlock
        ' button is offered only when lan is "False", so network bases never get it.
        If (lockfile = "True") And (Start = False) And (cdnfile = "False") And (lan = "False") Then
            Label1.Text = "Информационная база заблокирована!"
            Label1.ForeColor = Drawing.Color.DarkRed
            Button4.Visible = True
            Return
        End If

        ' A base with both a lock and a backup marker fails the previous check, which needs
        ' cdnfile False, and lands here. Button4 then removes both files.
        If (cdnfile = "True") And (Start = False) And (lan = "False") Then
            Label1.Text = "Сбой резервного копирования!"
            Label1.ForeColor = Drawing.Color.DarkRed
            Button4.Visible = True
            Return
        End If

        ' Only bases without an active status reach this point; file bases show their path.
        If infobase = "File" Then
            Label1.Text = Me.ibases(2, slb)
            Label1.ForeColor = Drawing.Color.Black
        Else
            Label1.Text = "Серверная ИБ"
            Label1.ForeColor = Drawing.Color.Black
        End If

        If roaming1cv8clear = "True" Then
            Button1.Enabled = True
        End If
        If local1cv8clear = "True" Then
            Button2.Enabled = True
        End If
        ' Clearing both caches is offered only when both cache folders exist.
        If (local1cv8clear = "True") And (roaming1cv8clear = "True") Then
            Button3.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Only IOException is caught, so a folder in use is skipped, the loop moves on, and one
    ''' summary message reports it at the end.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' Only top-level folders in TEMP whose names match these three patterns are removed. Each
        ' is cleared of files before the recursive delete; a folder in use is skipped and reported.
        Dim inuse As Boolean = False
        Dim tempdir As String = Environ("TEMP")
        Dim strings() As String = Directory.GetDirectories(tempdir, "v8*", SearchOption.TopDirectoryOnly)
        For Each value As String In strings

            Try
                ClearAttributes(value)
                System.IO.Directory.Delete(value, True)
            Catch ex As IOException
                inuse = True
            End Try
        Next

        Dim strings2() As String = Directory.GetDirectories(tempdir, "1Cv8Backup*", SearchOption.TopDirectoryOnly)
        For Each value As String In strings2

            Try
                ClearAttributes(value)
                System.IO.Directory.Delete(value, True)
            Catch ex As IOException
                inuse = True
            End Try
        Next

        Dim strings3() As String = Directory.GetDirectories(tempdir, "1Cv8Update*", SearchOption.TopDirectoryOnly)
        For Each value As String In strings3

            Try
                ClearAttributes(value)
                System.IO.Directory.Delete(value, True)
            Catch ex As IOException
                inuse = True
            End Try
        Next

        If inuse Then
            MsgBox("Ошибка! Часть временных файлов используется и не была удалена")
        Else
            MsgBox("Временные файлы успешно очищены")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds every list entry from ibases with a status tag prefixed. The ElseIf chain is
    ''' ordered, so the first match wins. For example, a local base with lock True, cdn True and
    ''' Start False fails both LCK tests, which need cdn False, and is tagged [CDN].
    ''' </summary>
    Private Sub UpdateListbox()
        BaseListBox1.Items.Clear()
        Dim i As Integer
        Dim ibname As String
        Dim infobase As String
        Dim error_pic As String

        Dim lockfile As String
        Dim cdnfile As String
        Dim lan As String

        For i = 0 To basecount - 1
            ibname = Me.ibases(0, i)
            infobase = Me.ibases(1, i)

            lockfile = Me.ibases(6, i)
            cdnfile = Me.ibases(7, i)
            lan = Me.ibases(8, i)

            If lockfile = "ERROR" Then
                error_pic = "[ERR]  "
            ElseIf (lockfile = "SRV") And (Start = True) Then
                error_pic = "[SRV, RUN]  "
            ElseIf (lockfile = "True") And (Start = True) And (lan = "False") Then
                error_pic = "[RUN]  "
            ElseIf (lockfile = "True") And (Start = True) And (lan = "True") Then
                error_pic = "[LAN, RUN]  "
            ElseIf (cdnfile = "True") And (Start = True) Then
                error_pic = "[RUN]  "
            ElseIf (lockfile = "True") And (Start = False) And (cdnfile = "False") And (lan = "False") Then
                error_pic = "[LCK]  "
            ElseIf (lockfile = "True") And (Start = False) And (cdnfile = "False") And (lan = "True") Then
                error_pic = "[LAN, LCK]  "
            ElseIf (cdnfile = "True") And (Start = False) Then
                error_pic = "[CDN]  "
            ElseIf (infobase = "File") And (lan = "False") Then
                error_pic = "[OK]  "
            ElseIf (infobase = "File") And (lan = "True") Then
                error_pic = "[LAN, OK]  "
            Else
                error_pic = "[SRV, OK]  "
            End If

            Dim error_def As String
            error_def = error_pic & ibname
            BaseListBox1.Items.Add(error_def)
        Next
    End Sub

    ''' <summary>
    ''' Sets every file under currentDir, at any depth, to Normal attributes and deletes it, leaving
    ''' only empty folders for the caller's recursive Directory.Delete. All subfolders are listed
    ''' once up front, and the top folder's own files are handled last.
    ''' </summary>
    Private Sub ClearAttributes(ByVal currentDir As String)
        Dim subDirectories As String() = Directory.GetDirectories(currentDir, "*", SearchOption.AllDirectories)

        For Each folderName As String In subDirectories
            Dim subFiles = Directory.GetFiles(folderName)

            For Each fileName As String In subFiles
                File.SetAttributes(fileName, FileAttributes.Normal)
                File.Delete(fileName)
            Next
        Next

        For Each fileName As String In Directory.GetFiles(currentDir)
            File.SetAttributes(fileName, FileAttributes.Normal)
            File.Delete(fileName)
        Next
    End Sub

    ''' <summary>
    ''' Owner-drawn list: each item is painted in black with the typographic format. When Index is
    ''' -1 there is no item, so only the background is drawn.
    ''' </summary>
    Private Sub ListBox1_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles BaseListBox1.DrawItem
        e.DrawBackground()
        If e.Index < 0 Then
            Return
        End If
        Dim myBrush As Brush = Brushes.Black
        Dim sString As String = BaseListBox1.Items(e.Index).ToString
        e.Graphics.DrawString(sString, e.Font, myBrush, e.Bounds, StringFormat.GenericTypographic)
        e.DrawFocusRectangle()
    End Sub

End Class
