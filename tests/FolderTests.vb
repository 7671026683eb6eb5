Imports System.IO
Imports System.Web
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports Xunit

''' <summary>Folder contents, their per-user cache, content queries, folder models and the link clipboard.</summary>
Public Class FolderTests

    ''' <summary>
    ''' One admin session cookie is built once and shared by every test here that runs as admin.
    ''' </summary>
    Private Shared ReadOnly Admin As String = TestUser.SessionCookie("admin")

    ''' <summary>
    ''' Names renders models as "ID:Name" joined by commas, for example "1311:Sample
    ''' memo,1312:Sample price list". It keeps the order it is given, so callers sort by ID when
    ''' order is not under test.
    ''' </summary>
    Private Shared Function Names(Items As IEnumerable(Of Models.BaseContentItemViewModel)) As String
        Return String.Join(",", Items.Select(Function(M) M.ID & ":" & M.Name))
    End Function

    <Fact>
    Public Sub FolderContentsAreModelsOfTheChildrenWithoutSearchCards()
        Site.Run(
            Sub()
                Dim Ctx = TestUser.SignIn("admin", "admin")
                ' Level 2 lies below the user scope's nesting level: no cache.
                Dim Items = WebSession.ModelFactory.GetFolderContents(Ctx.Folders.GetFolderByID(1301), 2, {"Name", "Author"}, False).
                    ToDictionary(Function(M) M.ID)
                ' Folder 1301 yields six children, each returned as the model class of its own
                ' object kind.
                Assert.Equal({803, 1011, 1302, 1311, 3002, 3102}, Items.Keys.OrderBy(Function(K) K))
                Assert.IsType(Of Models.JobContentItemViewModel)(Items(3002))
                Assert.IsType(Of Models.TaskContentItemViewModel)(Items(3102))
                ' Records are coloured by the style rules of their reference's view.
                Dim Rec = DirectCast(Items(803), Models.ReferenceRecordContentItemViewModel)
                ' Record 803 belongs to the Departments reference and carries the colour its
                ' view's style rules give it.
                Assert.Equal({"Archive office", "Departments", "#808080"}, {Rec.Name, Rec.ParentReference.Name, Rec.Styles.Color})
                Dim Doc = DirectCast(Items(1311), Models.EDocumentContentItemViewModel)
                ' The Author requisite was requested, so its display value is filled on the
                ' document model.
                Assert.Equal({"Sample memo", "Administrator", "Memo"}, {Doc.Name, Doc.Requisites("Author").DisplayValue, Doc.KindName})
                Dim Sub1 = DirectCast(Items(1302), Models.FolderContentItemViewModel)
                ' The subfolder model exposes its author's full name and its content type as a
                ' string.
                Assert.Equal({"Sample documents", "John Doe", "2"}, {Sub1.Name, Sub1.AuthorFullName, Sub1.ContentType})
                Assert.True(Sub1.IsNeedShowUnreadJobCount)
                ' Another user's inbox is named after its owner.
                Assert.Equal("Inbox John Doe", Items(1011).Name)
                ' A search folder lists what it finds.
                Assert.Equal("1311:Sample memo,1312:Sample price list",
                             Names(WebSession.ModelFactory.GetFolderContents(Ctx.Folders.GetFolderByID(1303), 1, {"Name"}, False).OrderBy(Function(M) M.ID)))
            End Sub, Cookies:=Admin)
        ' jdoe may edit 2001 and only view 2002; he performs job 3001, which admin initiated.
        Site.Run(
            Sub()
                Dim Ctx = TestUser.SignIn("jdoe", "secret")
                ' Folder 1006 is read as jdoe, so the rights flags below are jdoe's.
                Dim Items = WebSession.ModelFactory.GetFolderContents(Ctx.Folders.GetFolderByID(1006), 2, {"Name"}, False).ToDictionary(Function(M) M.ID)
                ' 2001 is editable and 2002 read-only for jdoe.
                Assert.Equal({False, True}, {DirectCast(Items(2001), Models.EDocumentContentItemViewModel).IsReadOnlyRights, DirectCast(Items(2002), Models.EDocumentContentItemViewModel).IsReadOnlyRights})
                ' jdoe has performer rights on job 3001.
                Assert.True(DirectCast(Items(3001), Models.JobContentItemViewModel).HasUserPerformerRights)
            End Sub, Cookies:=TestUser.SessionCookie("jdoe"))
    End Sub

    <Fact>
    Public Sub CachedContentsRefreshJustTheChangedChildrenAndSurviveSaveAndLoad()
        Site.Run(
            Sub()
                Dim Ctx = TestUser.SignIn("admin", "admin")
                Dim Factory = WebSession.ModelFactory
                Dim Reqs = {"Name"}
                ' Level 1 is within the user scope's nesting, so this first listing of 1304 is
                ' cached.
                Dim First = Factory.GetFolderContents(Ctx.Folders.GetFolderByID(1304), 1, Reqs, False).ToDictionary(Function(M) M.ID)
                Assert.Equal("1302:Sample documents,1312:Sample price list,1313:Cache memo", Names(First.Values.OrderBy(Function(M) M.ID)))
                ' Changes in the server: a link removed, one added, a child renamed.
                Assert.Equal(1, Utils.DeleteLinksFromFolder(1304, {New Models.Link(1312, "EDOC", "")}))
                Assert.Equal(1, Utils.PasteLinksToFolder(1304, New List(Of API.Link) From {New API.Link(2002, API.ObjectType.EDocument, "")}))
                Dim Memo = Ctx.EDocuments.GetDocumentByID(1313)
                Memo.Requisites("Name").Value = "Cache memo 2"
                Memo.Save()
                ' The second listing shows the removal, the added 2002 and the renamed 1313.
                Dim Second = Factory.GetFolderContents(Ctx.Folders.GetFolderByID(1304), 1, Reqs, False).ToDictionary(Function(M) M.ID)
                Assert.Equal("1302:Sample documents,1313:Cache memo 2,2002:Memo on deliveries", Names(Second.Values.OrderBy(Function(M) M.ID)))
                ' The unchanged child 1302 is the same model instance as before, so only changed
                ' children were rebuilt.
                Assert.Same(First(1302), Second(1302))
                ' Within five seconds of the refresh the cached list comes back as it was.
                Memo.Requisites("Name").Value = "Cache memo 3"
                Memo.Save()
                ' The two lists are compared unsorted, so the cached list must match in order too.
                ' It still says Cache memo 2 although the server now holds Cache memo 3.
                Assert.Equal(Names(Second.Values), Names(Factory.GetFolderContents(Ctx.Folders.GetFolderByID(1304), 1, Reqs, False)))
                ' The cache is kept in the user's scope file and read back from it.
                Factory.SaveFolderModelCache(Ctx.CurrentUser.ID)
                ' The scope file is named after the current user's ID, here User101Scope.dat.
                Assert.True(File.Exists(HttpContext.Current.Server.MapPath("~/users/UsersScopes/User101Scope.dat")))
                ' A fresh ModelFactory on the same context starts without this cache until
                ' LoadFolderModelCache reads the file.
                Dim Loaded As New ModelFactory(Ctx)
                Loaded.LoadFolderModelCache(Ctx.CurrentUser.ID)
                ' The loaded folder model lists Cache memo 2, not 3, so its contents come from the
                ' saved cache and not from the server.
                Dim Model = DirectCast(Loaded.GetObjectModel(Ctx.Folders.GetFolderByID(1304), ModelType.Content), Models.FolderContentItemViewModel)
                Assert.Equal(Names(Second.Values), Names(Model.Contents.Values))
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub FolderContentOfOneTypeAndContentQueriesWithAndWithoutPaging()
        Site.Run(
            Sub()
                Dim Ctx = TestUser.SignIn("admin", "admin")
                Dim Factory = WebSession.ModelFactory
                Dim Mixed = Ctx.Folders.GetFolderByID(1301)
                ' GetFolderContent with a single content type returns only that kind from the
                ' mixed folder 1301.
                Assert.Equal("1311:Sample memo", Names(Factory.GetFolderContent(Mixed, API.Folder.FolderContentType.EDocuments, {"Name"})))
                ' The folders come back as 1302 then 1011, the order the call returns them in, not
                ' sorted by ID.
                Assert.Equal("1302:Sample documents,1011:Inbox John Doe", Names(Factory.GetFolderContent(Mixed, API.Folder.FolderContentType.Folders, {"Name"})))
                Dim Tasks = Ctx.Folders.GetFolderByID(1307)
                ' Without paging, the task query of 1307 returns all three tasks.
                Assert.Equal("3101,3102,3103", String.Join(",", Factory.GetContent(Tasks.ContentQuery(API.ObjectType.Task), {"Subject"}).Select(Function(M) M.ID)))
                ' Pages are numbered from 0 and sorted by name.
                Assert.Equal("3101:Approve the Acme contract,3103:Check the contract prices",
                             Names(Factory.GetContent(Tasks.ContentQuery(API.ObjectType.Task), {"Subject"}, 0, 2)))
                Assert.Equal("3102:Review the memo", Names(Factory.GetContent(Tasks.ContentQuery(API.ObjectType.Task), {"Subject"}, 1, 2)))
                ' The filter joins clauses with | and &. The lower-case "check the contract
                ' prices" still matches task 3103, so string comparison here ignores case.
                Dim Query = Tasks.ContentQuery(API.ObjectType.Task).Where("[Subject]=""Review the memo"" | ([Subject]!=""x"" & [Subject]=""check the contract prices"")", False)
                Assert.Equal("3102,3103", String.Join(",", Factory.GetContent(Query, {"Subject"}).Select(Function(M) M.ID)))
                ' Asking a task folder for jobs yields an empty result, not an error.
                Assert.Empty(Factory.GetContent(Tasks.ContentQuery(API.ObjectType.Job), {"Subject"}))
                ' An unquoted value is rejected with FormatException. ToList forces enumeration,
                ' so the assertion holds whether parsing happens at the call or during iteration.
                Assert.Throws(Of FormatException)(Function() Factory.GetContent(Tasks.ContentQuery(API.ObjectType.Task).Where("[Subject]=memo", False), {"Subject"}).ToList())
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub FolderModelsByIDAndTheComponentsFolderCacheOfTheSignIn()
        Site.Run(
            Sub()
                Dim Ctx = TestUser.SignIn("admin", "admin")
                Dim Factory = WebSession.ModelFactory
                ' With no model type given, GetObjectModel returns a full FolderModel.
                Dim Full = DirectCast(Factory.GetObjectModel(1302, API.ObjectType.Folder), Models.FolderModel)
                Assert.Equal(API.Folder.FolderContentType.EDocuments, Full.ContentType)
                Dim Card = DirectCast(Factory.GetObjectModel(1001, API.ObjectType.Folder, Nothing, ModelType.Card), Models.FolderModel)
                Assert.Equal(API.Folder.SpecFolderType.Inbox, Card.FolderType)
                ' The content model carries the requested Name requisite and the content type as a
                ' string.
                Dim Content = DirectCast(Factory.GetObjectModel(1004, API.ObjectType.Folder, Nothing, ModelType.Content, {"Name"}), Models.FolderContentItemViewModel)
                Assert.Equal({"References", "6", "References"}, {Content.Name, Content.ContentType, Content.Requisites("Name").DisplayValue})
                ' A link model holds just the ID and object type.
                Dim Link = Factory.GetObjectModel(1302, API.ObjectType.Folder, Nothing, ModelType.Link)
                Assert.Equal({1302, API.ObjectType.Folder}, {Link.ID, Link.Type})
                ' 1311 is a document, so asking for it as a folder gives Nothing for every model
                ' type tried.
                For Each Kind In {ModelType.Full, ModelType.Content, ModelType.Link}
                    Assert.Null(Factory.GetObjectModel(1311, API.ObjectType.Folder, Nothing, Kind))
                Next
                ' Built at sign-in: the folders of the Components folder, with their components.
                Dim Components = WebSession.ComponentsFolderCache
                Assert.Equal({1003, 1004}, Components.Keys.OrderBy(Function(K) K))
                ' 1004 is both a top-level key and a child of 1003, and both entries are the same
                ' instance.
                Assert.Same(Components(1004), Components(1003).Contents(1004))
                Dim Departments = Components(1003).Contents(1201)
                ' Component 1201 is a reference component on Departments shown through its Main
                ' view.
                Assert.Equal({"Reference", "Departments", "Main"}, {Departments.ComponentType.ToString(), Departments.Reference.Name, Departments.ReferenceView})
                Assert.Equal(API.ComponentType.Report, Components(1004).Contents(1203).ComponentType)
                ' A report component has no Reference.
                Assert.Null(Components(1004).Contents(1203).Reference)
            End Sub, Cookies:=Admin)
    End Sub

    <Fact>
    Public Sub TheLinkClipboardCopiesPastesAndCutsThroughTheFolderFilters()
        Site.Run(
            Sub()
                Dim Ctx = TestUser.SignIn("admin", "admin")
                ' Contents lists a folder's child IDs of all kinds, sorted and comma-joined, for
                ' example "802,1311,3101".
                Dim Contents = Function(ID As Integer) String.Join(",", Ctx.Folders.GetFolderByID(ID).Contents(API.Folder.FolderContentType.All).Select(Function(O) O.ID).OrderBy(Function(I) I))
                ' CopyLinks puts three links on the clipboard and returns the count. The
                ' lower-case kind "ref" is accepted alongside "TASK" and "EDOC".
                Assert.Equal(3, Utils.CopyLinks({New Models.Link(3101, "TASK", ""), New Models.Link(1311, "EDOC", ""), New Models.Link(802, "ref", "Departments")}))
                Assert.Equal(3, Utils.PasteLinksToFolder(1306))
                ' A second paste of the same clipboard adds nothing, and the next line shows each
                ' ID in 1306 only once.
                Assert.Equal(0, Utils.PasteLinksToFolder(1306))
                Assert.Equal("802,1311,3101", Contents(1306))
                ' A link of kind Any pastes what the linked folder holds.
                Assert.Equal(2, Utils.PasteLinksToFolder(1306, New List(Of API.Link) From {New API.Link(1305, API.ObjectType.Any, "")}))
                ' A record link resolves through its reference name. An unknown reference name, or
                ' a user link, resolves to Nothing.
                Assert.Equal("Accounting", Utils.GetObjectByLink(New API.Link(802, API.ObjectType.ReferenceRecord, "Departments")).Name)
                Assert.Null(Utils.GetObjectByLink(New API.Link(802, API.ObjectType.ReferenceRecord, "Nowhere")))
                Assert.Null(Utils.GetObjectByLink(New API.Link(101, API.ObjectType.User, "")))
                Dim Model = Utils.ConvertLink_ObjectToModel(New API.Link(802, API.ObjectType.ReferenceRecord, "Departments"))
                ' The model form names the kind in upper case, REF, and puts the reference name in
                ' CompCode.
                Assert.Equal({"REF", "Departments"}, {Model.Kind, Model.CompCode})
                ' CopyLinks throws NotImplementedException for a link of kind USER.
                Assert.Throws(Of NotImplementedException)(Function() Utils.CopyLinks({New Models.Link(101, "USER", "")}))
                Assert.Equal(1, Utils.DeleteLinksFromFolder(1306, {New Models.Link(1311, "EDOC", "")}))
                ' An ALL link with ID 0 removes three links at once, after which no ID containing
                ' 31 is left in 1306.
                Assert.Equal(3, Utils.DeleteLinksFromFolder(1306, {New Models.Link(0, "ALL", "")}))
                Assert.DoesNotContain("31", Contents(1306))
                ' All of a task folder through the extension's predefined filter, then through the user's filter.
                Assert.Equal(1, Utils.DeleteLinksFromFolder(1305, {New Models.Link(0, "ALL", "")}, "", Nothing, "Running"))
                ' The ANY link narrows the deletion by the MEMO filter over the Subject requisite
                ' and removes one task.
                Assert.Equal(1, Utils.DeleteLinksFromFolder(1305, {New Models.Link(0, "ANY", "")}, "MEMO", {"Subject"}))
                ' After both filtered deletions, only task 3103 remains in 1305.
                Assert.Equal("3103", Contents(1305))
            End Sub, Cookies:=Admin)
    End Sub

End Class
