Imports System.Data
Imports TelvoTra
Imports TelvoTra.Data

Namespace Part002
    ''' <summary>The archive as a host opens it: settings, folders, connect, licence gate.</summary>
    Public Class ArchiveTests
        Implements IDisposable

        Private ReadOnly m_dir As String = NewTempFolder()

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(m_dir, True)
        End Sub

        Private Function NewArchive() As Archive
            Dim ini As String = Path.Combine(m_dir, "archive.ini")
            File.WriteAllLines(ini, {"LogLevel=2", "LogPrefix=Test", "PreserveSourceFiles=yes", "[Import]", "Watch=1", "Broken=maybe"})
            Return New Archive(New Archive.ArchiveSettings(ini), m_dir, Path.Combine(m_dir, "temp"))
        End Function

        <Fact>
        Public Sub Archive_ReadsItsSettingsAndMakesItsTempFolder()
            Dim a As Archive = NewArchive()
            Assert.True(Directory.Exists(a.TempDirectory))
            Assert.Equal(2, a.Settings.LogLevel)
            Assert.Equal("Test", a.Settings.LogPrefix)
            Assert.True(a.Settings.PreserveSourceFiles)
            Assert.False(a.Settings.ThreadedImageConversion)
            Assert.True(a.Settings.ReadBool("Watch", False, "Import"))
            Assert.False(a.Settings.ReadBool("Watch", False, String.Empty))
            Assert.True(a.Settings.ReadBool("Broken", True, "Import"))
        End Sub

        <Fact>
        Public Sub Connect_StopsAtTheDatabaseWhenItsParametersAreMissing()
            Dim a As Archive = NewArchive()
            Assert.Equal(ConnectResultEnum.MissingParameter, a.Connect(New MsSQLData()))
            Assert.Null(a.CurrentDataConnection)
        End Sub

        <Fact>
        Public Sub Connect_IsRefusedByTheLicenceCheck()
            Dim db As New FakeDatabase()
            db.Rows(GlobalQueryEnum.LicenseInformationQuery01) = Function(args) FakeDatabase.Table(New Object() {MachineIdentity.GetMachineNumber(), "0A0B0C"})
            Dim a As Archive = NewArchive()
            Assert.Equal(ConnectResultEnum.InvalidLicense, a.Connect(db))
            Assert.Contains("LicenseInformationQuery01", db.Asked)
            Assert.DoesNotContain("ModuleInformationQuery", db.Asked)
            Assert.Null(a.CurrentDataConnection)
        End Sub

        <Fact>
        Public Sub Licence_IsRefusedOnAnotherMachineAndWithoutKeyPayload()
            Dim state As New LicenseChecker.LicenseState()
            Assert.False(state.Decode("key", "another machine", "0A0B0C"))
            Dim isRegular As Boolean = True
            Dim extra As String = "x"
            Assert.False(LicenseChecker.DecodeKeyPayload("user", "12345", isRegular, extra))
            Assert.True(LicenseChecker.DecodeKeyPayload("user", String.Empty, isRegular, extra))
            Assert.False(isRegular)
            Assert.Equal(String.Empty, extra)
        End Sub

        <Fact>
        Public Sub AccessFlags_DecodeToTheGroupIds()
            ' First byte: 10 flags; then bits 0 and 3 of the first eight, bit 1 (flag 9) of the next.
            Dim encoded As String = TelvoTra.Utils.Encryption.EncryptB(New Byte() {10, 9, 2}, Text.Encoding.ASCII.GetBytes("42"))
            Dim flagText As String = Nothing
            Assert.Equal(New Integer() {0, 3, 9}, ItemAccessInfo.DecodeFlagBits(42, encoded, flagText).ToArray())
            Assert.Empty(ItemAccessInfo.DecodeFlagBits(42, "zz", flagText))
        End Sub
    End Class
End Namespace
