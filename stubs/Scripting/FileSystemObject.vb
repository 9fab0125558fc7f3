' Stand-in for the COM scripting runtime (Scripting.FileSystemObject, Drives, Drive): only the
' members that the setup program calls, computed from System.IO.DriveInfo for the drives Mono reports.
Namespace Scripting

    Public Class FileSystemObject
        Public Function GetDrive(ByVal DriveSpec As String) As Drive
            Return New Drive(New IO.DriveInfo(DriveSpec))
        End Function
    End Class

    ' The setup program only declares a variable of this type.
    Public Class Drives
    End Class

    Public Class Drive
        Private ReadOnly Info As IO.DriveInfo

        Friend Sub New(ByVal Info As IO.DriveInfo)
            Me.Info = Info
        End Sub

        Public ReadOnly Property DriveType As IO.DriveType
            Get
                Return Info.DriveType
            End Get
        End Property

        ' Empty for a drive that is not a network drive.
        Public ReadOnly Property ShareName As String
            Get
                Return If(Info.DriveType = IO.DriveType.Network, Info.Name, "")
            End Get
        End Property

        ' The letter of a "X:\" drive; Mono's root "/" has none.
        Public ReadOnly Property DriveLetter As String
            Get
                Return If(Info.Name Like "[A-Za-z]:*", Info.Name.Substring(0, 1), "")
            End Get
        End Property
    End Class

End Namespace
