' Opens a drive, reads the active profile name from Profiles\Profiles.ini on it, and loads that
' Profile, which then holds the albums and does the synchronising. The constructor must find the
' drive and load a profile before Albums, ActiveProfile or Synch are of use. SwitchProfile can
' later replace the loaded profile.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports PhatDriveSnapshot
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Public Class DMS
    Dim m_Profile As Profile
    Dim m_ParentForm As SkinnableGUI
    Dim m_Default As String = ""
    Dim m_ApplicationPath As String = ""
    Dim m_MediaSynchPath As String = ""
    Dim m_DMSSynchPath As String = ""
    Dim m_DMSDrive As DriveInfo = Nothing
    Const DMS_DosPath As String = "/dos/"

    Public Sub New(ByVal DriveLetter As String, ByVal ApplicationStartupPath As String, ByVal ParentForm As SkinnableGUI, ByVal MediaSynchPath As String, ByVal BassStartupPath As String, ByVal ShowDMSWarnings As Boolean)
        m_ApplicationPath = ApplicationStartupPath
        m_ParentForm = ParentForm
        m_MediaSynchPath = MediaSynchPath
        For Each drive As DriveInfo In System.IO.DriveInfo.GetDrives()
            ' DriveInfo.Name has the form E:\, so DriveLetter must include the colon and backslash
            ' to match. Case is ignored, so e:\ matches as well.
            If drive.Name.ToUpper = UCase(DriveLetter) Then
                m_DMSDrive = drive
                Exit For
            End If
        Next
        If m_DMSDrive Is Nothing Then
            Throw New Exception("Failed to locate or successfully read from DMS cartridge in drive " & DriveLetter & ".")
        End If
        Dim ProfilesIniPath As String = m_DMSDrive.Name & "Profiles\Profiles.ini"
        Dim ProfileIni As New IniFile(ProfilesIniPath)
        Dim ActiveProfileName As String = ProfileIni.GetString("Profiles", "active_profile", "Default")
        SwitchProfile(ActiveProfileName, ShowDMSWarnings)
    End Sub

    Public ReadOnly Property Albums() As AlbumCollection
        Get
            ' Before any profile is loaded, m_Profile is Nothing. The resulting error is caught
            ' and Nothing is returned.
            Try
                Return m_Profile.Albums
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub SwitchProfile(ByVal ProfileName As String, ByVal ShowDMSWarnings As Boolean)
        Dim NewProfile As New Profile(m_ParentForm, m_MediaSynchPath)
        ' m_Profile is replaced only after ReadProfile succeeds, so a failed switch keeps the
        ' previous profile. The rethrow passes on only the message, as a plain Exception.
        Try
            NewProfile.ReadProfile(ProfileName, m_DMSDrive, m_ApplicationPath, ShowDMSWarnings)
            m_Profile = NewProfile
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Sub

    Public ReadOnly Property ActiveProfile() As Profile
        Get
            Return m_Profile
        End Get

    End Property

    Public ReadOnly Property ActiveProfileName() As String
        Get
            If Not m_Profile Is Nothing Then
                Return m_Profile.Name
            Else : Return "<NONE>"
            End If
        End Get
    End Property

    Public Enum SynchType
        SynchType_From_DMS
        SynchType_From_PC
        SynchType_PBX
    End Enum
    Public Sub Synch(ByVal SynchSource As SynchType, Optional ByVal SelectedList() As Integer = Nothing, Optional ByVal SynchMediaPath As String = "")
        If SynchSource = SynchType.SynchType_From_PC Then
            m_Profile.SynchFromPC(SynchMediaPath)
        Else
            ' SynchType_From_DMS and SynchType_PBX are cast by their numeric values, 0 and 2, not
            ' by name. SelectedList is used only on this branch.
            m_Profile.SynchFromDMS(CType(SynchSource, Profile.SynchType), SelectedList)
        End If

    End Sub
End Class
