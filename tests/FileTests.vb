Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' The file jobs: deleting, purging, copying, versioning and renaming items with files, whose physical
''' files the vault stand-in (stubs/Vault) keeps. The vault is reached over HTTP at the host web/start.sh
''' runs (.run/url); the requests themselves run through TestServer behind the licence check.
''' </summary>
Public Class FileTests
    ''' <summary>
    ''' Id of the Vault item that every file made by NewFile is Located in; the shared constructor
    ''' points this item at the host's vault page.
    ''' </summary>
    Private Const VaultId As String = "C8000000000000000000000000000001"

    ''' <summary>
    ''' The web folder under the repository root; both Web.config and the vault folder are resolved
    ''' against it.
    ''' </summary>
    Private Shared Function WebDir() As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(TestServer.RepoDir(), "web"))
    End Function

    ''' <summary>The vault's folder as web/Web.config names it.</summary>
    Private Shared Function VaultFolder() As String
        ' Web.config is loaded again on every call, so nothing about the vault folder is cached
        ' between tests.
        Dim config As New XmlDocument()
        config.Load(Path.Combine(WebDir().FullName, "Web.config"))
        ' If the vault_folder key is missing, the cast gives Nothing and GetAttribute throws, so
        ' the test fails here rather than looking in a wrong folder.
        Dim folder As String = CType(config.SelectSingleNode("//appSettings/add[@key='vault_folder']"), XmlElement).GetAttribute("value")
        ' The setting is app-relative, so leading '~' and '/' are trimmed before the join; a value
        ' of '~/files/vault' would give <web>/files/vault.
        Return Path.Combine(WebDir().FullName, folder.TrimStart("~"c, "/"c))
    End Function

    ''' <summary>
    ''' Runs before the first test of the class touches a shared member. It edits the Vault item so
    ''' that file steps in later requests reach VaultServer.aspx on the host whose URL
    ''' TestServer.HostUrl returns.
    ''' </summary>
    Shared Sub New()
        Dim url As String = TestServer.HostUrl() & "vault/VaultServer.aspx"
        TestServer.Aml("<Item type='Vault' action='edit' id='" & VaultId & "'><vault_url>" & url & "</vault_url></Item>")
    End Sub

    ''' <summary>A File item in the vault and its physical file; returns its id.</summary>
    Private Shared Function NewFile(ByVal filename As String) As String
        ' Adding the File and its Located relationship in one request puts the item in the vault
        ' but writes no bytes. The following lines create <vault>/<id>/<filename> with the text
        ' "content <id>", which the copy test compares against.
        Dim dom As XmlDocument = TestServer.Aml("<Item type='File' action='add'><filename>" & filename & "</filename><Relationships><Item type='Located' action='add'><related_id>" & VaultId & "</related_id></Item></Relationships></Item>")
        Assert.Null(TestServer.Fault(dom))
        ' The first Item of the answer is the new File, and its id names its folder in the vault.
        Dim id As String = CType(dom.SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
        Directory.CreateDirectory(Path.Combine(VaultFolder(), id))
        File.WriteAllText(Path.Combine(VaultFolder(), id, filename), "content " & id)
        Return id
    End Function

    ''' <summary>
    ''' True only when the file lies under the folder of that file id with exactly that name; the
    ''' rename and version tests use it to see where the vault left a file.
    ''' </summary>
    Private Shared Function Stored(ByVal fileId As String, ByVal filename As String) As Boolean
        Return File.Exists(Path.Combine(VaultFolder(), fileId, filename))
    End Function

    ''' <summary>
    ''' A Drawing whose native_file is the given File gives the Drawing-level purge, delete and
    ''' version actions a file to carry along.
    ''' </summary>
    Private Shared Function NewDrawing(ByVal fileId As String) As String
        Return CType(Ok(TestServer.Aml("<Item type='Drawing' action='add'><name>d" & Uniq() & "</name><native_file>" & fileId & "</native_file></Item>")).SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
    End Function

    Private Shared Function Exists(ByVal type As String, ByVal id As String) As Boolean
        ' A get that finds nothing or faults has no Result/Item, so both cases read as false.
        Return TestServer.Aml("<Item type='" & type & "' action='get' id='" & id & "' select='id'/>").SelectSingleNode("//Result/Item") IsNot Nothing
    End Function

    <Fact>
    Public Sub Purge_of_an_item_deletes_its_file_in_the_vault()
        Dim name As String = "p" & Uniq() & ".txt"
        Dim fileId As String = NewFile(name)
        Dim drawingId As String = NewDrawing(fileId)
        Ok(TestServer.Aml("<Item type='Drawing' action='purge' id='" & drawingId & "'/>"))
        ' Purging the Drawing must take its File item, the physical file and any copy under the
        ' vault's deleted folder with it.
        Assert.False(Exists("File", fileId))
        Assert.False(Stored(fileId, name))
        Assert.False(Directory.Exists(Path.Combine(VaultFolder(), "deleted", fileId)))
    End Sub

    <Fact>
    Public Sub Delete_of_an_item_deletes_its_file_in_the_vault()
        Dim name As String = "d" & Uniq() & ".txt"
        Dim fileId As String = NewFile(name)
        Dim drawingId As String = NewDrawing(fileId)
        Ok(TestServer.Aml("<Item type='Drawing' action='delete' id='" & drawingId & "'/>"))
        Assert.False(Exists("Drawing", drawingId))
        Assert.False(Exists("File", fileId))
        Assert.False(Stored(fileId, name))
    End Sub

    <Fact>
    Public Sub Copy_of_a_file_clones_it_in_the_vault()
        Dim name As String = "c" & Uniq() & ".txt"
        Dim fileId As String = NewFile(name)
        ' copyAsNew on the File itself answers the clone as the Result item.
        Dim copy As XmlElement = CType(Ok(TestServer.Aml("<Item type='File' action='copyAsNew' id='" & fileId & "'/>")).SelectSingleNode("//Result/Item"), XmlElement)
        Dim copyId As String = copy.GetAttribute("id")
        Assert.NotEqual(fileId, copyId)
        ' The clone lies in its own id folder under the same name and holds the source's text
        ' "content <fileId>", so the bytes were copied and not written anew.
        Assert.Equal("content " & fileId, File.ReadAllText(Path.Combine(VaultFolder(), copyId, name)))
        ' The source file stays where it was.
        Assert.True(Stored(fileId, name))
    End Sub

    <Fact>
    Public Sub Version_of_an_item_copies_its_file()
        Dim name As String = "v" & Uniq() & ".txt"
        Dim fileId As String = NewFile(name)
        Dim drawingId As String = NewDrawing(fileId)
        Dim version As XmlElement = CType(Ok(TestServer.Aml("<Item type='Drawing' action='version' id='" & drawingId & "'/>")).SelectSingleNode("//Result/Item"), XmlElement)
        ' The new Drawing generation points at a new File id, and both that file and the old one
        ' must exist under the same name.
        Dim newFileId As String = version.SelectSingleNode("native_file").InnerText
        Assert.NotEqual(drawingId, version.GetAttribute("id"))
        Assert.NotEqual(fileId, newFileId)
        Assert.True(Stored(newFileId, name))
        Assert.True(Stored(fileId, name))
    End Sub

    <Fact>
    Public Sub Rename_of_a_file_renames_it_in_the_vault()
        Dim name As String = "r" & Uniq() & ".txt"
        Dim fileId As String = NewFile(name)
        ' Only the filename changes: "r1.txt" would become "new r1.txt" in the same id folder, and
        ' the old name must be gone.
        Ok(TestServer.Aml("<Item type='File' action='edit' id='" & fileId & "'><filename>new " & name & "</filename></Item>"))
        Assert.True(Stored(fileId, "new " & name))
        Assert.False(Stored(fileId, name))
    End Sub

    <Fact>
    Public Sub Vault_errors_roll_back_the_request_and_undo_the_vault_steps()
        ' two items purged in one request, the second one's file missing in the vault: Prepare fails,
        ' the database rolls back and RestoreFile brings the first file back
        Dim name As String = "k" & Uniq() & ".txt"
        Dim keptId As String = NewFile(name)
        Dim keptDrawing As String = NewDrawing(keptId)
        Dim lostId As String = NewFile("l" & Uniq() & ".txt")
        Dim lostDrawing As String = NewDrawing(lostId)
        ' Removing the folder leaves the lost File item in the database but without its physical
        ' file.
        Directory.Delete(Path.Combine(VaultFolder(), lostId), True)
        Dim dom As XmlDocument = TestServer.Aml("<Item type='Drawing' action='purge' id='" & keptDrawing & "'/><Item type='Drawing' action='purge' id='" & lostDrawing & "'/>")
        Assert.Contains("not found in the vault", TestServer.Fault(dom))
        ' The rollback keeps all three items, including the Drawing whose purge came first.
        Assert.True(Exists("Drawing", keptDrawing) AndAlso Exists("File", keptId) AndAlso Exists("File", lostId))
        Assert.True(Stored(keptId, name))

        ' two copies in one request, the second one's file missing: CloneFile fails and DeleteClone
        ' removes the first clone again
        dom = TestServer.Aml("<Item type='File' action='copyAsNew' id='" & keptId & "'/><Item type='File' action='copyAsNew' id='" & lostId & "'/>")
        Assert.Contains("not found in the vault", TestServer.Fault(dom))
        ' Only the original file of that name remains anywhere under the vault; the clone made by
        ' the first copy is gone.
        Assert.Single(Directory.GetFiles(VaultFolder(), name, SearchOption.AllDirectories))

        ' a rename whose file is missing fails and leaves the filename as it was
        dom = TestServer.Aml("<Item type='File' action='edit' id='" & lostId & "'><filename>x.txt</filename></Item>")
        Assert.Contains("not found in the vault", TestServer.Fault(dom))
        ' The stored filename is still the original one, not x.txt.
        Assert.NotEqual("x.txt", Ok(TestServer.Aml("<Item type='File' action='get' id='" & lostId & "' select='filename'/>")).SelectSingleNode("//filename").InnerText)
    End Sub

    <Fact>
    Public Sub A_step_failing_after_commit_leaves_the_vault_steps_done()
        ' the copy is committed; the promotion's post-method then meets the licence check
        Dim name As String = "a" & Uniq() & ".txt"
        Dim fileId As String = NewFile(name)
        Dim itemId As String = CType(Ok(TestServer.Aml("<Item type='LifeCycle Test' action='add'><name>a" & Uniq() & "</name></Item>")).SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
        ' The item is promoted to Released so that the promotion in the next request takes
        ' Released->Preliminary, the transition with a post-method.
        For Each state As String In {"Review", "Released"}
            Ok(TestServer.Aml("<Item type='LifeCycle Test' id='" & itemId & "' action='promoteItem'><state>" & state & "</state></Item>"))
        Next
        Dim dom As XmlDocument = TestServer.Aml("<Item type='File' action='copyAsNew' id='" & fileId & "'/><Item type='LifeCycle Test' id='" & itemId & "' action='promoteItem'><state>Preliminary</state></Item>")
        Assert.Equal("License Key is invalid.", TestServer.Fault(dom))
        ' The original file and the committed clone are both still there: 2 files of that name.
        Assert.Equal(2, Directory.GetFiles(VaultFolder(), name, SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub A_user_without_access_can_neither_delete_nor_copy_nor_rename_a_file()
        Dim name As String = "u" & Uniq() & ".txt"
        Dim fileId As String = NewFile(name)
        Dim drawingId As String = NewDrawing(fileId)
        Dim login As String = PlainUser()
        ' Each of the three requests is sent under the plain user's login and must fault.
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='Drawing' action='purge' id='" & drawingId & "'/>", login)))
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='File' action='copyAsNew' id='" & fileId & "'/>", login)))
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='File' action='edit' id='" & fileId & "'><filename>n.txt</filename></Item>", login)))
        Assert.True(Exists("Drawing", drawingId))
        Assert.True(Stored(fileId, name))
        ' A single file of that name means no clone was left behind by the refused copy.
        Assert.Single(Directory.GetFiles(VaultFolder(), name, SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub A_file_in_no_vault_is_not_purged()
        ' A File added without a Located relationship belongs to no vault.
        Dim loose As String = CType(Ok(TestServer.Aml("<Item type='File' action='add'><filename>n" & Uniq() & ".txt</filename></Item>")).SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
        ' Purging such a file faults, and the item stays.
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='File' action='purge' id='" & loose & "'/>")))
        Assert.True(Exists("File", loose))
    End Sub
End Class
