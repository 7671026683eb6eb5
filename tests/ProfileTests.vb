Imports TelreLor.WebAccess
Imports Xunit

Public Class ProfileTests

    <Fact>
    Public Sub TypedSettingsReadBackWhatWasSetOrTheirDefaults()
        ' Each test in this class runs under the cookie WAUID=profile-both, so they all share one
        ' session and one profile; TestUser.SignIn logs in only when that session has no context
        ' yet.
        Site.Run(Sub()
            Dim Context = TestUser.SignIn("both", "both")
            Dim Profile = WebSession.Profile
            ' Nothing has been set yet, so these are the getters' defaults: the light theme, the
            ' AgentEdit list action and en-US.
            Assert.Equal("light", Profile.LastThemeType)
            Assert.Equal(UserProfile.DefaultListActionMode.AgentEdit, Profile.DefaultListAction)
            Assert.Equal("en-US", Profile.Language)
            Profile.IntervalCheckNewJobs = 25
            Profile.IsDisplayNewJobsAlert = False
            ' The value 5000 is out of range, and it reads back as 2000 below, so the stored width
            ' is expected to be capped at 2000.
            Profile.SideBarWidth = 5000
            Profile.DefaultListAction = UserProfile.DefaultListActionMode.Card
            ' The sort is stored with an empty second key but read back with "1001", so a value
            ' stored without that key is expected to serve other keys too.
            Profile.DefaultSort(API.Folder.FolderContentType.Folders, "") = "Name"
            ' Setting NewLanguage is expected to change what Language returns, as the last
            ' assertion checks.
            Profile.NewLanguage = "ru-RU"
            Assert.Equal(25, Profile.IntervalCheckNewJobs)
            Assert.False(Profile.IsDisplayNewJobsAlert)
            Assert.Equal(2000, Profile.SideBarWidth)
            Assert.Equal(UserProfile.DefaultListActionMode.Card, Profile.DefaultListAction)
            Assert.Equal("Name", Profile.DefaultSort(API.Folder.FolderContentType.Folders, "1001"))
            Assert.Equal("ru-RU", Profile.Language)
            ' The session and its user are shared with the other tests in this class, so the
            ' stored language is removed to bring back the en-US default.
            Context.UserProfile.RemoveParam("Language")
        End Sub, Cookies:="WAUID=profile-both")
    End Sub

    <Fact>
    Public Sub ReferenceSortingAndFiltersFallBackAndAreRemovedTogether()
        Site.Run(Sub()
            TestUser.SignIn("both", "both")
            Dim Profile = WebSession.Profile
            ' The call without arguments sets a sort for every reference; the next line overrides
            ' it only for Departments under the key Main.
            Profile.DefaultReferenceSort() = "Code"
            Profile.DefaultReferenceSort("Departments", "Main") = "Name"
            Assert.Equal("Code", Profile.DefaultReferenceSort())
            ' Currencies has no sort of its own, so it falls back to Code; the extra folder
            ' argument on the next line does not hide the Departments value.
            Assert.Equal("Code", Profile.DefaultReferenceSort("Currencies"))
            Assert.Equal("Name", Profile.DefaultReferenceSort("Departments", "Main", "folder-1001"))

            ' AddNewUserFilter returns True for a new ID and False when the reference already has
            ' a filter with that ID, whatever the new name.
            Assert.True(Profile.AddNewUserFilter("Departments", "1", "Mine"))
            Assert.False(Profile.AddNewUserFilter("Departments", "1", "Other"))
            Profile.ReferenceFilterExpression("Departments", "1") = "Code = 'D1'"
            Profile.ReferenceColumnsFilterValuesAsJSON("Departments", "1") = "{""Code"":""D1""}"
            Assert.Equal("Code = 'D1'", Profile.ReferenceFilterExpression("Departments", "1"))
            ' An ID without a filter, here -1, reads as an empty expression.
            Assert.Equal("", Profile.ReferenceFilterExpression("Departments", "-1"))
            ' Removing a filter also clears its expression and its column values, which read back
            ' as the empty JSON object "{}".
            Profile.ReferenceFilterRemove("Departments", "1")
            Assert.Empty(Profile.ReferenceUserFilters("Departments"))
            Assert.Equal("", Profile.ReferenceFilterExpression("Departments", "1"))
            Assert.Equal("{}", Profile.ReferenceColumnsFilterValuesAsJSON("Departments", "1"))
            ' The highest ID stays the highest when a lower one is removed.
            Assert.True(Profile.AddNewUserFilter("Departments", "1", "Mine") AndAlso Profile.AddNewUserFilter("Departments", "2", "Theirs"))
            Profile.ReferenceFilterRemove("Departments", "1")
            Assert.Equal(2, Profile.GetMaxUserFilterID("Departments"))
        End Sub, Cookies:="WAUID=profile-both")
    End Sub

    <Fact>
    Public Sub LastObjectsAndRunComponentsKeepTheNewestAndReachTheServer()
        Site.Run(Sub()
            Dim Context = TestUser.SignIn("both", "both")
            Dim Profile = WebSession.Profile
            ' Thirteen folders (1001-1013), five documents (2001-2005) and three jobs (3001-3003)
            ' are added, then folder 1001 again: 22 adds of 21 distinct objects.
            For Each Obj In Enumerable.Range(1001, 13).Select(Function(ID) CType(Context.Folders.GetFolderByID(ID), API.BaseDataObject)).
                    Concat(Enumerable.Range(2001, 5).Select(Function(ID) Context.EDocuments.GetDocumentByID(ID))).
                    Concat(Enumerable.Range(3001, 3).Select(Function(ID) Context.Jobs.GetJobByID(ID))).Concat({Context.Folders.GetFolderByID(1001)})
                Profile.AddLastObject(Obj)
            Next
            Dim All = Profile.LastOpenedObjects(API.ObjectType.DataObject).Select(Function(L) L.ID).ToList()
            ' Twenty-one distinct objects and a limit of 20 drop 1002, so the list starts at 1003,
            ' and the repeated 1001 ends up last instead of being stored twice.
            Assert.Equal(20, All.Count)
            Assert.Equal({1003, 1004}, All.Take(2))
            Assert.Equal(1001, All.Last())
            ' GetLastObjects filters the same list by type and keeps the order in which the
            ' documents were added.
            Assert.Equal({2001, 2002, 2003, 2004, 2005}, Profile.GetLastObjects(API.ObjectType.EDocument).Select(Function(D) D.ID))
            ' SyncLastObjectsToDb writes the list into the user's profile settings, where
            ' Explorer_LastOpened_0 is expected to hold job 3003 as JSON.
            Profile.SyncLastObjectsToDb()
            Assert.Contains("""ID"":3003", Context.UserProfile.Settings("Explorer_LastOpened_0", True))

            For ID = 1 To 12
                Profile.AddLastRunComponent("C" & ID)
            Next
            ' Twelve components with a limit of ten leave C3 to C12; running C5 again moves it to
            ' the end without adding a copy.
            Profile.AddLastRunComponent("C5")
            Assert.Equal({"C3", "C4", "C6", "C7", "C8", "C9", "C10", "C11", "C12", "C5"}, Profile.LastRunComponents)
        End Sub, Cookies:="WAUID=profile-both")
    End Sub

End Class
