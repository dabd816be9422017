Imports System.IO
Imports vellaLix.MPPresenter
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Writes timestamped lines to two date-stamped files under the SyncLog setting; LoadLogger must
''' run first, since Log and both path properties read _mPS.
''' </summary>
Module Logger

   Private _mPS As MPSettings
   Public VerboseLoggingOn As Boolean

   Public Sub LoadLogger(MPS As MPSettings)
      _mPS = MPS
      ' fLog filters verbose lines on this copy taken at load, whereas Log rereads the setting on
      ' every call.
      VerboseLoggingOn = MPS.VerboseLogging
   End Sub

   Public Sub Log(message As String, Optional verboseMessage As Boolean = False)
      If Not verboseMessage OrElse _mPS.VerboseLogging Then
         Try
            ' Appends one timestamped line, creating the file if needed; an IOException is dropped
            ' silently, while an access denial shows a message box and the line is lost.
            File.AppendAllText(sl, $"{Now} - {message}{vbCrLf}")
         Catch ex As IOException
         Catch ex As UnauthorizedAccessException
            MsgBox("Error - unable to write to the Sync Log File at " & sl, vbCritical, "MelreLio")
         End Try
      End If
   End Sub

   ''' <summary>
   ''' Rolls each of today's logs aside as &lt;name&gt;_&lt;counter&gt;.txt, e.g.
   ''' Synclog_&lt;date&gt;.txt_0.txt, then writes a first line into a fresh file at the original
   ''' path.
   ''' </summary>
   Public Sub ClearLogs()
      Dim counter As Integer = 0
      Dim bSuccess As Boolean = False
      ' Example: if _0.txt already exists the move fails, the check finds it, and the loop retries
      ' with _1.txt; any other failure leaves the loop with the log unrenamed.
      While bSuccess = False
         If Not My.Computer.FileSystem.FileExists(sl) Then Exit While
         Try
            Dim fInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(sl)
            My.Computer.FileSystem.MoveFile(sl, Path.Combine(fInfo.DirectoryName, $"{fInfo.Name}_{counter}.txt"))
            Log("New logfile created")
            bSuccess = True
         Catch ex As Exception
            ' Only a name already taken is tried again, under the next number.
            If Not My.Computer.FileSystem.FileExists($"{sl}_{counter}.txt") Then Exit While
            counter += 1
         End Try
      End While
      counter = 0
      bSuccess = False
      While bSuccess = False
         If Not My.Computer.FileSystem.FileExists(fsl) Then Exit While
         Try
            Dim fInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fsl)
            My.Computer.FileSystem.MoveFile(fsl, Path.Combine(fInfo.DirectoryName, $"{fInfo.Name}_{counter}.txt"))
            fLog("New logfile created")
            bSuccess = True
         Catch ex As Exception
            If Not My.Computer.FileSystem.FileExists($"{fsl}_{counter}.txt") Then Exit While
            counter += 1
         End Try
      End While

   End Sub

   Public Sub fLog(message As String, Optional verboseMessage As Boolean = False)
      If Not verboseMessage OrElse VerboseLoggingOn Then
         Try
            File.AppendAllText(fsl, $"{Now} - {message}{vbCrLf}")
         Catch ex As IOException
         Catch ex As UnauthorizedAccessException
            MsgBox("Error - unable to write to the Sync Log File at " & fsl, vbCritical, "MelreLio")

         End Try
      End If
   End Sub

   ''' <summary>
   ''' dbname is never passed in the shown calls, so the path is always
   ''' &lt;SyncLog&gt;\Synclog_&lt;yyyy-MM-dd&gt;.txt; being recomputed on each read, it moves to a
   ''' new file after midnight.
   ''' </summary>
   Private ReadOnly Property sl(Optional dbname As String = "") As String
      Get
         Dim SyncLog As String = _mPS.SyncLog
         Select Case dbname.Length
            Case 0
               Return $"{SyncLog}\Synclog_{Format(Date.Now, "yyyy-MM-dd")}.txt"
            Case Else
               Return $"{SyncLog}\{dbname}_Synclog_{Format(Date.Now, "yyyy-MM-dd")}.txt"
         End Select


      End Get
   End Property
   ''' <summary>
   ''' Same daily scheme with a FileSynclog_ prefix, used by fLog for FileSync messages.
   ''' </summary>
   Private ReadOnly Property fsl As String
      Get
         Dim SyncLog As String = _mPS.SyncLog
         Return $"{SyncLog}\FileSynclog_{Format(Date.Now, "yyyy-MM-dd")}.txt"
      End Get
   End Property


End Module
