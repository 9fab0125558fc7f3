' Stand-in for the Windows registry editor, run as "RegEdit /s file.reg": it imports the .reg file's
' keys and string and dword values (what the setup's DAO2535.reg holds) into the registry that Mono keeps.
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' RegEdit also imports hex values and applies deletions ("=-" and "[-key]"), but this stub skips
''' every line that matches neither of its two patterns.
''' </summary>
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
        Dim oKey As RegistryKey = Nothing
        For Each sLine In IO.File.ReadAllLines(sFile)
            Dim m = Regex.Match(sLine, "^\[(\w+)\\(.+)\]$")
            If m.Success Then
                If oKey IsNot Nothing Then oKey.Close()
                oKey = RegistryKey.OpenBaseKey(Hives(m.Groups(1).Value), RegistryView.Default).CreateSubKey(m.Groups(2).Value)
                Continue For
            End If
            m = Regex.Match(sLine, "^(@|""((?:[^""\\]|\\.)*)"")=(""((?:[^""\\]|\\.)*)""|dword:([0-9a-fA-F]{1,8}))$")
            If Not m.Success OrElse oKey Is Nothing Then Continue For
            Dim sName = Unescape(m.Groups(2).Value)
            If m.Groups(4).Success Then
                oKey.SetValue(sName, Unescape(m.Groups(4).Value), RegistryValueKind.String)
            Else
                oKey.SetValue(sName, Convert.ToInt32(m.Groups(5).Value, 16), RegistryValueKind.DWord)
            End If
        Next
        If oKey IsNot Nothing Then oKey.Close()
        Return 0
    End Function

    Private Function Unescape(ByVal s As String) As String
        Return Regex.Replace(s, "\\(.)", "$1")
    End Function

End Module
