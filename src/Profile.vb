' Loads a named profile from a DMS drive and keeps its tracks in step with a local media folder,
' reporting progress to the parent SkinnableGUI. ReadProfile reads the profile's keys from
' Profiles\Profiles.ini on the drive and counts the .pbx playlist files in the profile folder. It
' then fills m_Albums with one Album per playlist. SynchFromDMS copies tracks from the drive to
' the media folder and rewrites the playlists for local use, while SynchFromPC copies tracks the
' other way. ReadProfile must run first, because the synch, UpdateProfile and
' UpdateProfileDatabases calls rely on the drive, profile name, ini reader and album collection it
' sets. UpdateProfileDatabases rebuilds the drive databases and then raises the modification
' counter in phatbox.ini.
Option Explicit On

Imports Bass.Net
Imports PhatDriveSnapshot
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Windows.Forms

Public Class Profile
    ''' <summary>
    ''' Chooses the synch mode. Only SynchPBX changes behaviour in SynchFromDMS: it skips copying
    ''' tracks and writing m3u files, but still copies the .pbx files into _Local_Playlists.
    ''' </summary>
    Public Enum SynchType
        SynchType_DMS
        SynchType_PC
        SynchPBX
    End Enum
    ''' <summary>
    ''' Reader for the single Profiles.ini shared by all profiles on the drive. Each profile is a
    ''' section named after the profile. Set only by GetProfileInfo, and UpdateProfile needs it.
    ''' </summary>
    Private m_IniReader As IniFile
    Private m_ApplicationPath As String = ""
    Private m_DMSDrive As System.IO.DriveInfo
    Private m_ParentForm As SkinnableGUI
    Private m_ProfileName As String = ""
    ''' <summary>
    ''' Disc count stored in the ini key num_discs, compared with m_ActualDiscs, the number of .pbx
    ''' files actually found in the profile folder.
    ''' </summary>
    Private m_ProfileDiscs As Integer = 0
    Private m_StartupSound As String = ""
    Private m_Pattern As String = ""
    Private m_AlbumSeek As String = ""
    Private m_ActualDiscs As Integer = 0
    Private m_CurrentDMSPath As String = ""
    Private m_ProfilePath As String = ""
    Private m_TTSVoice As String = ""
    Private m_TTSRate As Integer = 0
    Private m_TTSFormat As Integer = 0
    ''' <summary>
    ''' Root of the local media folder. Tracks are copied into one subfolder per album, and
    ''' playlists go into _Local_Playlists and _DMS_Playlists beneath it.
    ''' </summary>
    Private m_CurrentMediaPath As String = ""
    Private m_PMMDatabase As DMSDatabase
    Private m_Albums As New AlbumCollection
    ''' <summary>
    ''' Declared WithEvents, so each new FileCopy assigned during a synch is hooked to
    ''' m_FileCopier_ProgressChanged, and per-file progress reaches the parent form.
    ''' </summary>
    Private WithEvents m_FileCopier As FileCopy
    Private m_BassStartupPath As String = ""
    ''' <summary>
    ''' The database builder used by UpdateProfileDatabases.
    ''' </summary>
    Private m_DMSDatabase As New DMSDatabase

    Private Function InsertPlaylist(ByVal NewPosition As Integer, ByRef Playlist As Album, ByVal PBXLocation As String) As Boolean
        Return m_Albums.InsertAt(NewPosition, Playlist, PBXLocation)
    End Function

    ''' <summary>
    ''' Binds the profile to the form that receives all synch progress callbacks, and to the local
    ''' media root used by both synch directions.
    ''' </summary>
    Public Sub New(ByVal ParentForm As SkinnableGUI, ByVal MediaSynchPath As String)
        m_ParentForm = ParentForm
        m_CurrentMediaPath = MediaSynchPath
    End Sub
    ''' <summary>
    ''' Public entry point. It stores the drive and loads the profile, and it throws if the drive is
    ''' missing or not ready.
    ''' </summary>
    Public Sub ReadProfile(ByVal ProfileName As String, ByVal DMSDrive As System.IO.DriveInfo, ByVal ApplicationPath As String, ByVal ShowDMSWarnings As Boolean)
        m_DMSDrive = DMSDrive
        GetProfileInfo(ProfileName, m_DMSDrive, ApplicationPath, ShowDMSWarnings)
    End Sub
    Private Sub GetProfileInfo(ByVal ProfileName As String, ByVal DMSDrive As System.IO.DriveInfo, ByVal ApplicationPath As String, ByVal ShowDMSWarnings As Boolean)
        m_ApplicationPath = ApplicationPath
        m_BassStartupPath = ApplicationPath
        m_DMSDrive = DMSDrive

        ' The profile folder is Profiles\<name>\ on the drive root. For example, drive E:\ and
        ' profile Main give E:\Profiles\Main\.
        m_ProfilePath = m_DMSDrive.Name & "Profiles\" & ProfileName & "\"
        If Not m_DMSDrive Is Nothing Then
            If m_DMSDrive.IsReady Then
                Dim Profiles As String = m_DMSDrive.Name & "Profiles\Profiles.ini"
                ' Creates the Profiles folder if needed, so the ini reader has a location for its
                ' file.
                modCommon.EnsureFilePathExists(Profiles)
                m_IniReader = New IniFile(Profiles)
                m_ProfileName = ProfileName
                m_StartupSound = m_IniReader.GetString(ProfileName, "Startup_sound", "")
                ' GetString returns text, which is converted implicitly to Integer. A missing key
                ' gives "0", so the count starts at 0.
                m_ProfileDiscs = m_IniReader.GetString(ProfileName, "num_discs", "0")
                m_Pattern = m_IniReader.GetString(ProfileName, "pattern", "")
                m_AlbumSeek = m_IniReader.GetString(ProfileName, "album_seek", "")
                ' Writing back the values just read adds any missing keys with their defaults, so
                ' every loaded profile ends up with all four keys.
                m_IniReader.WriteString(ProfileName, "Startup_sound", m_StartupSound)
                m_IniReader.WriteString(ProfileName, "num_discs", m_ProfileDiscs)
                m_IniReader.WriteString(ProfileName, "pattern", m_Pattern)
                m_IniReader.WriteString(ProfileName, "album_seek", m_AlbumSeek)

                ' The real disc count is the number of .pbx files in the profile folder. For
                ' example, num_discs=3 with only two .pbx files gives 3 <> 2, and the out-of-synch
                ' warning is shown when warnings are enabled.
                m_ActualDiscs = GetProfilePBXCount(m_DMSDrive.Name & "Profiles\" & ProfileName)
                If m_ActualDiscs <> m_ProfileDiscs Then
                    If ShowDMSWarnings Then
                        System.Windows.Forms.MessageBox.Show("The DMS settings appear to be out of synch.  Your profile shows " & m_ProfileDiscs & " disc(s) have been loaded, but your profile directory contains details for " & m_ActualDiscs & " disc(s).", "PhatHack Media Manager", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification, False)
                    End If
                End If

                'Create this profile manager variable 
                m_PMMDatabase = New DMSDatabase
                Try
                    ' Creates the media folder if it is missing. A failure here is swallowed, so
                    ' loading continues even if the folder cannot be made.
                    TestPaths(m_CurrentDMSPath, m_CurrentMediaPath)
                Catch ex As Exception

                End Try
                ' Rebuilds m_Albums from the profile's .pbx files. This must run before any synch
                ' call, because both synch methods work from this collection.
                ReadProfilePBXs(m_DMSDrive.Name & "Profiles\" & ProfileName, m_BassStartupPath)

                SynchTest()
            Else
                Throw New Exception("DMS drive could not be read because something may have it locked.")
            End If
        Else
            Throw New Exception("DMS drive no longer available whilst reading profile information.")
        End If
    End Sub
    ''' <summary>
    ''' Returns the number of *.pbx files in the folder, adding a trailing backslash and creating
    ''' the folder first. If any exception occurs, the function ends without a Return and gives
    ''' Integer's default of 0.
    ''' </summary>
    Private Function GetProfilePBXCount(ByVal ProfilePBXPath As String) As Integer
        Try
            If Not ProfilePBXPath.EndsWith("\") Then ProfilePBXPath &= "\"
            modCommon.EnsureFilePathExists(ProfilePBXPath)
            Dim Files As String() = System.IO.Directory.GetFiles(ProfilePBXPath, "*.pbx")
            Return Files.Length
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Replaces m_Albums with a fresh collection built from the profile folder and returns how many
    ''' albums were added. If any exception occurs, the function gives the default of 0, and albums
    ''' added before the failure stay in the collection.
    ''' </summary>
    Private Function ReadProfilePBXs(ByVal ProfilePBXPath As String, ByVal BassPath As String) As Integer
        Try

            Dim Files As String() = System.IO.Directory.GetFiles(ProfilePBXPath, "*.pbx")

            Dim fileCursor As Integer = -1
            Dim PlayListCount As Integer = 0
            m_Albums = New AlbumCollection

            'OK we should have an array of pbx files selected 
            Dim oPBXManager As New PBXManager(m_BassStartupPath)
            Dim PBXLocation As String
            ' The file list is used only for its length. The names actually read are P0.pbx,
            ' P1.pbx and so on up to the count minus one, so three .pbx files lead to P0, P1 and
            ' P2 being requested whatever the real file names are.
            For fileCursor = Files.GetLowerBound(0) To Files.GetUpperBound(0)
                PBXLocation = "P" & fileCursor & ".pbx"
                Dim WorkingAlbum As Album = oPBXManager.GetAlbumInfo(ProfilePBXPath, PBXLocation, m_DMSDrive, False)
                If Not WorkingAlbum Is Nothing Then
                    WorkingAlbum.Album_PBXLocation = ProfilePBXPath & "\" & PBXLocation
                    ' Positions are 1-based, so P0.pbx is album 1.
                    WorkingAlbum.AlbumPosition = fileCursor + 1
                    WorkingAlbum.Pattern = m_Pattern
                    ' An unnamed playlist gets a default name from its index, for example P2.pbx
                    ' becomes "Playlist2". The name also serves as the collection key.
                    If WorkingAlbum.Name = "" Then WorkingAlbum.Name = "Playlist" & CStr(fileCursor)
                    WorkingAlbum.AlbumKey = WorkingAlbum.Name
                    m_Albums.Add(WorkingAlbum, WorkingAlbum.AlbumKey)
                    PlayListCount += 1
                Else
                End If
            Next fileCursor
            Return PlayListCount
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' The albums loaded by the last ReadProfile call. Both synch methods and the database build
    ''' work from this collection.
    ''' </summary>
    Public ReadOnly Property Albums() As AlbumCollection
        Get
            Return m_Albums
        End Get
    End Property
    Private Sub TestPaths(ByVal DMSPath As String, ByVal MediaPath As String)
        If Not System.IO.Directory.Exists(DMSPath) = True Then

        End If
        ' Creates the media folder only when a path was given and it does not yet exist. The
        ' creation error is re-thrown as a new exception that keeps only the message.
        If Not System.IO.Directory.Exists(MediaPath) = True And MediaPath > "" Then
            'this path does not exist, so try to create it
            Try
                System.IO.Directory.CreateDirectory(MediaPath)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Counts the subfolders of the media folder. Any error, such as a missing folder, is
    ''' swallowed, so this never stops profile loading.
    ''' </summary>
    Private Sub SynchTest()
        Try
            'Testing whether the profile has been synched - basically checking whether the media path has been created or not.
            If m_CurrentMediaPath > "" Then
                Dim tmpArray() As String = System.IO.Directory.GetDirectories(m_CurrentMediaPath)
                Dim DirectoryCount As Integer = tmpArray.Length
                If DirectoryCount = 0 Then
                    If m_Albums.Count > 0 Then

                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the tracks of the chosen playlists, or of every loaded album when PlayListID is
    ''' omitted, from the DMS drive into per-album folders under the media root. A track is copied
    ''' only if the local copy is missing or older. Each album's playlists and .pbx file are then
    ''' written locally, and the parent form gets exactly one final callback: cancelled, error or
    ''' completed.
    ''' </summary>
    Public Sub SynchFromDMS(ByVal SynchToPerform As SynchType, Optional ByVal PlayListID() As Integer = Nothing)
        Dim Cancelled As Boolean = False
        Dim Errored As Boolean = False
        Dim ErrorObject As Exception = Nothing
        Dim CollectionToSynch As New AlbumCollection
        Dim LocalPath As String = ""
        'We've already read the DMS PBX files into the album collection - so we should be able just to enumerate the albums.
        'Declare some progress variables that inform our parent what is actually going on.
        Dim I, J As Integer
        Dim tmpAlbum As Album
        Dim tmpTrack As Track

        'If we've been given an array of playlists to synch - enumerate through them and add each playlist to our synch collection
        Dim Counter As Integer
        If Not PlayListID Is Nothing Then
            'Enumerate through the passed track IDs and add Playlists to the collection    
            For Counter = PlayListID.GetLowerBound(0) To PlayListID.GetUpperBound(0)
                ' Each ID is passed to m_Albums.Item, and the album found is re-added under its
                ' own key to a separate collection for this run.
                tmpAlbum = m_Albums.Item(PlayListID(Counter))
                CollectionToSynch.Add(tmpAlbum, tmpAlbum.AlbumKey)
            Next
        Else
            'no array has been passed, which means that we're synching the entire profile across.
            CollectionToSynch = m_Albums
        End If

        ' Tells the parent how many albums will be processed, so its overall progress can scale to
        ' that count.
        m_ParentForm.SynchProgressInitialised(SkinnableGUI.SynchType.SynchType_DMS, SkinnableGUI.SynchType.SynchType_PC, CollectionToSynch.Count)
        I = 0
        J = 0
        For Each tmpAlbum In CollectionToSynch
            If Not Cancelled Then
                I += 1
                ' Tracks are read lazily, using the album's pattern, the first time an album is
                ' synched.
                If tmpAlbum.Tracks Is Nothing Then
                    'The PlayList has not yet been read - we need to do that first
                    tmpAlbum.ReadTracks(tmpAlbum.Pattern, False)
                End If
                J = 0

                For Each tmpTrack In tmpAlbum.Tracks
                    J += 1
                    'Okay declare a var to hold the current track's DMS location.
                    'Now translate it into a composite path on our local system.
                    'First replace the /dos/data/ path with the DMS drive letter:\
                    Dim ChangedPath As String = tmpTrack.TrackDMSLocation
                    ' Converts the device path to a Windows path on the mounted drive. For
                    ' example, "/dos/data/Media_Main/Rock/a.mp3" with drive E:\ becomes
                    ' "E:\Media_Main\Rock\a.mp3", and LocalFile is "a.mp3".
                    ChangedPath = ChangedPath.Replace("/dos/data/", m_DMSDrive.Name)
                    'Now change the / slash (on linux) to the \ slash (on windows)
                    ChangedPath = ChangedPath.Replace("/", "\")
                    Dim LocalFile As String = ChangedPath.Substring(ChangedPath.LastIndexOf("\") + 1)
                    ' The progress callback receives Cancelled, and the flag is checked right
                    ' after it. Once set, the remaining tracks and albums are skipped but the
                    ' loops still run to the end.
                    m_ParentForm.SynchProgressChanged(I, J, tmpAlbum.Tracks.Count, tmpAlbum.Name, LocalFile, Cancelled)

                    If Not Cancelled Then

                        ' Colons and the other characters not allowed in a Windows folder name are
                        ' removed, so "Disc: 1" becomes "Disc 1".
                        LocalPath = m_CurrentMediaPath & "\" & DMSDatabase.ReplaceInvalidFileNameCharacters(tmpAlbum.Name)
                        If Not System.IO.Directory.Exists(LocalPath) Then
                            Try
                                System.IO.Directory.CreateDirectory(LocalPath)
                            Catch ex As Exception
                                ErrorObject = ex
                                Cancelled = True : Errored = True
                            End Try
                        End If
                        'Now lets see whether the file exists on the local location!

                        Try
                            ' A track whose source file is missing from the drive is skipped
                            ' silently, with no error raised.
                            If System.IO.File.Exists(ChangedPath) Then
                                Dim WriteFileToDMS As Boolean
                                If SynchToPerform <> SynchType.SynchPBX Then
                                    WriteFileToDMS = True
                                    If System.IO.File.Exists(LocalPath & "\" & LocalFile) Then
                                        Dim FI As System.IO.FileInfo = New System.IO.FileInfo(LocalPath & "\" & LocalFile)
                                        Dim DMSSourceFI As System.IO.FileInfo = New System.IO.FileInfo(ChangedPath)
                                        ' Copies only when the drive's file was written later than
                                        ' the local copy. Equal timestamps mean no copy.
                                        WriteFileToDMS = (DMSSourceFI.LastWriteTime > FI.LastWriteTime)
                                    Else
                                        WriteFileToDMS = True
                                    End If
                                    If WriteFileToDMS Then
                                        m_FileCopier = New FileCopy
                                        m_FileCopier.SourceURL = ChangedPath
                                        m_FileCopier.DestPath = LocalPath & "\" & LocalFile
                                        m_FileCopier.DownloadFile("", "")
                                    End If
                                End If
                            Else
                                'The source file no longer exists on the local filesystem
                            End If
                        Catch ex As Exception
                            ErrorObject = ex
                            Cancelled = True : Errored = True

                        End Try
                    End If
                Next
                ' Playlist output is written only for albums whose tracks all finished without a
                ' cancel or error.
                If Not Cancelled Then
                    'Don't write local playlists if we're synching to PBX mode
                    If SynchToPerform <> SynchType.SynchPBX Then
                        ' WriteLocalM3u points the playlist at the copied files in LocalPath, and
                        ' WriteLocalDMSM3u points a second copy at the files on the mounted drive.
                        ' Both read tmpAlbum.PlayListLocation.
                        WriteLocalM3u(tmpAlbum, tmpAlbum.PlayListLocation, m_CurrentMediaPath, LocalPath)
                        WriteLocalDMSM3u(tmpAlbum.PlayListLocation, m_CurrentMediaPath)
                    End If

                    ' The album's .pbx file is copied here in every mode, overwriting any earlier
                    ' copy with the same file name.
                    Dim DMSPBX As String = m_CurrentMediaPath & "\_Local_Playlists"
                    If Not System.IO.Directory.Exists(DMSPBX) Then System.IO.Directory.CreateDirectory(DMSPBX)

                    Try
                        Dim ch As Integer = tmpAlbum.Album_PBXLocation.LastIndexOf("\")
                        Dim FN As String = tmpAlbum.Album_PBXLocation.Substring(ch + 1)
                        ' A failure copying the .pbx file shows a warning but neither cancels the
                        ' synch nor reports an error to the parent.
                        System.IO.File.Copy(tmpAlbum.Album_PBXLocation, DMSPBX & "\" & FN, True)
                    Catch ex As Exception
                        System.Windows.Forms.MessageBox.Show("Error occured whilst synching to DMS." & vbCrLf & vbCrLf & ex.Message, "PhatHack Media Manager", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification, False)
                    End Try

                End If
            End If
        Next
        If Cancelled Then
            If Not Errored Then
                System.Windows.Forms.MessageBox.Show("Synch from DMS was cancelled.", "PhatHack Media Manager", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification, False)
                m_ParentForm.SynchProgressCancelled()
            Else
                m_ParentForm.SynchProgressErrorOccured(I, J, ErrorObject)
            End If
        Else
            m_ParentForm.SynchProgressCompleted()
        End If
    End Sub
    Private Sub CreateSynchPBX(ByVal SourcePBX As String, ByVal DestinationPBX As String)
    End Sub
    ''' <summary>
    ''' True when the file phathack.rat exists in the root of the DMS drive, and False when no drive
    ''' is set.
    ''' </summary>
    Private Function RationalisationPerformed() As Boolean
        If Not m_DMSDrive Is Nothing Then
            Return System.IO.File.Exists(m_DMSDrive.Name & "phathack.rat")
        Else
            Return False
        End If
    End Function
    Public Sub RationaliseDMS()
        If Not m_DMSDrive Is Nothing Then
            If RationalisationPerformed() Then
                If IsNewDMS() Then
                Else
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Counts the directories in the drive root. The upper bound is the count minus one, and the
    ''' code subtracts one more, so six directories give 5 - 1 = 4 and the result True. Any other
    ''' count gives False.
    ''' </summary>
    Private Function IsNewDMS() As Boolean
        Dim MaxPBXDiscID As Integer = -1
        Dim DMS As New System.IO.DirectoryInfo(m_DMSDrive.Name)
        MaxPBXDiscID = DMS.GetDirectories.GetUpperBound(0) - 1
        If MaxPBXDiscID = 4 Then
            'This is a new DMS
            Return True
        Else
            'This is an existing DMS
            Return False
        End If
    End Function
    ''' <summary>
    ''' Copies the tracks of the playlists supplied by the parent form from the local media folder
    ''' onto the DMS drive, under Media_&lt;profile name&gt;. A file is written only when the drive
    ''' copy is missing or older than the source. It throws when no parent form is bound or the
    ''' parent supplies no playlist collection.
    ''' </summary>
    Public Sub SynchFromPC(ByVal SourceMediaDirectory As String)
        Dim Cancelled As Boolean = False
        Dim Errored As Boolean = False
        Dim ReportToLibrary As Boolean = True
        Dim Playlists As Collection = Nothing
        If Not m_ParentForm Is Nothing Then
            ' The parent fills Playlists with the albums to send. If it leaves the collection as
            ' Nothing, the exception at the end of this method is raised.
            m_ParentForm.SynchRequestPlaylist(Playlists)
            If Not Playlists Is Nothing Then

                Dim BypassFile As Boolean = False
                Dim ErrorObject As Exception = Nothing
                Dim LocalFilename As String = ""
                m_ParentForm.SynchProgressInitialised(SkinnableGUI.SynchType.SynchType_PC, SkinnableGUI.SynchType.SynchType_DMS, Playlists.Count)
                Dim I As Integer = 0, J As Integer = 0
                For Each tmpAlbum As Album In Playlists
                    If Not Cancelled Then
                        I += 1
                        If tmpAlbum.Tracks Is Nothing Then
                            'The PlayList has not yet been read - we need to do that first
                            tmpAlbum.ReadTracks(tmpAlbum.Pattern, False)
                        End If
                        J = 0
                        For Each tmpTrack As Track In tmpAlbum.Tracks
                            J += 1

                            'copy the file(s) across
                            'Calculate effective DMS filename by replacing the media paths with the sharename and replace \ with /

                            Dim ChangedPath As String = tmpTrack.TrackDMSLocation
                            Dim TranslatedPath As String = tmpTrack.TrackDMSLocation

                            ' Maps the local path to the device form and then to the mounted
                            ' drive. For example, source C:\Music, track C:\Music\Rock\a.mp3 and
                            ' profile Main give "/dos/data/Media_Main/Rock/a.mp3", then
                            ' "E:\Media_Main\Rock\a.mp3" on drive E:\. String.Replace is
                            ' case-sensitive, so a source folder written in a different case is
                            ' left unmapped.
                            ChangedPath = ChangedPath.Replace(SourceMediaDirectory, "/dos/data/Media_" & m_ProfileName)
                            ChangedPath = ChangedPath.Replace("\", "/")
                            TranslatedPath = ChangedPath.Replace("/dos/data/", m_DMSDrive.Name)
                            TranslatedPath = TranslatedPath.Replace("/", "\")
                            ' The destination file name comes from the track's FileName, not from
                            ' the last segment of the translated path.
                            LocalFilename = tmpTrack.FileName
                            m_ParentForm.SynchProgressChanged(I, J, tmpAlbum.Tracks.Count, tmpAlbum.Name, LocalFilename, Cancelled)

                            If Not Cancelled Then

                                'Now check whether the destination path exists
                                Dim DestinationTrimmedPath As String = TranslatedPath.Substring(0, TranslatedPath.LastIndexOf("\"))

                                If Not System.IO.Directory.Exists(DestinationTrimmedPath) Then
                                    Try
                                        System.IO.Directory.CreateDirectory(DestinationTrimmedPath)
                                    Catch ex As Exception
                                        ErrorObject = ex
                                        Cancelled = True : Errored = True
                                    End Try
                                End If
                                'Now check whether a palylist already exists in the destination path name
                                Try
                                    ' Here TrackDMSLocation holds the local source file. A missing
                                    ' source is skipped with no error.
                                    If System.IO.File.Exists(tmpTrack.TrackDMSLocation) Then
                                        Dim WriteFileToDMS As Boolean = True
                                        If System.IO.File.Exists(DestinationTrimmedPath & "\" & LocalFilename) Then
                                            Dim FI As System.IO.FileInfo = New System.IO.FileInfo(DestinationTrimmedPath & "\" & LocalFilename)
                                            Dim PCSourceFI As System.IO.FileInfo = New System.IO.FileInfo(tmpTrack.TrackDMSLocation)
                                            ' Copies only when the PC file was written after the
                                            ' drive's copy. Equal timestamps mean no copy.
                                            WriteFileToDMS = (PCSourceFI.LastWriteTime > FI.LastWriteTime)
                                        Else
                                            WriteFileToDMS = True

                                        End If
                                        If WriteFileToDMS Then
                                            m_FileCopier = New FileCopy
                                            m_FileCopier.SourceURL = tmpTrack.TrackDMSLocation
                                            m_FileCopier.DestPath = DestinationTrimmedPath & "\" & LocalFilename
                                            m_FileCopier.DownloadFile("", "")
                                        End If
                                    Else
                                        'The source file no longer exists on the local filesystem
                                    End If
                                Catch ex As Exception
                                    ErrorObject = ex
                                    Cancelled = True : Errored = True
                                End Try
                            End If
                        Next
                    End If
                Next
                If Cancelled Then
                    If Not Errored Then
                        System.Windows.Forms.MessageBox.Show("Synch from PC was cancelled.", "PhatHack Media Manager", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification, False)
                        m_ParentForm.SynchProgressCancelled()
                    Else
                        m_ParentForm.SynchProgressErrorOccured(I, J, ErrorObject)
                    End If
                Else
                    m_ParentForm.SynchProgressCompleted()
                End If
            Else
                Throw New Exception("Unable to Synch from the Media Playlist as the Media Manager application using the DMS library did not provide a media collection.")
            End If
        Else
            Throw New Exception("Unable to Synch from the Media Playlist as the Media Manager application using the DMS library has not bound itself to the library in the correct manner.")
        End If
    End Sub

    ''' <summary>
    ''' Leaves m_ParentForm and the media path unset. With this constructor SynchFromPC throws its
    ''' binding exception, and the progress callbacks have no form to call.
    ''' </summary>
    Public Sub New(ByVal BassStartupPath As String)
        m_BassStartupPath = BassStartupPath
    End Sub
    ''' <summary>
    ''' Rewrites a device playlist so its entries point at the mounted drive, and saves it under
    ''' &lt;media root&gt;\_DMS_Playlists with the source file's name. The source is read with the
    ''' system default encoding and written as code page 1252, overwriting any existing file. For
    ''' example, a line "/dos/data/Media_Main/a.mp3" with drive E:\ becomes "E:\Media_Main\a.mp3".
    ''' </summary>
    Private Sub WriteLocalDMSM3u(ByVal SourceM3uFile As String, ByVal DestinationLocation As String)
        Dim NewM3u As String

        Dim oM3uReader As System.IO.StreamReader
        Dim oM3uWriter As System.IO.StreamWriter

        oM3uReader = New System.IO.StreamReader(SourceM3uFile, System.Text.Encoding.Default)
        Dim tmpFileBits() As String
        Dim ReadM3u As String = oM3uReader.ReadToEnd
        oM3uReader.Close()
        tmpFileBits = SourceM3uFile.Split("\")
        'Form a new path for the new m3u
        Dim LocalFile As String = tmpFileBits(tmpFileBits.GetUpperBound(0)).Replace("\", "")
        NewM3u = ReadM3u.Replace("/dos/data/", m_DMSDrive.Name)
        NewM3u = NewM3u.Replace("/", "\")
        'First check to see if the local playlist path exists
        If Not System.IO.Directory.Exists(DestinationLocation & "\_DMS_Playlists\") Then
            System.IO.Directory.CreateDirectory(DestinationLocation & "\_DMS_Playlists\")
        End If
        Dim m3uEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        oM3uWriter = New System.IO.StreamWriter(DestinationLocation & "\_DMS_Playlists\" & LocalFile, False, m3uEncoding)
        oM3uWriter.Write(NewM3u)
        oM3uWriter.Close()
    End Sub
    ''' <summary>
    ''' Rewrites a device playlist so its entries point at the local copies made by SynchFromDMS,
    ''' saving it under &lt;media root&gt;\_Local_Playlists with the source file's name. It uses the
    ''' same encodings as WriteLocalDMSM3u, and the album's Tracks must already be loaded.
    ''' </summary>
    Private Sub WriteLocalM3u(ByVal vAlbum As Album, ByVal SourceM3uFile As String, ByVal DestinationLocation As String, ByVal DestinationAlbumPath As String)
        'Writes a local version of the playlist so that the local iPod or portable media player is able to cope with the files
        'Need to change all path names to point to the device playlist name (r: or e: or f: or whatever) 

        'Open the file for writing
        Dim NewM3u As String
        Dim oM3uReader As System.IO.StreamReader
        Dim oM3uWriter As System.IO.StreamWriter

        oM3uReader = New System.IO.StreamReader(SourceM3uFile, System.Text.Encoding.Default)
        Dim tmpFileBits() As String
        Dim LocalFile As String
        Dim ReadM3u As String = oM3uReader.ReadToEnd
        oM3uReader.Close()
        tmpFileBits = SourceM3uFile.Split("\")
        LocalFile = tmpFileBits(tmpFileBits.GetUpperBound(0)).Replace("\", "")

        NewM3u = ReadM3u
        'We need to rewrite all path information
        Dim ReplaceString As String = ""
        ' Replacements run in track order on the whole text, so a track path that is a prefix of
        ' another track's path also changes part of that later entry.
        For Each tmpTrack As Track In vAlbum.Tracks
            ' Each track's location is brought into the /dos/data/ form with forward slashes used
            ' inside the playlist. The matching text is then replaced by the track's local path,
            ' the album's copy folder DestinationAlbumPath\file name. Lines matching no track stay
            ' as they were.
            ReplaceString = tmpTrack.TrackDMSLocation.Replace(m_DMSDrive.Name, "/dos/data/")
            ReplaceString = ReplaceString.Replace("\", "/")
            NewM3u = NewM3u.Replace(ReplaceString, DestinationAlbumPath & "\" & tmpTrack.FileName)
        Next
        'First check to see if the local playlist path exists
        If Not System.IO.Directory.Exists(DestinationLocation & "\_Local_Playlists\") Then
            System.IO.Directory.CreateDirectory(DestinationLocation & "\_Local_Playlists\")
        End If
        Dim m3uEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        oM3uWriter = New System.IO.StreamWriter(DestinationLocation & "\_Local_Playlists\" & LocalFile, False, m3uEncoding)
        oM3uWriter.Write(NewM3u)
        oM3uWriter.Close()

    End Sub
    ''' <summary>
    ''' Lists the manifest resource names of the running assembly. GetDatabaseSchema is the only
    ''' caller.
    ''' </summary>
    Private Function GetListOfEmbeddedResources() As System.Array
        Dim executingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Return executingAssembly.GetManifestResourceNames()

    End Function
    ''' <summary>
    ''' Returns the text of the embedded resource whose name matches
    ''' "CalraTra.DMSManager.PMMDatabase.txt" in any letter case, or an empty string when no
    ''' resource matches.
    ''' </summary>
    Private Function GetDatabaseSchema() As String
        Dim ResourceAsString As String = ""
        Dim Resources As System.Array = GetListOfEmbeddedResources()
        Dim I As Long
        For I = LBound(Resources) To UBound(Resources)
            If Resources(I).ToString.ToUpper = "CalraTra.DMSManager.PMMDatabase.txt".ToUpper Then
                Dim executingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
                Dim strmSchema As System.IO.Stream = executingAssembly.GetManifestResourceStream(Resources(I).ToString)
                Dim strmReader As New System.IO.StreamReader(strmSchema)
                ResourceAsString = strmReader.ReadToEnd
                Exit For
            End If
        Next
        Return ResourceAsString

    End Function
    ''' <summary>
    ''' The profile name set by the last successful ReadProfile, or empty before then.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return m_ProfileName
        End Get
    End Property

    ''' <summary>
    ''' Forwards per-file copy progress from the current FileCopy to the parent form, which is what
    ''' moves its per-track progress display.
    ''' </summary>
    Private Sub m_FileCopier_ProgressChanged(ByRef sender As FileCopy) Handles m_FileCopier.ProgressChanged
        m_ParentForm.SynchTrackProgressChanged(sender)
    End Sub
    Public ReadOnly Property ProfilePath() As String
        Get
            ' Adds the trailing backslash to the stored field itself, so the value stays
            ' normalised after the first read.
            If Not m_ProfilePath.EndsWith("\") Then m_ProfilePath &= "\"
            Return m_ProfilePath
        End Get
    End Property

    ''' <summary>
    ''' Saves the in-memory profile values, including any disc count set through UpdateDiscs, back
    ''' into Profiles.ini. It also writes a fixed product section, and it throws when no profile has
    ''' been read yet.
    ''' </summary>
    Public Sub UpdateProfile()
        'take all our raw data, and stuff it into a profile key/pair
        If Not m_IniReader Is Nothing Then


            m_IniReader.WriteString(m_ProfileName, "Startup_sound", m_StartupSound)
            m_IniReader.WriteString(m_ProfileName, "num_discs", m_ProfileDiscs)
            m_IniReader.WriteString(m_ProfileName, "pattern", m_Pattern)
            m_IniReader.WriteString(m_ProfileName, "album_seek", m_AlbumSeek)

            m_IniReader.WriteString("product", "product_name", "PhatHack Media Manager")
            m_IniReader.WriteString("product", "product_version", "4,0,0,7")
        Else
            Throw New Exception("There is no profile active.")
        End If
    End Sub
    ''' <summary>
    ''' Changes only the in-memory disc count. UpdateProfile must be called afterwards to save it to
    ''' num_discs.
    ''' </summary>
    Public WriteOnly Property UpdateDiscs() As Integer
        Set(ByVal value As Integer)
            m_ProfileDiscs = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the drive's databases from the loaded albums, reporting progress through the given
    ''' controls. It then finds the system drive tied to this DMS and raises the modification
    ''' counter in its phatbox.ini.
    ''' </summary>
    Public Sub UpdateProfileDatabases(ByRef OverAllProgressText As System.Windows.Forms.Label, ByRef OverAllProgressBar As System.Windows.Forms.ProgressBar, _
                                      ByRef CurrentProgressText As System.Windows.Forms.Label, ByRef CurrentProgressBar As System.Windows.Forms.ProgressBar, _
                                      ByRef TaskSplitProgressBar As System.Windows.Forms.ProgressBar, ByVal TTSVoice As String, _
                                      ByVal TTSRate As Integer, ByVal TTSFormat As Integer, ByVal UserPhatSortOptions As PhatSortOptions)
        m_DMSDatabase.BuildDMSDatabases(m_DMSDrive.Name, m_ProfilePath, m_Albums, m_ApplicationPath, OverAllProgressText, OverAllProgressBar, CurrentProgressText, CurrentProgressBar, TaskSplitProgressBar, TTSVoice, TTSRate, TTSFormat, UserPhatSortOptions)
        'Now we need to increment the modification number.
        Dim Snapshot As DriveSnapshot = New DriveSnapshot
        Snapshot.TakeDriveSnapshot("", "")
        ' The snapshot maps the DMS drive to a disk ID, and that ID to the drive holding
        ' phatbox.ini.
        Dim DMSDiskID As String = Snapshot.GetDMSDiskID(m_DMSDrive.Name)
        Dim SysDrive As String = Snapshot.GetPhtSysDrive(DMSDiskID)
        If Not SysDrive.EndsWith("\") Then SysDrive &= "\"
        Dim StatusFile As String = SysDrive & "phatbox.ini"
        Dim Status As IniFile = New IniFile(StatusFile)
        ' A missing value counts as 0, so the first update writes 1, and an existing 7 becomes 8.
        Dim StatusCount As Integer = Status.GetInteger("Phatbox", "modification", 0)
        StatusCount += 1
        Status.WriteInteger("Phatbox", "modification", StatusCount)
    End Sub

End Class
