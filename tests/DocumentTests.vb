Imports System.IO
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports Xunit

''' <summary>Document cards and their versions cache, lock and export checks, folder covers, binding documents.</summary>
Public Class DocumentTests

    ''' <summary>
    ''' Session cookies of the two test users. Each Site.Run below takes one of them as its Cookies
    ''' argument.
    ''' </summary>
    Private Shared ReadOnly Admin As String = TestUser.SessionCookie("admin")
    Private Shared ReadOnly JDoe As String = TestUser.SessionCookie("jdoe")

    ''' <summary>The document card model, as the signed-in user gets it.</summary>
    Private Shared Function Card(ID As Integer) As Models.EDocumentModel
        ' Going through the model factory is what makes Versions come from the document versions
        ' cache, as the hit counts around calls to Card show.
        Return DirectCast(WebSession.ModelFactory.GetObjectModel(ID, API.ObjectType.EDocument), Models.EDocumentModel)
    End Function

    Private Shared Function Hits() As Double
        ' The counter is read before and after a card. A rise of one means the versions came from
        ' the cache, and no rise means they were built anew.
        Return WebServer.DocumentVersionsCacheHitCounter.Value
    End Function

    Private Shared Function Version(DocID As Integer, Number As Integer) As API.EDocumentVersion
        ' Single fails unless the document has exactly one version with that number.
        Return WebSession.Context.EDocuments.GetDocumentByID(DocID).Versions.Single(Function(V) V.Number = Number)
    End Function

    <Fact>
    Public Sub DocumentCardContentLinkAndHistoryModels()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim M = Card(2001)
                Assert.Equal({"Contract with Acme", "Contract", "CONTRACT", "docx"}, {M.Name, M.EDocKind, M.CardTypeCode, M.Editor.Extension})
                Assert.True(M.CanChange)
                Assert.False(M.AllowMultipleActiveVersions)
                ' Both versions are listed, but only version 2, the last actual one, is active. It
                ' is held in the database by the other user.
                Assert.Equal({1, 2}, M.Versions.Select(Function(V) V.Number))
                Assert.Equal(2, M.LastActualVersion.Number)
                Assert.Equal(1, M.CountActiveVersions)
                Assert.Equal({"John Doe", "JDoe"}, {M.LastActualVersion.AuthorFullName, M.LastActualVersion.DatabaseLock.LockedByUser})
                ' The version's database lock does not make the document itself locked.
                Assert.False(M.Lock.IsLocked)
                ' Only the "Kind" and "Code" requisites are requested, and the next line reads
                ' them by name.
                Dim Content = DirectCast(WebSession.ModelFactory.GetObjectModel(2001, API.ObjectType.EDocument, Nothing, ModelType.Content, {"Kind", "Code"}),
                                         Models.EDocumentContentItemViewModel)
                Assert.Equal({"Contract", "C-001", "Approved"}, {Content.Requisites("Kind").DisplayValue, Content.Requisites("Code").DisplayValue, Content.LifeCycleStage.Name})
                Assert.True(Content.HasBoundDocuments)
                Dim Link = WebSession.ModelFactory.GetObjectModel(2001, API.ObjectType.EDocument, Nothing, ModelType.Link)
                Assert.Equal({2001, 1}, {Link.ID, CInt(Link.Type)})
                Dim History = New Models.EDocumentHistoryList(WebSession.Context.EDocuments.GetDocumentByID(2001))
                ' Records come newest first, with the creation last.
                Assert.Equal({"Checked out", "Signed", "Created"}, History.Records.Select(Function(R) R.Action))
                ' The newest record gives its author, its version number as text and its host.
                Assert.Equal({"JDoe", "2", "WS-02"}, {History.Records(0).Author, History.Records(0).VersionNumber, History.Records(0).HostName})
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub VersionsComeFromTheCacheUntilTheDocumentChangesWithoutHiddenOnesForReadersAndWithFreshLocks()
        ' A change of the document: another document bound to it through the clipboard.
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                ' Binding another document to 2110 through the clipboard changes it, so any
                ' versions list cached for it is stale before the reads below.
                Utils.CopyLinks({New Models.Link(2117, "EDOC", "")})
                Assert.Equal(1, Utils.PasteLinksToDoc(2110))
            End Sub, Cookies:=Admin)
        ' jdoe may only read: the list rebuilt for him lacks the hidden version, and then serves him.
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                Dim Before = Hits()
                ' The first read after the change misses the cache, so the counter stays the same.
                ' The second read of the same list is a hit.
                Assert.Equal({1}, Card(2110).Versions.Select(Function(V) V.Number))
                Assert.Equal(Before, Hits())
                Assert.Equal({1}, Card(2110).Versions.Select(Function(V) V.Number))
                Assert.Equal(Before + 1, Hits())
            End Sub, Cookies:=JDoe)
        ' The list without the hidden version is rebuilt for one who may change the document.
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Before = Hits()
                Assert.Equal({1, 2}, Card(2110).Versions.Select(Function(V) V.Number))
                Assert.Equal(Before, Hits())
                ' The full list, now cached, serves admin's second read.
                Assert.Equal({1, 2}, Card(2110).Versions.Select(Function(V) V.Number))
                Assert.Equal(Before + 1, Hits())
            End Sub, Cookies:=Admin)
        ' The full list serves the reader too, less its hidden version; then he opens version 1 for editing.
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                Dim Before = Hits()
                Assert.Equal({1}, Card(2110).Versions.Select(Function(V) V.Number))
                Assert.Equal(Before + 1, Hits())
                ' The other user takes a global lock on version 1 after the list was cached, and
                ' the next run must see it.
                Assert.True(Version(2110, 1).GlobalLock.TryLock())
            End Sub, Cookies:=JDoe)
        ' A cached version shows the lock taken since.
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Before = Hits()
                Dim Lock = Card(2110).Versions.First().Lock
                Assert.Equal(Before + 1, Hits())
                ' Admin sees the lock as taken, but not as his own.
                Assert.Equal({True, False}, {Lock.IsLocked, Lock.IsLockedByMe})
                Assert.Equal("JDoe", Lock.LockedByUser)
                ' Removing the binding returns document 2110 to its earlier bindings for the tests
                ' that follow.
                Assert.Equal(1, Utils.DeleteLinksFromDoc(2110, {New Models.Link(2117, "EDOC", "")}))
            End Sub, Cookies:=Admin)
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                ' The user who took the lock releases it, leaving version 1 unlocked.
                Assert.True(Version(2110, 1).GlobalLock.TryUnlock())
            End Sub, Cookies:=JDoe)
    End Sub

    <Fact>
    Public Sub ACachedVersionTellsEachUserWhetherItsDatabaseLockIsHis()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                ' Admin takes the database lock, and the Finally releases it even if an assertion
                ' fails.
                Assert.True(Version(2110, 1).DatabaseLock.TryLock())
                Try
                    Assert.True(Card(2110).Versions.First().DatabaseLock.IsLockedByMe)
                    Dim Before = Hits()
                    ' Read with the other user's credentials, the same cached version reports
                    ' false. IsLockedByMe is therefore worked out for the reader, not stored as it
                    ' was for admin.
                    AsUser("jdoe", "secret", Sub() Assert.False(Card(2110).Versions.First().DatabaseLock.IsLockedByMe))
                    ' The other user's read was a cache hit.
                    Assert.Equal(Before + 1, Hits())
                Finally
                    Assert.True(Version(2110, 1).DatabaseLock.TryUnlock())
                End Try
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub VersionLockedByAnotherByMeOrInTheDatabaseCannotBeExported()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Doc = WebSession.Context.EDocuments.GetDocumentByID(2110)
                ' With no lock the check returns an empty string, which means export is allowed.
                Assert.Equal("", Utils.EDocumentCheckExported(Doc, Card(2110).Versions.First()))
                Assert.True(Version(2110, 1).GlobalLock.TryLock())
                ' After the same user takes the global lock, the message speaks of "you".
                Assert.StartsWith("Version 1 of the document ""Lock trial"" has been locked by you since ", Utils.EDocumentCheckExported(Doc, Card(2110).Versions.First()))
                Assert.True(Version(2110, 1).GlobalLock.TryUnlock())
                Assert.True(Version(2110, 1).DatabaseLock.TryLock())
                ' Called with False as its third argument, the check reports the user's own
                ' database lock and, as the next line shows, ends by saying the version cannot be
                ' edited.
                Assert.StartsWith("Version 1 of the document ""Lock trial"" has been locked in the database by you since ",
                                  Utils.EDocumentCheckExported(Doc, Card(2110).Versions.First(), False))
                Assert.EndsWith("and cannot be edited.", Utils.EDocumentCheckExported(Doc, Card(2110).Versions.First(), False))
                Assert.True(Version(2110, 1).DatabaseLock.TryUnlock())
            End Sub, Cookies:=Admin)
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                ' The other user takes the database lock, so admin's check must name that user.
                Assert.True(Version(2110, 1).DatabaseLock.TryLock())
            End Sub, Cookies:=JDoe)
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Doc = WebSession.Context.EDocuments.GetDocumentByID(2110)
                Assert.StartsWith("Version 1 of the document ""Lock trial"" has been locked in the database by John Doe since ",
                                  Utils.EDocumentCheckExported(Doc, Card(2110).Versions.First()))
            End Sub, Cookies:=Admin)
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                Assert.True(Version(2110, 1).DatabaseLock.TryUnlock())
                Assert.True(Version(2110, 1).GlobalLock.TryLock())
            End Sub, Cookies:=JDoe)
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Doc = WebSession.Context.EDocuments.GetDocumentByID(2110)
                Assert.StartsWith("Version 1 of the document ""Lock trial"" has been locked by John Doe since ",
                                  Utils.EDocumentCheckExported(Doc, Card(2110).Versions.First()))
            End Sub, Cookies:=Admin)
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                Assert.True(Version(2110, 1).GlobalLock.TryUnlock())
            End Sub, Cookies:=JDoe)
    End Sub

    <Fact>
    Public Sub ReadOnlyRightsThenSignatureThenArchiveComeBeforeLocks()
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                Dim Ctx = WebSession.Context
                ' jdoe may only read 2110; 2001's version 2 is signed and locked in the database; 2005 lies in the archive.
                Assert.Equal("Version 1 of the document ""Lock trial"" cannot be exported: you may only read the document.",
                             Utils.EDocumentCheckExported(Ctx.EDocuments.GetDocumentByID(2110), Card(2110).Versions.First()))
                ' Version 2 is also locked in the database, yet the message is about the
                ' signature, so the signature is checked before locks.
                Assert.Equal("Version 2 of the document ""Contract with Acme"" is signed and cannot be edited.",
                             Utils.EDocumentCheckExported(Ctx.EDocuments.GetDocumentByID(2001), Card(2001).LastActualVersion, False))
                ' The archive message does not name the version.
                Assert.Equal("The document is in the archive storage and cannot be changed.",
                             Utils.EDocumentCheckExported(Ctx.EDocuments.GetDocumentByID(2005), Card(2005).LastActualVersion))
            End Sub, Cookies:=JDoe)
    End Sub

    <Fact>
    Public Sub DocumentLocksOfOthersAndOfMyOtherSessionsAreReportedButNotThoseOfThisSession()
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                Dim Doc = WebSession.Context.EDocuments.GetDocumentByID(2110)
                ' With no locks the check returns Nothing.
                Assert.Null(Utils.CheckExportedWithLock(Doc))
                ' The global and database locks are taken on the document itself, in this session.
                Assert.True(Doc.GlobalLock.TryLock())
                Assert.True(Doc.DatabaseLock.TryLock())
                ' The lite card and a card not opened for editing don't check the lock.
                Assert.Null(Utils.CheckLocked(Doc, True))
                Assert.Null(Utils.CheckLocked(Doc, False, CardMode.cmFull))
                ' CheckLocked returns Nothing even for the full card opened for editing, because
                ' the lock belongs to this very session.
                Assert.Null(Utils.CheckLocked(Doc, True, CardMode.cmFull))
                ' CheckExportedWithLock reports even this session's own lock, as locked by "you".
                Assert.StartsWith("The document ""Lock trial"" was locked by you at ", Utils.CheckExportedWithLock(Doc))
            End Sub, Cookies:=JDoe)
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                ' This session cookie is a second session of the same user, so CheckLocked reports
                ' the lock, addressing that user as "you".
                Assert.StartsWith("You have been editing the document ""Lock trial"" since ",
                                  Utils.CheckLocked(WebSession.Context.EDocuments.GetDocumentByID(2110), True, CardMode.cmFull))
            End Sub, Cookies:="WAUID=session-jdoe-2")
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Doc = WebSession.Context.EDocuments.GetDocumentByID(2110)
                ' For another user, the messages name the locker by user name.
                Assert.StartsWith("The document ""Lock trial"" has been edited by JDoe since ", Utils.CheckLocked(Doc, True, CardMode.cmFull))
                Assert.StartsWith("The document ""Lock trial"" was locked by JDoe at ", Utils.CheckExportedWithLock(Doc))
            End Sub, Cookies:=Admin)
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                Dim Doc = WebSession.Context.EDocuments.GetDocumentByID(2110)
                ' Both locks are released in a session of the user who took them.
                Assert.True(Doc.GlobalLock.TryUnlock())
                Assert.True(Doc.DatabaseLock.TryUnlock())
            End Sub, Cookies:=JDoe)
    End Sub

    <Fact>
    Public Sub FolderCoversComeFromTheZipOrHtmlVersionAndPlainUrlsStayAsTheyAre()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Folders = WebSession.Context.Folders
                ' Folder 1008's cover is unpacked under users/foldercovers/1008/, with its img
                ' folder, and the relative path of index.htm is returned.
                Assert.Equal("users/foldercovers/1008/index.htm", Utils.GetFolderCover(Folders.GetFolderByID(1008)))
                Assert.Contains("<h1>Projects</h1>", File.ReadAllText(HttpContext.Current.Server.MapPath("~/users/foldercovers/1008/index.htm")))
                Assert.True(File.Exists(HttpContext.Current.Server.MapPath("~/users/foldercovers/1008/img/logo.txt")))
                ' A page cover is written out as index.html.
                Assert.Equal("users/foldercovers/1009/index.html", Utils.GetFolderCover(Folders.GetFolderByID(1009)))
                Assert.Contains("Page cover", File.ReadAllText(HttpContext.Current.Server.MapPath("~/users/foldercovers/1009/index.html")))
                ' A plain URL cover comes back unchanged.
                Assert.Equal("https://portal.example.invalid/start", Utils.GetFolderCover(Folders.GetFolderByID(1010)))
                ' A cover document that is no page gives no cover and leaves no file.
                Assert.Null(Utils.GetFolderCover(Folders.GetFolderByID(2116)))
                Assert.False(File.Exists(HttpContext.Current.Server.MapPath("~/users/foldercovers/2116/index.html")))
                ' With WebFoldersAllowed set to "N", even the URL cover comes back as Nothing. The
                ' Finally sets it back to "Y" for other tests.
                WebSession.Context.SBConfiguration("WebFoldersAllowed", "", True) = "N"
                Try
                    Assert.Null(Utils.GetFolderCover(Folders.GetFolderByID(1010)))
                Finally
                    WebSession.Context.SBConfiguration("WebFoldersAllowed", "", True) = "Y"
                End Try
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub ClipboardDocumentsAreBoundBothWaysAndUnboundOneByOneOrAll()
        Site.Run(
            Sub()
                ' SignIn returns the context, and the Bound helper uses its EDocuments.
                Dim Docs = TestUser.SignIn("admin", "admin").EDocuments
                ' Bound returns a document's bound IDs sorted, so the comparisons do not depend on
                ' the order they come back in.
                Dim Bound = Function(ID As Integer) Docs.GetDocumentByID(ID).GetBoundDocuments(True, Nothing).Select(Function(D) D.ID).OrderBy(Function(I) I)
                ' Three links are copied, two documents and one folder, and the count covers all
                ' three.
                Assert.Equal(3, Utils.CopyLinks({New Models.Link(2114, "EDOC", ""), New Models.Link(2115, "EDOC", ""), New Models.Link(1001, "FOL", "")}))
                ' Only the documents are bound.
                Assert.Equal(2, Utils.PasteLinksToDoc(2113))
                Assert.Equal({2114, 2115}, Bound(2113))
                ' Binding works both ways: the pasted document now lists 2113.
                Assert.Equal({2113}, Bound(2114))
                ' Unbinding one document removes the binding from both sides.
                Assert.Equal(1, Utils.DeleteLinksFromDoc(2113, {New Models.Link(2114, "EDOC", "")}))
                Assert.Equal({2115}, Bound(2113))
                Assert.Empty(Bound(2114))
                ' A link with ID 0 and kind "ALL" unbinds every remaining document of 2113 at
                ' once, again from both sides.
                Assert.Equal(1, Utils.DeleteLinksFromDoc(2113, {New Models.Link(0, "ALL", "")}))
                Assert.Empty(Bound(2113))
                Assert.Empty(Bound(2115))
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub AnOfficeFileExportedForViewingIsReadOnlyAndForEditingWritable()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                ' A unique name in the temp folder with the .docx extension.
                Dim FileName = Path.Combine(Path.GetTempPath(), "doc-2110-" & Guid.NewGuid().ToString("N") & ".docx")
                Dim Body = Version(2110, 1).Body
                Try
                    ' Export in View mode marks the .docx read-only.
                    Assert.True(Body.ExportToFile(API.EDocument.ExportMode.View, FileName, False, API.EDocument.ExportedSignaturesType.None))
                    Assert.True(File.GetAttributes(FileName).HasFlag(FileAttributes.ReadOnly))
                    ' Exporting in Edit mode over the same read-only file succeeds and clears the
                    ' flag.
                    Assert.True(Body.ExportToFile(API.EDocument.ExportMode.Edit, FileName, False, API.EDocument.ExportedSignaturesType.None))
                    Assert.False(File.GetAttributes(FileName).HasFlag(FileAttributes.ReadOnly))
                    Assert.Equal("Trial text", File.ReadAllText(FileName))
                    ' A file that Office does not open is left as it is.
                    Assert.True(Body.ExportToFile(API.EDocument.ExportMode.View, FileName & ".txt", False, API.EDocument.ExportedSignaturesType.None))
                    Assert.False(File.GetAttributes(FileName & ".txt").HasFlag(FileAttributes.ReadOnly))
                Finally
                    ' The asserted TryUnlock shows that the Edit export left a global lock on
                    ' version 1. It is released here so later tests find the version unlocked.
                    Assert.True(Version(2110, 1).GlobalLock.TryUnlock())
                    File.Delete(FileName)
                    File.Delete(FileName & ".txt")
                End Try
            End Sub, Cookies:=Admin)
    End Sub

End Class
