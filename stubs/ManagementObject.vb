' STAND-IN: Windows' WMI (System.Management.ManagementObject for Win32_LogicalDisk), which is not
' here. It answers FreeSpace, Size and VolumeName for the real disk that holds the current
' directory; the drive letter in the path means nothing on this machine.
Imports System.IO

Namespace Global.System.Management

    Public Class ManagementObject
        Private m_Drive As DriveInfo

        Public Sub New(ByVal path As String)
            Dim Current As String = Directory.GetCurrentDirectory()
            For Each Drive As DriveInfo In DriveInfo.GetDrives()
                If Current.StartsWith(Drive.RootDirectory.FullName) AndAlso (m_Drive Is Nothing OrElse Drive.RootDirectory.FullName.Length > m_Drive.RootDirectory.FullName.Length) Then m_Drive = Drive
            Next
        End Sub

        Public ReadOnly Property Properties(ByVal Name As String) As PropertyData
            Get
                Select Case Name
                    Case "FreeSpace"
                        Return New PropertyData(CULng(m_Drive.AvailableFreeSpace))
                    Case "Size"
                        Return New PropertyData(CULng(m_Drive.TotalSize))
                    Case "VolumeName"
                        Return New PropertyData(m_Drive.VolumeLabel)
                End Select
                Return Nothing
            End Get
        End Property
    End Class

    Public Class PropertyData
        Public ReadOnly Value As Object

        Public Sub New(ByVal Value As Object)
            Me.Value = Value
        End Sub
    End Class

End Namespace
