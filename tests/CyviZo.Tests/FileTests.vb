Imports System.IO
Imports CyviZo
Imports Xunit

''' <summary>The add-in's own files: tree expand state, SignalR notices and the credentials file
''' that LogUserIn reads.</summary>
Public Class FileTests
    Inherits HostedTest

    ''' <summary>
    ''' Only nodes that are expanded and sit under expanded parents come back. So 3411 3.2
    ''' (collapsed) and 4611 3.1 (expanded, but under the collapsed 4611) are dropped, and null
    ''' SubNodes is accepted.
    ''' </summary>
    <Fact>
    Public Sub SnapFile_GivesExpandedNodes_OnlyUnderExpandedParents()
        File.WriteAllText(Path.Combine(CacheDir(), "snap-spec.snap"), "[
 {""Number"":""3411"",""Title"":""Concrete"",""IsExpanded"":true,""SubNodes"":[
  {""Number"":""3411 3.1"",""Title"":""Slabs"",""IsExpanded"":true,""SubNodes"":[]},
  {""Number"":""3411 3.2"",""Title"":""Shut"",""IsExpanded"":false,""SubNodes"":null}]},
 {""Number"":""4611"",""Title"":""Linings"",""IsExpanded"":false,""SubNodes"":[
  {""Number"":""4611 3.1"",""Title"":""Hidden"",""IsExpanded"":true,""SubNodes"":[]}]}]")
        Dim utils As New MKJsonUtils()

        Assert.Equal({"3411", "3411 3.1"}, utils.GetTreeViewExpandData("snap-spec").Select(Function(n) n.Number))
        ' A spec with no snap file gives Nothing, not an empty list.
        Assert.Null(utils.GetTreeViewExpandData("no-such-spec"))
    End Sub

    <Fact>
    Public Sub SignalRNotice_IsWrittenUnderItsSpec_NothingForAGuidLeadingOutOfTheCache()
        ' Each call writes one .msg file of JSON into Msg\<SpecGUID>\ under the cache folder.
        Dim msgRoot = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache\Msg\"
        Dim utils As New MKJsonUtils()
        utils.ExportSignalRMsgFile(New SignalRMsg With {.SpecGUID = "spec-42", .Name_UpdatedBy = "Ann"})
        Dim written = Directory.GetFiles(Path.Combine(msgRoot, "spec-42"), "*.msg")
        Assert.Single(written)
        Assert.Contains("""Name_UpdatedBy"": ""Ann""", File.ReadAllText(written(0)))

        ' Every entry under the temporary home is counted before and after the call. The equal
        ' counts show that a SpecGUID pointing outside the cache creates no file or folder
        ' anywhere.
        Dim before = Directory.GetFileSystemEntries(Home, "*", SearchOption.AllDirectories).Length
        utils.ExportSignalRMsgFile(New SignalRMsg With {.SpecGUID = "../escaped"})
        Assert.Equal(before, Directory.GetFileSystemEntries(Home, "*", SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub CredentialsFile_DecryptsAsLogUserInReadsIt()
        ' Four encrypted fields are joined by |##|. The reader skips field 0 and decrypts the rest
        ' with a second EncryptStr built from the same passphrase, so decryption cannot rest on
        ' the writer instance. The password containing "|" shows that only the full separator
        ' splits the line.
        Dim credentialsPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Masterkey\activationR3.txt"
        Directory.CreateDirectory(Path.GetDirectoryName(credentialsPath))
        Dim cryp As New EncryptStr("MasterKey")
        Using w As New StreamWriter(credentialsPath, False)
            w.WriteLine(String.Join("|##|", {"winuser", "ann@example.com", "pa|ss wörd", "session-key"}.Select(Function(s) cryp.EncryptData(s))))
        End Using

        Dim fields = Split(File.ReadAllText(credentialsPath), "|##|")
        Dim reader As New EncryptStr("MasterKey")
        Assert.Equal({"ann@example.com", "pa|ss wörd", "session-key"}, {reader.DecryptData(fields(1)), reader.DecryptData(fields(2)), reader.DecryptData(fields(3))})
    End Sub
End Class
