Imports vellaLix.MPPresenter

<Collection("StandIns")>
Public Class SettingsTests

    ''' <summary>
    ''' Sample sets integer, string and boolean fields to values other than the ones NewSettings
    ''' uses, so a round trip that drops any kind of field fails an assertion.
    ''' </summary>
    Private Shared Function Sample() As MPSettings
        Return New MPSettings With {.ApptCheckFreq = 120, .SyncTransport = "WEB", .LocalDBName = "MP", .FileUploadOnly = True, .VerboseLogging = True, .UsePersonalClientLayout = 2}
    End Function

    <Fact>
    Public Sub Serialiser_StoresAndRestoresTheSettings()
        ' GetTempFileName creates an empty file under the temp folder, and SerializeObject writes
        ' the settings into it.
        Dim file = Path.GetTempFileName()
        Serialiser.SerializeObject(file, Sample())
        Dim read = Serialiser.DeSerializeObject(file)
        Assert.Equal({120, 2}, {read.ApptCheckFreq, read.UsePersonalClientLayout})
        Assert.Equal({"WEB", "MP"}, {read.SyncTransport, read.LocalDBName})
        Assert.True(read.FileUploadOnly AndAlso read.VerboseLogging)
    End Sub

    <Fact>
    Public Sub VistaTools_SavesAndReadsTheSettingsFile()
        VistaTools.SaveMPUpdateData(Sample())
        ' Appends a line with an unknown key in the file's "name|value" form. ReadMPUpdateData
        ' must pass over it and still read the rest.
        File.AppendAllText(Path.Combine(Path.GetTempPath(), "mpSettings.txt"), "NoSuchSetting|1" & Environment.NewLine)
        ' Domain is "kept" on the object passed in, yet it comes back empty as saved from Sample.
        ' The file's values therefore replace those on the given object.
        Dim read = VistaTools.ReadMPUpdateData(New MPSettings With {.Domain = "kept"})
        Assert.Equal({120, 2}, {read.ApptCheckFreq, read.UsePersonalClientLayout})
        Assert.Equal({"WEB", "MP", ""}, {read.SyncTransport, read.LocalDBName, read.Domain})
        Assert.True(read.FileUploadOnly AndAlso read.VerboseLogging)
    End Sub

    <Fact>
    Public Sub CryptorEngine_DecryptsWhatItEncrypted_WithAndWithoutHashing()
        ' Each hashing mode must give text different from the input and decrypt back to it.
        For Each hashing In {True, False}
            Dim secret = CryptorEngine.Encrypt("Pa55word!", hashing)
            Assert.NotEqual("Pa55word!", secret)
            Assert.Equal("Pa55word!", CryptorEngine.Decrypt(secret, hashing))
        Next
        ' The two modes must produce different output for the same input.
        Assert.NotEqual(CryptorEngine.Encrypt("x", True), CryptorEngine.Encrypt("x", False))
    End Sub

End Class
