' Connects to and disconnects from Windows network shares through the mpr.dll WNet functions, and
' lists the logical drives that the shell path check reports as network paths. MapDrive fills a
' NETRESOURCE for a disk share and passes it by reference to WNetAddConnection2. It turns the
' numeric result into True, or into a logged False. UnMapDrive cancels a connection by drive
' letter, and MappedDrives filters Directory.GetLogicalDrives through PathIsNetworkPath.
Imports System.IO
Imports System.Runtime.InteropServices
Public Class MapDrive
  ' Windows API
  <System.Runtime.InteropServices.DllImport("mpr.dll", EntryPoint:="WNetAddConnection2A", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
  Public Shared Function WNetAddConnection2(ByRef lpNetResource As NETRESOURCE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpPassword As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpUserName As String, ByVal dwFlags As Integer) As Integer
  End Function
  <System.Runtime.InteropServices.DllImportAttribute("mpr", EntryPoint:="WNetCancelConnection2A", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
  Public Shared Function WNetCancelConnection2(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpName As String, ByVal dwFlags As Integer, ByVal fForce As Integer) As Integer
  End Function
  <System.Runtime.InteropServices.DllImportAttribute("shlwapi", EntryPoint:="PathIsNetworkPathA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
  Private Shared Function PathIsNetworkPath(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszPath As String) As Integer
  End Function
  ''' <summary>
  ''' The fields must stay in this order because the structure is marshalled by reference into the
  ''' native call; members the code never sets stay zero or Nothing.
  ''' </summary>
  Public Structure NETRESOURCE
    Public dwScope As Integer
    Public dwType As Integer
    Public dwDisplayType As Integer
    Public dwUsage As Integer
    Public lpLocalName As String
    Public lpRemoteName As String
    Public lpComment As String
    Public lpProvider As String
  End Structure
  Public Const RESOURCETYPE_DISK As Long = &H1&
  Public Const ForceDisconnect As Integer = 1
  ''' <summary>
  ''' Returns True only when the API returns 0; every nonzero code is written through Logger.fLog
  ''' and yields False, with the code itself appended in the Case Else message.
  ''' </summary>
  Public Function MapDrive(ByVal UNCPath As String, ByVal user As String, ByVal pass As String) As Boolean
    Dim nr As NETRESOURCE = New NETRESOURCE()
    Dim iRes As Integer
    nr.lpRemoteName = UNCPath
    ' An empty local name asks the API to open the connection without redirecting a drive letter
    ' to it.
    nr.lpLocalName = ""
    nr.dwType = RESOURCETYPE_DISK
    iRes = WNetAddConnection2(nr, pass, user, 0)
    Select Case iRes
      Case 0
        Return True
      Case 53
        ' Invalid/Unavailable Network Path 
        Logger.fLog("Error mapping drive - Invalid/Unavailable Network Path", False)
        Return False
      Case 1219
        ' Share Already Connected 
        Logger.fLog("Error mapping drive - The share is already mapped (check Windows Explorer or run 'NET USE' from the command prompt) - remove any existing mapping and re-try", False)
        Return False
      Case 1326
        ' Invalid Credentials 
        Logger.fLog("Error mapping drive - Invalid Credentials", False)
        Return False
      Case Else
        Logger.fLog("Error mapping drive - Undefined Error Number: " & iRes, False)
        Return False
    End Select
  End Function
  ''' <summary>
  ''' Appends the colon itself, so "Z" becomes "Z:" and passing "Z:" would give "Z::". The fForce
  ''' value of 1 asks for the connection to be cancelled even with open files. Returns True only for
  ''' result 0, and nothing is logged on failure.
  ''' </summary>
  Public Function UnMapDrive(ByVal DriveLetter As String) As Boolean
    Dim sName As String = DriveLetter & ":"
    Dim iRes As Integer
    iRes = WNetCancelConnection2(sName, 0, ForceDisconnect)
    If iRes = 0 Then
      Return True
    Else
      Return False
    End If
  End Function
  Public ReadOnly Property MappedDrives() As String()
    Get
      Dim alNetwork As ArrayList = New ArrayList()
      For Each sDrive As String In Directory.GetLogicalDrives
        ' Each entry looks like "C:\"; the nonzero Integer result converts to True in the If.
        If PathIsNetworkPath(sDrive) Then
          alNetwork.Add(sDrive)
        End If
      Next
      ' Passing the String type makes ToArray build a String array, which is empty when no network
      ' drives are found.
      Return alNetwork.ToArray(GetType(String))
    End Get
  End Property
End Class
