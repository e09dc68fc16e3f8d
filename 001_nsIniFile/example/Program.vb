Imports nsIniFile

' Usage: IniExample.exe file.ini [Group.Key=value ...]
' Sets each Group.Key=value pair in the file, then lists every entry in file order.
Module Program

    Sub Main(ByVal args() As String)
        Dim ini As New clsINI()
        Dim group As String = Nothing
        Dim key As String = Nothing

        ini.FileName = args(0)
        For Each pair As String In args.Skip(1)
            Dim eq As Integer = pair.IndexOf("="c)
            If Not ini.SetString(pair.Substring(0, eq), pair.Substring(eq + 1)) Then
                Console.WriteLine("Not set: " & pair)
            End If
        Next

        Console.WriteLine(ini.FilePath & ini.FileName & ": " & ini.KeyCount & " entries")
        For num As Integer = 0 To ini.KeyCount - 1
            Dim value As String = ini.GetStringByNum(num, group, key)
            Console.WriteLine(group & "." & key & " = " & value)
        Next
    End Sub

End Module
