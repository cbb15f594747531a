' Converts between drive-letter paths and UNC network paths with the Windows WNetGetConnection and
' GetDriveType calls. GetUNCPath asks Windows for the network name behind the drive of an "X:..."
' path and appends the rest of the path, and GetUNCPathShort does the same lookup for a bare drive
' name. CacheMappedDrives fills two parallel arrays with the upper-cased UNC root and the drive
' name of each network drive. GetCachedMappedDrive uses those arrays to turn a UNC path back into
' a drive-letter path without querying the network, so the cache has to be filled first.
' fDriveType turns the Windows drive-type code into the text label that the other routines compare
' against.
Imports System.IO
Imports System.Runtime.InteropServices

Public Module SWBLUNC
    Private Const DRIVE_UNKNOWN = 0
    Private Const DRIVE_ABSENT = 1
    Private Const DRIVE_REMOVABLE = 2
    Private Const DRIVE_FIXED = 3
    Private Const DRIVE_REMOTE = 4
    Private Const DRIVE_CDROM = 5
    Private Const DRIVE_RAMDISK = 6

    Private Const ERROR_BAD_DEVICE = 1200&
    Private Const ERROR_CONNECTION_UNAVAIL = 1201&
    Private Const ERROR_EXTENDED_ERROR = 1208&
    Private Const ERROR_MORE_DATA = 234
    Private Const ERROR_NOT_SUPPORTED = 50&
    Private Const ERROR_NO_NET_OR_BAD_PATH = 1203&
    Private Const ERROR_NO_NETWORK = 1222&
    Private Const ERROR_NOT_CONNECTED = 2250&
    Private Const NO_ERROR = 0

    Private Declare Function WNetGetConnection Lib "mpr.dll" _
       Alias "WNetGetConnectionA" (ByVal lpszLocalName As String,
       ByVal lpszRemoteName As String, ByRef cbRemoteName As Integer) As Integer

    Private Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Int32

    ''' <summary>
    ''' Parallel arrays with one slot per possible drive letter (indexes 0 to 25), where the same
    ''' index holds a UNC root and its drive name; mNumUsedDrives counts the filled slots, and only
    ''' those are read.
    ''' </summary>
    Dim mMappedDrives(25) As String
    Dim mUsedDriveLetters(25) As String
    Dim mNumUsedDrives As Integer

    Public Function GetUNCPath(sLocalPath As String) As String
        ' On any runtime error an error box is shown, and the function returns the value it
        ' already holds, which is the input path set just below.
        On Error GoTo L1

        Dim lReturn As Integer
        Dim sTemp As String
        Dim sMessage As String

        GetUNCPath = sLocalPath

        ' A path whose second character is not a colon, such as a UNC or relative path, is
        ' returned unchanged.
        If Mid(sLocalPath, 2, 1) <> ":" Then
            Exit Function
        End If

        sMessage = ""

        '   Buffer space to receive data
        sTemp = Space(255)

        '   The WNetGetConnection function retrieves the name of the network resource
        '   associated with a local device.
        ' Only the drive (e.g. "Z:") names the connection; the rest of the path is appended below.
        lReturn = WNetGetConnection(Left(sLocalPath, 2), sTemp, Len(sTemp))

        '   Handle the return code from WNetGetConnection.
        Select Case lReturn
            Case ERROR_BAD_DEVICE
                sMessage = "Error: Bad Device"
            Case ERROR_CONNECTION_UNAVAIL
                sMessage = "Error: Connection Un-Available"
            Case ERROR_EXTENDED_ERROR
                sMessage = "Error: Extended Error"
            Case ERROR_MORE_DATA
                sMessage = "Error: More Data"
            Case ERROR_NOT_SUPPORTED
                sMessage = "Error: Feature not Supported"
            Case ERROR_NO_NET_OR_BAD_PATH
                sMessage = "Error: No Network Available or Bad Path"
            Case ERROR_NO_NETWORK
                sMessage = "Error: No Network Available"
            Case ERROR_NOT_CONNECTED
                sMessage = "Error: Not Connected"
            Case NO_ERROR
        End Select

        ' An empty message counts as success: null characters and padding are stripped from the
        ' buffer, and the path after the drive is appended. For example, Z: mapped to \\srv\share
        ' turns Z:\data\a.txt into \\srv\share\data\a.txt.
        If Len(sMessage) = 0 Then
            '   Replace the null string character.
            GetUNCPath = Trim(Replace(sTemp, vbNullChar, "")) & Mid(sLocalPath, 3)
        Else
            GetUNCPath = sLocalPath
        End If
        Exit Function

L1:
        ErrMsgBox(Err.Description, Nothing, True)
        Resume L0
L0:
    End Function

    ''' <summary>
    ''' Returns True and sets uncPath only when the lookup succeeds; otherwise uncPath is left
    ''' untouched, and any runtime error also ends in False.
    ''' </summary>
    Public Function GetUNCPathShort(driveLetter As String, ByRef uncPath As String) As Boolean
        On Error GoTo L0

        Dim sTemp As String
        Dim lResult As Integer

        ' Buffer space to receive data
        sTemp = Space(255)

        ' See GetUNCPath method for additional comments
        lResult = WNetGetConnection(driveLetter, sTemp, Len(sTemp))

        If lResult = NO_ERROR Then
            uncPath = sTemp
            uncPath = Replace(uncPath, vbNullChar, "")
            uncPath = Trim(uncPath)
            Return True
        End If
L0:     Return False
    End Function

    ' Cache all UNC Path information to avoid common network delays
    Public Sub CacheMappedDrives()
        Dim strDriveName As String

        ' Only the count is reset; old array entries past the new count stay but are never read.
        mNumUsedDrives = 0

        For Each strDriveName In Directory.GetLogicalDrives
            Select Case fDriveType(strDriveName)
                Case "Network Drive"
                    ' Remove any ending "\" from name
                    If strDriveName.EndsWith("\") Then
                        ' GetLogicalDrives gives names such as "Z:\". Cutting to "Z:" lets the
                        ' cached letter join the remainder of a UNC path, which starts with a
                        ' backslash.
                        strDriveName = strDriveName.Substring(0, 2)
                    End If
                    Dim uncPath As String = ""
                    If GetUNCPathShort(strDriveName, uncPath) Then
                        ' Stored upper-cased so that GetCachedMappedDrive, which upper-cases its
                        ' input, matches regardless of case.
                        mMappedDrives(mNumUsedDrives) = UCase(uncPath)
                        mUsedDriveLetters(mNumUsedDrives) = strDriveName
                        mNumUsedDrives = mNumUsedDrives + 1
                    End If
            End Select
        Next
    End Sub

    Public Function GetCachedMappedDrive(uncPath As String) As String
        ' Only paths starting with "\\" are tried; anything else, or a UNC path with no matching
        ' root, is returned unchanged.
        If Left(uncPath, 2) = "\\" Then
            Dim uPath As String
            Dim X As Integer

            uPath = UCase(uncPath)

            For X = 0 To mNumUsedDrives - 1
                ' The cached root has to be a prefix, followed by a backslash or by the end of the
                ' path, since InStr with an empty search string returns 1. For example, root
                ' \\SRV\SHARE (11 characters) matches \\srv\share\a.txt and gives Z:\a.txt, but
                ' not \\srv\shareb\a.txt. The first match in enumeration order wins, and the
                ' remainder keeps its original case.
                If mMappedDrives(X) = Left(uPath, Len(mMappedDrives(X))) AndAlso InStr("\", Mid(uPath, Len(mMappedDrives(X)) + 1, 1)) > 0 Then
                    Return mUsedDriveLetters(X) & Mid(uncPath, Len(mMappedDrives(X)) + 1)
                End If
            Next
        End If
        Return uncPath
    End Function

    Private Function fDriveType(strDriveName As String) As String
        Dim intRetVal As Integer, strDriveType As String

        strDriveType = ""
        ' GetDriveType expects a root name such as "C:\", which is the form GetLogicalDrives
        ' supplies; a code outside the listed ones yields an empty string.
        intRetVal = GetDriveType(strDriveName)
        Select Case intRetVal
            Case DRIVE_UNKNOWN
                strDriveType = "Unknown Drive Type"
            Case DRIVE_ABSENT
                strDriveType = "Drive does not exist"
            Case DRIVE_REMOVABLE
                strDriveType = "Removable Media"
            Case DRIVE_FIXED
                strDriveType = "Fixed Drive"
            Case DRIVE_REMOTE
                strDriveType = "Network Drive"
            Case DRIVE_CDROM
                strDriveType = "CD Rom"
            Case DRIVE_RAMDISK
                strDriveType = "Ram Disk"
        End Select
        fDriveType = strDriveType
    End Function

    Public Sub sListAllDrives()
        Dim strDriveName As String
        Dim lDrives As Integer

        '   The GetLogicalDrives method returns a string array
        '   that contains the names of all of the logical drives
        '   on your computer
        Dim drives As String() = Directory.GetLogicalDrives
        For lDrives = 0 To drives.Length - 1
            strDriveName = drives(lDrives)
            Select Case fDriveType(strDriveName)
                Case "Removable Media"
                Case "CD Rom"
                Case "Fixed Drive"
                Case "Network Drive"
            End Select
        Next
    End Sub

End Module
