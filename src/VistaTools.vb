Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports vellaLix.MPPresenter
Imports System.Reflection

Public Class VistaTools
    Public Shared Property Auto As Boolean
    ''' <summary>
    ''' This one fixed path in the user's temp folder is shared by save, read and delete, so every
    ''' caller reads the most recent save.
    ''' </summary>
    Private Shared ReadOnly _mpSettingsFile As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "mpSettings.txt")

    ''' <summary>
    ''' Vista reports major version 6 and XP reports 5.1, so only NT versions 6 and up pass this
    ''' check.
    ''' </summary>
    Public Shared Function AtLeastVista() As Boolean
        Return (Environment.OSVersion.Platform = PlatformID.Win32NT) AndAlso (Environment.OSVersion.Version.Major > 5)
    End Function

    ''' <summary>
    ''' Clears the file first, then appends one "Name|value" line for each readable property, the
    ''' value in quotes with its own quotes doubled, so that a delimiter or line break in it reads
    ''' back. Null values write no line, so reading back leaves those properties unchanged.
    ''' </summary>
    Public Shared Sub SaveMPUpdateData(ByVal settings As MPSettings)
        DeleteFile()

        Dim props = settings.GetType().GetProperties()

        For Each prop In props
            Try
                ' A property that can't be read by name raises MissingMemberException, and that
                ' property is skipped.
                Dim val = CallByName(settings, prop.Name, CallType.Get)
                If (Not IsNothing(val)) Then
                    My.Computer.FileSystem.WriteAllText(_mpSettingsFile,
                                                        String.Format("{0}|""{1}""{2}", prop.Name, val.ToString().Replace("""", """"""),
                                                        System.Environment.NewLine), True)
                End If
            Catch ex As MissingMemberException
            End Try
        Next
    End Sub

    Private Shared Sub DeleteFile()
        If File.Exists(_mpSettingsFile) Then
            File.Delete(_mpSettingsFile)
        End If
    End Sub

    ''' <summary>
    ''' Fills and returns the same instance passed in. It throws if no save has created the file.
    ''' Each value reaches CallByName as a string, so late binding converts it to the property's
    ''' type.
    ''' </summary>
    Public Shared Function ReadMPUpdateData(ByVal settings As MPSettings) As MPSettings
        Dim currentRow As String()

        Using reader As New TextFieldParser(_mpSettingsFile)
            reader.SetDelimiters("|")
            While Not reader.EndOfData
                currentRow = reader.ReadFields()
                Try
                    ' A name with no settable property on MPSettings is ignored, so the rest of
                    ' the file still loads.
                    CallByName(settings, currentRow(0), CallType.Set, currentRow(1))
                Catch ex As MissingMemberException
                End Try
            End While
        End Using

        Return settings
    End Function

    ''' <summary>
    ''' Imported by ordinal, not by name.
    ''' </summary>
    Declare Unicode Function IsUserAnAdmin Lib "shell32.dll" Alias "#680" () As Boolean
    Declare Unicode Function SendMessage Lib "user32.dll" ( _
        ByVal hWnd As System.Runtime.InteropServices.HandleRef, ByVal Msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

End Class
