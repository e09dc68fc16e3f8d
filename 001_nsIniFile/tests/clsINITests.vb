Imports System.IO
Imports System.Windows.Forms
Imports nsIniFile
Imports Xunit

Public Class clsINITests

    ' Writes the text to a new file in the temp folder and opens it with clsINI.
    Friend Shared Function OpenIni(ByVal text As String) As clsINI
        ' A random GUID in "N" form makes each test's file name unique, so tests never read or
        ' overwrite one another's files.
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
        System.IO.File.WriteAllText(file, text)
        Dim ini As New clsINI()
        ini.FileName = file
        Return ini
    End Function

    ''' <summary>
    ''' Joins the temp folder with FileName alone, because the tests expect FileName to hold only
    ''' the name and FilePath to hold the folder.
    ''' </summary>
    Private Shared Function FullPath(ByVal ini As clsINI) As String
        Return Path.Combine(Path.GetTempPath(), ini.FileName)
    End Function

    <Fact>
    Public Sub OpeningAnExistingFileReadsItsEntries()
        Dim ini As clsINI = OpenIni("[App]" & vbLf & "Name = demo" & vbLf & "Size = 3" & vbLf)

        Assert.Equal(2, ini.KeyCount)
        ' Strips either kind of trailing slash and then adds a backslash, so the comparison holds
        ' whether or not GetTempPath ends in a separator.
        Assert.Equal(Path.GetTempPath().TrimEnd("/"c, "\"c) & "\", ini.FilePath)
        Assert.EndsWith(".ini", ini.FileName)
    End Sub

    <Fact>
    Public Sub ReadsStringsNumbersBooleansAndDates()
        ' The line "s = text = more" checks that only the first " = " splits key from value, which
        ' leaves "text = more" as the value.
        Dim ini As clsINI = OpenIni("[A]" & vbLf & "s = text = more" & vbLf & "n = 2.5" & vbLf &
                                    "b = true" & vbLf & "d = 129600" & vbLf)

        Assert.Equal("text = more", ini.GetString("A.s"))
        Assert.Equal(2.5, ini.GetValue("A.n"))
        Assert.True(ini.GetBoolean("A.b"))
        ' The expected date is 129600 seconds (1.5 days of 86400 s) after midnight on 1899-12-30,
        ' which pins GetDateTime to that base and unit.
        Assert.Equal(New Date(1899, 12, 31, 12, 0, 0), ini.GetDateTime("A.d"))
        Assert.Null(ini.GetString("A.missing"))
    End Sub

    <Fact>
    Public Sub WritesEveryKindOfValueToTheFile()
        Dim ini As clsINI = OpenIni("")
        Dim stamp As New Date(2024, 5, 6, 7, 8, 9)

        Assert.True(ini.SetString("A.s", "hello"))
        Assert.True(ini.SetValue("A.d", 1.5))
        ' UInt64.MaxValue is read back with GetString (below), so the exact digits are compared
        ' rather than a rounded Double.
        Assert.True(ini.SetValue("A.u", 18446744073709551615UL))
        Assert.True(ini.SetValue("A.i", -7))
        Assert.True(ini.SetValue("A.b", True))
        Assert.True(ini.SetDateTime("A.t", stamp))
        ' A value that contains brackets must not be taken for a group header when the file is
        ' read again.
        Assert.True(ini.SetString("A.list", "[x] [y]"))

        ' A second instance loads the file from disk, so these asserts check what was written
        ' rather than what one object holds in memory.
        Dim reread As New clsINI()
        reread.FileName = FullPath(ini)
        Assert.Equal("hello", reread.GetString("A.s"))
        Assert.Equal(1.5, reread.GetValue("A.d"))
        Assert.Equal("18446744073709551615", reread.GetString("A.u"))
        Assert.Equal(-7.0, reread.GetValue("A.i"))
        Assert.True(reread.GetBoolean("A.b"))
        Assert.Equal(stamp, reread.GetDateTime("A.t"))
        Assert.Equal("[x] [y]", reread.GetString("A.list"))

        ' A comma-decimal culture writes and reads the same number.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a comma as its decimal separator. The culture is restored in Finally so that
        ' later tests on this thread are unaffected.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(reread.SetValue("A.d", 0.25))
            Assert.Equal(0.25, reread.GetValue("A.d"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ListsEveryEntryInFileOrder()
        ' "top = 0" comes before any header, and group B comes before A. This checks that entries
        ' are numbered in file order, not sorted.
        Dim ini As clsINI = OpenIni("top = 0" & vbLf & "[B]" & vbLf & "x = 1" & vbLf & "[A]" & vbLf & "y = 2" & vbLf)
        Dim group As String = Nothing
        Dim key As String = Nothing

        Assert.Equal(3, ini.KeyCount)
        ' GetStringByNum fills group and key through its arguments. An entry with no header gives
        ' a null group.
        Assert.Equal("0", ini.GetStringByNum(0, group, key))
        Assert.Null(group)
        Assert.Equal("2", ini.GetStringByNum(2, group, key))
        Assert.Equal("A", group)
        Assert.Equal("y", key)
        ' Index 3 equals KeyCount, one past the last entry, so the result is null.
        Assert.Null(ini.GetStringByNum(3, group, key))
    End Sub

    <Fact>
    Public Sub ReloadReadsTheFileAgainAndRefreshRewritesIt()
        Dim ini As clsINI = OpenIni("[A]" & vbLf & "x = 1" & vbLf)
        Dim file As String = FullPath(ini)

        ' The file is changed behind the object's back. Only ReloadData makes the new values
        ' visible.
        System.IO.File.WriteAllText(file, "[A]" & vbLf & "x = 2" & vbLf & "y = 3" & vbLf)
        Assert.True(ini.ReloadData())
        Assert.Equal(2, ini.KeyCount)
        Assert.Equal("2", ini.GetString("A.x"))

        ' After the file is emptied, RefreshData must write the in-memory entries back. This
        ' includes A.y, which came from the reload.
        System.IO.File.WriteAllText(file, "")
        Assert.True(ini.RefreshData())
        Dim reread As New clsINI()
        reread.FileName = file
        Assert.Equal("3", reread.GetString("A.y"))
    End Sub

    <Fact>
    Public Sub KeyWithoutDotIsRefused()
        Dim ini As clsINI = OpenIni("[A]" & vbLf & "x = 1" & vbLf)

        ' A key with no dot has no group part, so it is refused and KeyCount stays at 1.
        Assert.False(ini.SetString("NoDot", "v"))
        Assert.Equal(1, ini.KeyCount)
        Assert.Null(ini.GetString("NoDot"))
    End Sub

    <Fact>
    Public Sub MissingFileIsCreatedInTheApplicationFolder()
        Dim name As String = Guid.NewGuid().ToString("N") & ".ini"
        Dim ini As New clsINI()

        ' The folder does not exist, so the test expects the file to be created under the
        ' application directory instead. Finally deletes it.
        ini.FileName = Path.Combine(Path.GetTempPath(), "no-such-folder", name)
        Dim created As String = Path.Combine(My.Application.Info.DirectoryPath, name)
        Try
            Assert.True(System.IO.File.Exists(created))
            Assert.Equal(0, ini.KeyCount)
            Assert.True(ini.SetString("A.x", "1"))
            Assert.Contains("x = 1", System.IO.File.ReadAllText(created))
        Finally
            System.IO.File.Delete(created)
        End Try
    End Sub

    <Fact>
    Public Sub NewKeyStaysInsideItsGroupBlock()
        Dim ini As clsINI = OpenIni("[A]" & vbLf & "x = 1" & vbLf & "[B]" & vbLf & "y = 2" & vbLf)

        Assert.True(ini.SetString("A.z", "3"))
        Dim lines As String() = System.IO.File.ReadAllLines(FullPath(ini))
        Assert.Single(lines, Function(l) l = "[A]")
        ' The new key must go before "[B]" and must not add a second "[A]" header.
        Assert.True(Array.FindIndex(lines, Function(l) l.Trim() = "z = 3") < Array.IndexOf(lines, "[B]"))
    End Sub

    <Fact>
    Public Sub NonNumericValueReadsAsZeroAndDefaultDate()
        Dim ini As clsINI = OpenIni("[A]" & vbLf & "v = abc" & vbLf)

        ' Text that is not a number reads as 0 and as the default Date.
        Assert.Equal(0.0, ini.GetValue("A.v"))
        Assert.Equal(New Date(), ini.GetDateTime("A.v"))
    End Sub

End Class

Public Class FormPositionTests

    <Fact>
    Public Sub SavesAndRestoresAFormsPositionAndSize()
        Dim ini As clsINI = clsINITests.OpenIni("")

        Using saved As New Form()
            ' The form Name picks the group. The next test stores that group as "[MAINFORM]", so
            ' "MainForm" must reach it despite the different case.
            saved.Name = "MainForm"
            saved.StartPosition = FormStartPosition.Manual
            saved.SetBounds(40, 50, 300, 200)
            saved.Show()
            Assert.True(ini.SetFormPos(saved))
        End Using

        Using restored As New Form()
            restored.Name = "MainForm"
            restored.StartPosition = FormStartPosition.Manual
            Assert.True(ini.GetFormPos(restored))
            Assert.Equal(New Drawing.Rectangle(40, 50, 300, 200), restored.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub StoredMaximizedStateIsAppliedAlone()
        Dim ini As clsINI = clsINITests.OpenIni("[MAINFORM]" & vbLf & "WindowState = Maximized" & vbLf & "Top = 123" & vbLf)

        Using frm As New Form()
            frm.Name = "MainForm"
            frm.Top = 7
            Assert.True(ini.GetFormPos(frm))
            Assert.Equal(FormWindowState.Maximized, frm.WindowState)
            ' Top = 123 is stored but ignored because the state is Maximized, so Top keeps its
            ' earlier value of 7.
            Assert.Equal(7, frm.Top)
        End Using
    End Sub

End Class
