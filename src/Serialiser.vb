' Saves an MPSettings graph to a file with BinaryFormatter and loads it back, each stream closed
' by Using even when formatting throws.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports vellaLix.MPPresenter

Public Class Serialiser

    Public Shared Sub SerializeObject(ByVal filename As String, ByVal ObjectToSerialize As MPSettings)
        ' Create truncates an existing file, so old contents go.
        Using stream As Stream = File.Open(filename, FileMode.Create)
            Dim bFormatter As New BinaryFormatter()

            bFormatter.Serialize(stream, ObjectToSerialize)
        End Using
    End Sub

    Public Shared Function DeSerializeObject(ByVal filename As String) As MPSettings
        Using stream As Stream = File.Open(filename, FileMode.Open)
            Dim bFormatter As New BinaryFormatter()

            Return CType(bFormatter.Deserialize(stream), MPSettings)
        End Using
    End Function
End Class
