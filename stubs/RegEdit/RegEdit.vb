' Stand-in for the Windows registry editor, run as "RegEdit /s file.reg": it imports the .reg file's
' keys and string, dword and hex values into the registry that Mono keeps.
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Module RegEdit

    Private ReadOnly Hives As New Dictionary(Of String, RegistryHive) From {
        {"HKEY_LOCAL_MACHINE", RegistryHive.LocalMachine}, {"HKEY_CURRENT_USER", RegistryHive.CurrentUser},
        {"HKEY_CLASSES_ROOT", RegistryHive.ClassesRoot}, {"HKEY_USERS", RegistryHive.Users}}

    Function Main(ByVal Args As String()) As Integer
        Dim sFile = Args.Last(Function(a) Not a.StartsWith("/"))
        If Not IO.File.Exists(sFile) Then
            Console.Error.WriteLine("Cannot import " & sFile & ": the file does not exist.")
            Return 1
        End If
        ' A trailing backslash carries a long hex value onto the next line.
        Dim sText = Regex.Replace(IO.File.ReadAllText(sFile), "\\\r?\n\s*", "")
        Dim oKey As RegistryKey = Nothing
        For Each sLine In sText.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim m = Regex.Match(sLine, "^\[(\w+)\\(.+)\]$")
            If m.Success Then
                If oKey IsNot Nothing Then oKey.Close()
                oKey = RegistryKey.OpenBaseKey(Hives(m.Groups(1).Value), RegistryView.Default).CreateSubKey(m.Groups(2).Value)
                Continue For
            End If
            m = Regex.Match(sLine, "^(@|""((?:[^""\\]|\\.)*)"")=(""((?:[^""\\]|\\.)*)""|dword:([0-9a-fA-F]{1,8})|hex:([0-9a-fA-F,]*))$")
            If Not m.Success OrElse oKey Is Nothing Then Continue For
            Dim sName = Unescape(m.Groups(2).Value)
            If m.Groups(4).Success Then
                oKey.SetValue(sName, Unescape(m.Groups(4).Value), RegistryValueKind.String)
            ElseIf m.Groups(5).Success Then
                oKey.SetValue(sName, Convert.ToInt32(m.Groups(5).Value, 16), RegistryValueKind.DWord)
            Else
                Dim bytes = m.Groups(6).Value.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToByte(h, 16)).ToArray()
                oKey.SetValue(sName, bytes, RegistryValueKind.Binary)
            End If
        Next
        If oKey IsNot Nothing Then oKey.Close()
        Return 0
    End Function

    Private Function Unescape(ByVal s As String) As String
        Return Regex.Replace(s, "\\(.)", "$1")
    End Function

End Module
