' Keeps one INI file's entries in memory as an ordered array of group, key and value, and rewrites
' the whole file after each change. Assigning FileName resolves the folder and parses the file
' into that array, or creates an empty file. The getters and setters then address an entry as
' "Group.Key", split at the first dot. Each setter ends in SetString, which updates or inserts the
' entry through SearchKey or AddKey and then calls SaveText. SaveText writes only to a file that
' already exists, so FileName must be assigned before any setter can save. SetFormPos and
' GetFormPos build on these to store a form's window state and bounds under its upper-cased name.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.IO

Public Class clsINI

    ' v.2.13.4.20 20140629 コメント追加
    ' v.2.13.4.10 20100629 Ver.1.12.7.xx～のGetString、LoadText、IniParserを統合
    '                      SetString　を新規作成

    ' v.1.05.00.00 2005.03.31
    ' v.1.12.00.00 2005.04.20
    Private Structure IniFileType
        ''' <summary>
        ''' Nothing for entries that come before any section header in the file; SaveText writes
        ''' such entries without a header.
        ''' </summary>
        Dim GroupName As String
        Dim KeyName As String
        Dim sValue As String
    End Structure

    ''' <summary>
    ''' Serializes the file rewrite in SaveText among threads sharing this instance; as an instance
    ''' field it does not coordinate separate clsINI objects on the same file.
    ''' </summary>
    Private MsgLock As New Object

    Private INI_FILE As String = Nothing
    Private INI_PATH As String = Nothing
    Private IsInited As Boolean = False
    ''' <summary>
    ''' Entries in file order, with each group's entries kept adjacent by AddKey; starts as an empty
    ''' array.
    ''' </summary>
    Private INI_DATA(-1) As IniFileType
    ''' <summary>
    ''' Number of used entries; FileName, ReloadData and AddKey keep it equal to INI_DATA.Length,
    ''' and SearchKey and GetStringByNum bound their loops by it.
    ''' </summary>
    Private KEY_COUNT As Integer = 0


    Public ReadOnly Property KeyCount() As Integer
        Get
            Return KEY_COUNT
        End Get
    End Property

    ''' <summary>
    ''' Returns the bare file name without its folder; assigning replaces all in-memory entries with
    ''' those of the named file.
    ''' </summary>
    Public Property FileName() As String
        Get
            Return INI_FILE
        End Get
        Set(ByVal Value As String)

            Dim INI_FULL As String
            Dim SRC() As String

            ' A missing, empty or key-less file leaves no entries, so none of the previous file's
            ' entries are saved into it.
            ReDim INI_DATA(-1)
            KEY_COUNT = 0

            ' An existing path keeps its folder, but a bare name such as "app.ini" has an empty
            ' directory part that becomes "\" and is replaced by the application folder. A path
            ' that does not exist loses its folder, so that file is opened or created in the
            ' application folder.
            If My.Computer.FileSystem.FileExists(Value) Then
                INI_PATH = Path.GetDirectoryName(Value).TrimEnd("\"c) & "\"
                If INI_PATH.Length <= 1 Then
                    INI_PATH = My.Application.Info.DirectoryPath & "\"
                End If
                INI_FILE = Path.GetFileName(Value)
            Else
                INI_PATH = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\"
                INI_FILE = Path.GetFileName(Value)
            End If

            ' INI FULL PATH
            INI_FULL = INI_PATH & INI_FILE

            ' A missing file is created so that SaveText, which writes only to existing files, can
            ' save later changes.
            If My.Computer.FileSystem.FileExists(INI_FULL) Then
                SRC = System.IO.File.ReadAllLines(INI_FULL, System.Text.Encoding.Default)
                ' An empty file leaves no entries.
                If SRC.Length > 0 Then
                    IsInited = IniParser(SRC, INI_DATA)
                    KEY_COUNT = INI_DATA.Length
                Else
                    ' なにもしない
                End If
            Else
                MakeFile(INI_FULL)
            End If
        End Set
    End Property

    Public Property FilePath() As String
        Get
            Return INI_PATH
        End Get
        Set(ByVal Value As String)
            ' Only redirects where later saves and ReloadData look; entries are not reloaded. The
            ' FileName setter overwrites this value, so it takes effect only when set after
            ' FileName.
            If My.Computer.FileSystem.DirectoryExists(Value) Then
                INI_PATH = Value.TrimEnd("\"c) & "\"
            Else
                INI_PATH = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\"
            End If
        End Set
    End Property


#Region " Form座標データ関連"
    ''' <summary>
    ''' Until FileName is set INI_FILE is Nothing, so SaveText finds no file and setters return
    ''' False, although the value is still changed in memory.
    ''' </summary>
    Public Sub New()
        INI_PATH = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\"
    End Sub

    ''' <summary>
    ''' Stores the window state, and the bounds only for a Normal window, so a maximized or
    ''' minimized form keeps the last normal bounds in the file. Each SetString call rewrites the
    ''' whole file, so a normal form costs five writes, and the result is True only if all five
    ''' succeeded.
    ''' </summary>
    Public Function SetFormPos(ByRef FRM As System.Windows.Forms.Form) As Boolean
        Dim KeyGrp As String
        Dim Key As String
        Dim KeyValue As String

        SetFormPos = True

        ' keyのフルパス = フォーム名.プロパティ名
        ' FormName.WindowState
        KeyGrp = FRM.Name.ToUpper
        SetFormPos = SetString(KeyGrp & ".WindowState", FRM.WindowState.ToString)
        If FRM.WindowState <> Windows.Forms.FormWindowState.Normal Then Return True

        ' KeyString = FormName.Height
        Key = KeyGrp & ".Height"
        KeyValue = FRM.Height.ToString
        SetFormPos = SetFormPos And SetString(Key, KeyValue)

        ' KeyString = FormName.Width
        Key = KeyGrp & ".Width"
        KeyValue = FRM.Width.ToString
        SetFormPos = SetFormPos And SetString(Key, KeyValue)

        ' KeyString = FormName.Left
        Key = KeyGrp & ".Left"
        KeyValue = FRM.Left.ToString
        SetFormPos = SetFormPos And SetString(Key, KeyValue)

        ' KeyString = FormName.Top
        Key = KeyGrp & ".Top"
        KeyValue = FRM.Top.ToString
        SetFormPos = SetFormPos And SetString(Key, KeyValue)

        Return SetFormPos
    End Function
    ''' <summary>
    ''' A stored Maximized or Minimized state is applied alone, leaving the form's current bounds.
    ''' Otherwise Top, Left, Width and Height are each applied when their stored text is numeric,
    ''' and the result is True only if all four were. A missing WindowState entry reads as Normal,
    ''' so the bounds are still tried.
    ''' </summary>
    Public Function GetFormPos(ByRef FRM As System.Windows.Forms.Form) As Boolean

        Dim I_VAL As Integer
        Dim STR_FRM As String

        Dim RET_STATUS As Boolean
        Dim STR_STAT As String
        Dim KeyGrp As String

        GetFormPos = True
        STR_STAT = Nothing

        ' keyのフルパス = フォーム名.プロパティ名
        ' FormName.WindowState
        KeyGrp = FRM.Name.ToUpper()
        Dim winstate As System.Windows.Forms.FormWindowState = GetWindowState(KeyGrp & ".WindowState")
        If winstate <> Windows.Forms.FormWindowState.Normal Then
            FRM.WindowState = winstate
            Return True
        End If

        ' FormName.Top
        STR_FRM = GetString(KeyGrp & ".Top")
        GetFormPos = IsNumeric(STR_FRM)
        If GetFormPos = True Then
            ' Val reads the text with a "." decimal point and CInt rounds it, so "120.6" sets 121.
            I_VAL = CInt(Val(STR_FRM))
            FRM.Top = I_VAL
        End If

        ' FormName.Left
        STR_FRM = GetString(KeyGrp & ".Left")
        RET_STATUS = IsNumeric(STR_FRM)
        If RET_STATUS = True Then
            I_VAL = CInt(Val(STR_FRM))
            FRM.Left = I_VAL
        End If
        GetFormPos = GetFormPos And RET_STATUS

        ' FormName.Width
        STR_FRM = GetString(KeyGrp & ".Width")
        RET_STATUS = IsNumeric(STR_FRM)
        If RET_STATUS = True Then
            I_VAL = CInt(Val(STR_FRM))
            FRM.Width = I_VAL
        End If
        GetFormPos = GetFormPos And RET_STATUS

        ' FormName.Height
        STR_FRM = GetString(KeyGrp & ".Height")
        RET_STATUS = IsNumeric(STR_FRM)
        If RET_STATUS = True Then
            I_VAL = CInt(Val(STR_FRM))
            FRM.Height = I_VAL
        End If
        GetFormPos = GetFormPos And RET_STATUS


        Return GetFormPos
    End Function
    ''' <summary>
    ''' Matches the exact names that FormWindowState.ToString writes in SetFormPos; a missing entry
    ''' (Nothing) or any other text keeps the default Normal.
    ''' </summary>
    Private Function GetWindowState(ByRef SRC As String) As System.Windows.Forms.FormWindowState
        Dim wstr As String
        GetWindowState = Windows.Forms.FormWindowState.Normal

        wstr = GetString(SRC)
        Select Case wstr
            Case "Normal"
                GetWindowState = Windows.Forms.FormWindowState.Normal
            Case "Maximized"
                GetWindowState = Windows.Forms.FormWindowState.Maximized
            Case "Minimized"
                GetWindowState = Windows.Forms.FormWindowState.Minimized
        End Select
    End Function
#End Region

#Region " 文字データ関連"
    ''' <summary>
    ''' Returns Nothing when the key has no dot or the entry is absent. VB string comparison treats
    ''' Nothing and "" as equal, so ".Port" finds a Port entry written before any section header.
    ''' </summary>
    Public Function GetString(ByVal KeyString As String) As String
        Dim KeyGrp As String
        Dim KeyName As String
        Dim NUM As Integer

        GetString = Nothing
        KeyGrp = Nothing
        KeyName = Nothing

        NUM = SepKey(KeyString, KeyGrp, KeyName)
        If NUM > 0 Then
            GetString = GetData(KeyGrp, KeyName)
        End If

    End Function

    ''' <summary>
    ''' Returns 0.0 for a missing or non-numeric value; IsNumeric checks the whole text, so "12 px"
    ''' gives 0.0 rather than 12.
    ''' </summary>
    Public Function GetValue(ByVal KeyString As String) As Double
        Dim P_VAL As String

        GetValue = 0.0
        P_VAL = GetString(KeyString)

        If IsNumeric(P_VAL) Then
            GetValue = Val(P_VAL)
        End If
    End Function
    ''' <summary>
    ''' Only "true" or "false" is recognized, in any case and with surrounding spaces; any other
    ''' value, or a missing one, leaves the Select Case and returns the default False.
    ''' </summary>
    Public Function GetBoolean(ByVal KeyString As String) As Boolean
        Dim P_VAL As String

        P_VAL = GetString(KeyString)
        If P_VAL Is Nothing Then Return False
        P_VAL = P_VAL.Trim().ToUpper()
        Select Case P_VAL
            Case "TRUE"
                Return True
            Case "FALSE"
                Return False
            Case Else

        End Select
    End Function

    ''' <summary>
    ''' Reads the whole-second count written by SetDateTime, so 129600 becomes OADate 1.5. A missing
    ''' or non-numeric value leaves the result at Date's default, the minimum date.
    ''' </summary>
    Public Function GetDateTime(ByVal KeyString As String) As Date
        Dim P_VAL As String
        Dim P_TIM As Double

        P_VAL = GetString(KeyString)

        If IsNumeric(P_VAL) Then
            P_TIM = Val(P_VAL)
            GetDateTime = Date.FromOADate(P_TIM / 86400.0)
        End If
    End Function

    ''' <summary>
    ''' Indexes entries in stored order from 0 to KeyCount - 1 and returns the group and key through
    ''' the ByRef parameters. An index out of range returns Nothing and leaves both unchanged.
    ''' </summary>
    Public Function GetStringByNum(ByVal KeyNum As Integer, _
                                   ByRef Gname As String, _
                                   ByRef Kname As String) As String
        GetStringByNum = Nothing

        If KeyNum >= 0 And KeyNum < KEY_COUNT Then
            With INI_DATA(KeyNum)
                Gname = .GroupName
                Kname = .KeyName
                GetStringByNum = .sValue
            End With
        End If
    End Function


    ''' <summary>
    ''' A key without a dot changes nothing and returns False. Otherwise the entry is updated or
    ''' inserted in memory first, and then the whole array is saved. The result is True only when
    ''' SaveText wrote at least one entry, so a failed save still leaves the new value in memory.
    ''' </summary>
    Public Function SetString(ByRef KeyString As String, _
                               ByRef SRC As String) As Boolean

        Dim KeyGrp As String
        Dim KeyName As String
        Dim KeyNum As Integer
        Dim cret As Integer

        SetString = False
        KeyGrp = Nothing
        KeyName = Nothing

        KeyNum = SepKey(KeyString, KeyGrp, KeyName)
        If KeyNum > 0 Then
            cret = SearchKey(KeyGrp, KeyName)
            If cret >= 0 Then
                INI_DATA(cret).sValue = SRC
            Else
                cret = AddKey(KeyGrp, KeyName, SRC)
            End If
            ' ここでINIファイルに保存
            If cret >= 0 Then
                cret = SaveText(INI_PATH & INI_FILE, INI_DATA)
            End If

            SetString = cret > 0
        End If
    End Function

    Public Function SetValue(ByVal KeyString As String, _
                               ByVal num As Double) As Boolean

        ' Written with a "." decimal point in every culture, the form that Val reads back.
        SetValue = SetString(KeyString, num.ToString(Globalization.CultureInfo.InvariantCulture))

    End Function
    Public Function SetValue(ByVal KeyString As String, _
                               ByVal num As System.UInt64) As Boolean

        SetValue = SetString(KeyString, num.ToString)

    End Function
    Public Function SetValue(ByVal KeyString As String, _
                               ByVal num As Integer) As Boolean

        SetValue = SetString(KeyString, num.ToString)

    End Function
    ''' <summary>
    ''' Boolean.ToString gives "True" or "False", which GetBoolean reads back in any case.
    ''' </summary>
    Public Function SetValue(ByVal KeyString As String, _
                             ByVal num As Boolean) As Boolean

        SetValue = SetString(KeyString, num.ToString)
    End Function

    Public Function SetDateTime(ByRef KeyString As String, _
                                ByRef TIM As Date) As Boolean

        Dim P_VAL As String
        Dim P_TIM As Double

        ' Stored as whole seconds since the OLE Automation epoch: 1.5 days gives 129600, and Fix
        ' drops fractions of a second. Rounding to milliseconds first keeps float error in the
        ' product from dropping a whole second.
        P_TIM = Math.Round(TIM.ToOADate * 86400.0, 3)
        P_VAL = Fix(P_TIM).ToString
        SetDateTime = SetString(KeyString, P_VAL)

    End Function
#End Region

#Region " ファイル読込、書込処理"

    ''' <summary>
    ''' Picks up changes made to the file from outside this instance. A missing or empty file leaves
    ''' the in-memory entries as they are, and the result is True in every case.
    ''' </summary>
    Public Function ReloadData() As Boolean
        Dim ST As Boolean
        Dim FILE_FULL As String
        Dim SRC() As String

        FILE_FULL = INI_PATH & INI_FILE

        ST = My.Computer.FileSystem.FileExists(FILE_FULL)
        If ST = True Then
            SRC = System.IO.File.ReadAllLines(FILE_FULL, System.Text.Encoding.Default)
            If SRC.Length > 0 Then
                IsInited = IniParser(SRC, INI_DATA)
                KEY_COUNT = INI_DATA.Length
            End If

        End If
        Return True
    End Function

    ''' <summary>
    ''' Appends one entry per key line to DST, growing it a slot at a time, with the group taken
    ''' from the most recent header. The result is False when an exception stops the loop.
    ''' </summary>
    Private Function IniParser(ByRef SRC() As String, ByRef DST() As IniFileType) As Boolean

        Dim S_POS As Integer
        Dim MAX_CNT As Integer
        Dim LEN_CNT As Integer
        Dim Keystring As String
        Dim CNT As Integer

        ' エラー処理
        IniParser = False
        MAX_CNT = UBound(SRC)
        LEN_CNT = 0
        Keystring = Nothing

        Try
            ' A header such as "[ Main ]" becomes "Main": trimming with the bracket characters
            ' strips the brackets at both ends, then the inner spaces are trimmed.
            For CNT = 0 To MAX_CNT

                ' A line that starts with "[" is a section header, so a value may hold "[";
                ' lines with neither are skipped, so blank and comment lines are lost on the next
                ' save.
                If InStr(SRC(CNT).Trim, "[") = 1 Then
                    ' see '[hoge]
                    Keystring = SRC(CNT).Trim("[]".ToCharArray).Trim
                ElseIf InStr(SRC(CNT), "=") > 0 Then
                    ' see hoge = fuga
                    S_POS = InStr(SRC(CNT), "=")
                    If S_POS > 0 Then
                        ' 新規追加
                        ReDim Preserve DST(LEN_CNT)
                        With DST(LEN_CNT)
                            .GroupName = Keystring
                            ' Splitting at the first "=" lets a value contain "=", so "url = a=b"
                            ' gives key "url" and value "a=b".
                            .KeyName = Left(SRC(CNT), S_POS - 1).Trim
                            .sValue = Mid(SRC(CNT), S_POS + 1).Trim
                        End With
                        LEN_CNT = LEN_CNT + 1
                    End If
                End If

            Next
            IniParser = True
        Catch ex As Exception
            IniParser = False
        End Try


    End Function

    Private Function GetData(ByRef GRP As String, ByRef KEY As String) As String
        Dim CNT As Integer

        GetData = Nothing
        CNT = SearchKey(GRP, KEY)
        If CNT >= 0 Then
            GetData = INI_DATA(CNT).sValue
        End If

    End Function

    Private Function SepKey(ByVal KeyString As String, _
                            ByRef GrpName As String, _
                            ByRef KeyName As String) As Integer
        Dim cnt As Integer

        cnt = InStr(KeyString, ".")
        If cnt > 0 Then
            GrpName = Left(KeyString, cnt - 1).Trim
            KeyName = Mid(KeyString, cnt + 1).Trim
        End If

        Return cnt
    End Function

    ''' <summary>
    ''' Scans the used entries and returns the index of the first one whose group and key both
    ''' match, or -1.
    ''' </summary>
    Private Function SearchKey(ByRef GrpName As String, ByRef KeyName As String) As Integer
        Dim CNT As Integer
        Dim RET As Integer

        RET = -1

        For CNT = 0 To KEY_COUNT - 1


            If (INI_DATA(CNT).GroupName = GrpName) And _
               (INI_DATA(CNT).KeyName = KeyName) Then

                RET = CNT
                Exit For
            End If
        Next

        Return RET
    End Function

    ''' <summary>
    ''' Inserts the new entry at the index of the group's first existing entry, pushing that entry
    ''' and all later ones down a slot, or appends it when the group is new. Keeping a group
    ''' together lets SaveText write one header for it. For [A.x, B.y, B.z], adding B.w gives index
    ''' 1 and [A.x, B.w, B.y, B.z], while adding C.q appends it at index 3.
    ''' </summary>
    Private Function AddKey(ByRef Gname As String, ByRef Kname As String, ByRef SRC As String) As Integer
        Dim TMP As Integer
        Dim CNT As Integer

        TMP = 0
        Do While TMP < KEY_COUNT
            If INI_DATA(TMP).GroupName = Gname Then
                Do While INI_DATA(TMP).GroupName <> Gname
                    TMP += 1
                Loop
                Exit Do
            End If
            TMP += 1
        Loop

        ReDim Preserve INI_DATA(KEY_COUNT)
        KEY_COUNT += 1
        ' Copying from the end backwards moves each entry into the freed slot before that entry is
        ' overwritten.
        For CNT = KEY_COUNT - 1 To TMP + 1 Step -1
            INI_DATA(CNT) = INI_DATA(CNT - 1)
        Next

        With INI_DATA(TMP)
            .GroupName = Gname
            .KeyName = Kname
            .sValue = SRC
        End With

        Return TMP

    End Function

    ''' <summary>
    ''' Writes the in-memory entries back unchanged; True only when the file existed and at least
    ''' one entry was written.
    ''' </summary>
    Public Function RefreshData() As Boolean
        Dim SavedCnt As Integer
        Dim INI_FULL As String

        INI_FULL = INI_PATH & "\" & INI_FILE
        SavedCnt = SaveText(INI_FULL, INI_DATA)

        Return (SavedCnt > 0)

    End Function

    ''' <summary>
    ''' Returns the number of entries written, which the For loop leaves in CNT. It returns 0 when
    ''' the file does not exist, the array is empty or any exception occurs.
    ''' </summary>
    Private Function SaveText(ByRef FN As String, ByRef SRC() As IniFileType) As Integer
        Dim CNT As Integer
        Dim oldGroup As String
        Dim nowGroup As String

        SaveText = 0
        Try
            If My.Computer.FileSystem.FileExists(FN) Then
                ' The file is deleted and written anew, so its previous lines are replaced by the
                ' array's contents.
                My.Computer.FileSystem.DeleteFile(FN)
                SyncLock MsgLock

                    Using SW As New StreamWriter(FN, False, System.Text.Encoding.Default)
                        oldGroup = Nothing
                        nowGroup = Nothing

                        For CNT = 0 To UBound(SRC)

                            ' nowGroup starts as Nothing, which equals an ungrouped entry's
                            ' Nothing, so entries from before the first header are written first
                            ' with no header.
                            If nowGroup <> SRC(CNT).GroupName Then
                                SW.WriteLine("[" & SRC(CNT).GroupName & "]")
                                nowGroup = SRC(CNT).GroupName
                            End If
                            ' The tab and the spaces around "=" are trimmed away again by
                            ' IniParser on reading.
                            SW.WriteLine(vbTab & SRC(CNT).KeyName & " = " & SRC(CNT).sValue)
                        Next
                        SW.Flush()
                        SW.Close()
                        SaveText = CNT
                    End Using
                End SyncLock
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Creates or overwrites FN with a single empty line and returns False when the file cannot be
    ''' written, for example when its folder is missing.
    ''' </summary>
    Private Function MakeFile(ByRef FN As String) As Boolean
        MakeFile = True
        Try
            Using SW As New StreamWriter(FN, False, System.Text.Encoding.Default)
                SW.WriteLine("")
                SW.Flush()
                SW.Close()
            End Using
        Catch ex As Exception
            MakeFile = False
        End Try

    End Function

    ''' <summary>
    ''' Checks that a folder is writable by creating and then deleting testfile.dmy in it; any
    ''' failure, including a missing folder, returns False.
    ''' </summary>
    Private Function IsPathExist(ByRef SRC As String) As Boolean
        Dim TST_TXT As String
        Dim TST_PATH As String

        IsPathExist = True
        TST_PATH = SRC.TrimEnd("\"c) & "\testfile.dmy"
        TST_TXT = "this is a test text."

        Try
            File.WriteAllText(TST_PATH, TST_TXT)
            File.Delete(TST_PATH)
        Catch ex As Exception
            IsPathExist = False
        End Try

    End Function

#End Region

End Class
