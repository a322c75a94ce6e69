' Stand-in for the library that maps a cartridge drive to its disk and to that disk's PHTSYS
' system partition, which holds phatbox.ini. The stand-in cartridge has one partition, so a
' disk is known by its drive and the system drive is the cartridge drive itself.
Namespace PhatDriveSnapshot
    Public Class DriveSnapshot
        Private m_Drives As New List(Of String)

        ''' <summary>
        ''' Notes the drives there are now; the arguments are not needed for local drives.
        ''' </summary>
        Public Sub TakeDriveSnapshot(ByVal ComputerName As String, ByVal Options As String)
            m_Drives.Clear()
            For Each Drive As IO.DriveInfo In IO.DriveInfo.GetDrives()
                m_Drives.Add(Drive.Name)
            Next
        End Sub

        ''' <summary>
        ''' The ID of the disk holding the drive, or "" when the snapshot has no such drive.
        ''' </summary>
        Public Function GetDMSDiskID(ByVal DriveName As String) As String
            For Each Drive As String In m_Drives
                If Drive.ToUpper = DriveName.ToUpper Then Return Drive
            Next
            Return ""
        End Function

        Public Function GetPhtSysDrive(ByVal DiskID As String) As String
            Return DiskID
        End Function
    End Class
End Namespace
