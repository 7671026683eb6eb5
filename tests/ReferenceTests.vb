Imports System.Drawing
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports TelreLor.Foundation.Patterns
Imports TelreLor.Foundation.Utilities
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Management
Imports Xunit

Public Class ReferenceTests

    ''' <summary>
    ''' Runs the query and joins the Name of each result record with commas, so one assertion can
    ''' compare the whole ordered result.
    ''' </summary>
    Private Shared Function Names(Query As IReferenceQuery) As String
        Query.Execute()
        Return String.Join(",", Query.Result.Select(Function(R) R.Name))
    End Function

    <Fact>
    Public Sub QueriesOverAnOrdinaryAndASharedReference()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Query = WebSession.Reference("Departments")
                ' The concrete query class depends on the reference: a GeneralReferenceQuery for
                ' Departments and a SharedReferenceQuery for Currencies below.
                Assert.Equal("GeneralReferenceQuery", Query.GetType().Name)
                ' The builder calls chain on the same object, which Names then runs: active state,
                ' a Name filter on "a", budget descending, then skip one and take two, which
                ' leaves Sales and Accounting.
                Query.Where("[State]=""A""").Filter({"Name"}, "a").OrderBy("Budget", API.SortDirection.Descending).Select({"Code"}).Skip(1).Take(2)
                Assert.Equal("Sales,Accounting", Names(Query))
                ' Without Take every record; the active-state option joins the Where condition.
                Assert.Equal("Accounting,Logistics,Management,Sales",
                             Names(WebSession.Reference("Departments").Where("[Budget]!=""0""").OrderBy("Name").SetOptions(ReferenceQueryOption.OnlyActiveRecords)))
                ' The trailing underscore is needed because Shared is a Visual Basic keyword.
                Dim Shared_ = WebSession.Reference("Currencies")
                Assert.Equal("SharedReferenceQuery", Shared_.GetType().Name)
                Assert.Equal("Euro,US dollar", Names(Shared_.SetOptions(ReferenceQueryOption.OnlyActiveRecords).OrderBy("Name")))
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

    <Fact>
    Public Sub SpecialQueriesHideWhatTheAvailableObjectsHide()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                ' The REVIEW route is hidden, the DRAFT one has no correct scheme.
                Assert.Equal("Approval", Names(WebSession.Reference("StandardRoutes")))
                ' ShowAllStandartRoute brings back the hidden Review route, but the Draft route
                ' still stays out.
                Assert.Equal("Approval,Review", Names(WebSession.Reference("StandardRoutes").SetOptions(ReferenceQueryOption.ShowAllStandartRoute)))
                Assert.Equal("Contract,Cover", Names(WebSession.Reference("DocumentKinds")))
                Assert.Equal("Standard card", Names(WebSession.Reference("DocumentCardTypes")))
                ' With True as the second argument, both card types are expected back; OrderBy
                ' fixes their order for the comparison.
                Assert.Equal("Contract card,Standard card", Names(WebSession.Reference("DocumentCardTypes", True).OrderBy("Name")))
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
        ' A clerk's extensions hide a second card type: both stay hidden.
        Site.Run(
            Sub()
                ' jdoe signs in under a session cookie of his own, so this request does not reuse
                ' the admin's session.
                TestUser.SignIn("jdoe", "secret")
                Assert.Equal("Standard card", Names(WebSession.Reference("DocumentCardTypes")))
            End Sub, Cookies:=TestUser.SessionCookie("jdoe"))
    End Sub

    <Fact>
    Public Sub OnAMobileARestrictedReferenceIsQueriedOnlyWithAFilter()
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                Assert.True(Utils.CheckReferenceCanBeShownInFull("Departments"))
                ' Departments may be shown in full; for Salaries, called with False, the check is
                ' expected to answer False.
                Assert.False(Utils.CheckReferenceCanBeShownInFull("Salaries", False))
                ' IsMobile persists in the session across requests, so the Finally clears it for
                ' later tests that share jdoe's session.
                Utils.IsMobile = True
                Try
                    ' On a mobile, an unfiltered Salaries query throws NotSupportedException,
                    ' while a filtered one runs; Departments may be shown in full, so it runs
                    ' without a filter and Execute returns its count of 5.
                    Assert.Throws(Of NotSupportedException)(Function() WebSession.Reference("Salaries").Execute())
                    Assert.Equal("Admin salary", Names(WebSession.Reference("Salaries").Filter({"Name"}, "salary")))
                    Assert.Equal(5, WebSession.Reference("Departments").Execute())
                Finally
                    Utils.IsMobile = False
                End Try
            End Sub, Cookies:=TestUser.SessionCookie("jdoe"))
    End Sub

    <Fact>
    Public Sub RecordModelsAndRecordColouringInFolderContents()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Factory = WebSession.ModelFactory
                ' The same record, 803, gives a different model for each model type: the default
                ' gives a ReferenceRecordModel, Content gives one carrying the requested
                ' requisites, and Link gives a BaseObjectModel.
                Dim Full = DirectCast(Factory.GetObjectModel(803, API.ObjectType.ReferenceRecord, "Departments"), Models.ReferenceRecordModel)
                Assert.Equal({"Departments", "Department", "Archive office"}, {Full.ReferenceCode, Full.ReferenceCaption, Full.Name})
                Dim Content = DirectCast(Factory.GetObjectModel(803, API.ObjectType.ReferenceRecord, "Departments", ModelType.Content, {"Head"}),
                                         Models.ReferenceRecordContentItemViewModel)
                Assert.Equal("John Doe", Content.Requisites("Head").DisplayValue)
                Assert.Equal("Departments", Content.ParentReference.Name)
                Dim Link = Factory.GetObjectModel(803, API.ObjectType.ReferenceRecord, "Departments", ModelType.Link)
                ' The type is compared by its integer value, which the test expects to be 5 for a
                ' reference record.
                Assert.Equal({"BaseObjectModel", "5", "803"}, {Link.GetType().Name, CStr(CInt(Link.Type)), CStr(Link.ID)})

                Dim Folder = WebSession.Context.Folders.GetFolderByID(1400)
                ' Styles is a function so that the folder content can be built again after the
                ' configuration change below; it maps each record ID to the Styles of its model.
                Dim Styles = Function() Factory.GetFolderContent(Folder, API.Folder.FolderContentType.all, {"Name"}).
                    Cast(Of Models.ReferenceRecordContentItemViewModel).ToDictionary(Function(M) M.ID, Function(M) M.Styles)
                Dim Coloured = Styles()
                ' Record 801 has no colouring and gets Nothing; record 803 gets grey text on a
                ' light background, not bold.
                Assert.Null(Coloured(801))
                Assert.Equal({"#808080", "#f0f0f0", "False"}, {Coloured(803).Color, Coloured(803).BackColor, CStr(Coloured(803).Bold)})
                ' ReferenceStyleMode is application-wide, so the Finally restores
                ' UserDefaultEnabled; with Disabled, 803 loses its styles.
                API.Application.SBConfiguration("ReferenceStyleMode") = "Disabled"
                Try
                    Assert.Null(Styles()(803))
                Finally
                    API.Application.SBConfiguration("ReferenceStyleMode") = "UserDefaultEnabled"
                End Try
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

    <Fact>
    Public Sub TooltipsAndTheUserImage()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                Dim Info = Utils.GetAdditionalInfo("Users", 101)
                ' Requisites with an empty caption are skipped, and any Href is appended to the
                ' text, so a reference requisite reads as its value followed by its link.
                Dim Texts = Info.Requisites.Where(Function(R) R.Caption <> "").Select(Function(R) R.Caption & "=" & R.Text & If(R.Href, ""))
                Assert.Equal({"Full name=Administrator", "Department=Management/reference.aspx?id=801&compcode=Departments", "Phone number=100"}, Texts)
                Dim Server = HttpContext.Current.Server
                ' Info.Image is a path from the site root; MapPath turns it into a file so the
                ' photo's size, 77 by 88, can be checked.
                Using Photo = Image.FromFile(Server.MapPath("~/" & Info.Image))
                    Assert.Equal(New Size(77, 88), Photo.Size)
                End Using
                Assert.True(Utils.HasCurrentUserAdditionalInfo())
                Dim Small = Utils.GetCurrentUserImage()
                ' The small image is a separate file ending in _16.jpg; its 14 by 16 matches the
                ' 77 by 88 photo at a height of 16, since 77 × 16 / 88 = 14.
                Assert.EndsWith("_16.jpg", Small)
                Using Photo = Image.FromFile(Server.MapPath("~/" & Small))
                    Assert.Equal(New Size(14, 16), Photo.Size)
                End Using
                ' A record without an image, and an empty reference requisite: no link.
                Info = Utils.GetAdditionalInfo("Departments", 805)
                Assert.Null(Info.Image)
                ' Href is concatenated directly here, and Visual Basic's & treats Nothing as an
                ' empty string, so the empty Head requisite gives just "Head=".
                Assert.Equal({"Head=", "Phone number=500"}, Info.Requisites.Select(Function(R) R.Caption & "=" & R.Text & R.Href))
                ' The seed hides the groups' parent requisite, the organisation's structure.
                Assert.True(Utils.CheckOrgIsHidden("UserGroups", False))
                ' Without the second argument, the same check is expected to throw
                ' NotSupportedException instead of returning True.
                Assert.Throws(Of NotSupportedException)(Function() Utils.CheckOrgIsHidden("UserGroups"))
                Assert.False(Utils.CheckOrgIsHidden("Departments"))
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
        ' A user without a photo gets no image.
        Site.Run(
            Sub()
                TestUser.SignIn("jdoe", "secret")
                Assert.Equal("", Utils.GetCurrentUserImage())
            End Sub, Cookies:=TestUser.SessionCookie("jdoe"))
    End Sub

    <Fact>
    Public Sub BindingObjectsToARecord()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                ' Bound reads the IDs of the objects bound to record 805 afresh on each call.
                Dim Bound = Function() String.Join(",", WebSession.Context.References("Departments").GetRecordByID(805).BoundObjects(Nothing).Select(Function(O) O.ID))
                ' CopyLinks stores the links that BindLinksToReference then reads: document 2001,
                ' folder 1007 and ID 99999, which ends up unbound.
                Utils.CopyLinks({New Models.Link(2001, "EDOC", ""), New Models.Link(1007, "FOL", ""), New Models.Link(99999, "EDOC", "")})
                ' Only the two existing objects are bound; binding again adds 0 because both are
                ' already bound, and an unknown reference also gives 0.
                Assert.Equal(2, Utils.BindLinksToReference(805, "Departments"))
                Assert.Equal(0, Utils.BindLinksToReference(805, "Departments"))
                Assert.Equal(0, Utils.BindLinksToReference(805, "NoSuchReference"))
                Assert.Equal("2001,1007", Bound())
                ' Unbinding removes only the listed document and returns 1; a link with ID 0 and
                ' type ALL then removes the remaining folder.
                Assert.Equal(1, Utils.UnBindLinksFromReference(805, "Departments", {New Models.Link(2001, "EDOC", "")}))
                Assert.Equal("1007", Bound())
                Assert.Equal(1, Utils.UnBindLinksFromReference(805, "Departments", {New Models.Link(0, "ALL", "")}))
                Assert.Equal("", Bound())
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

    ''' <summary>The help systems keep their settings for the process: start them anew.</summary>
    Private Shared Sub ResetHelp()
        ' Each singleton keeps its instance in the private shared field FInstance; setting it to
        ' Nothing by reflection makes the next use build a new one from the current configuration.
        For Each T In {GetType(Singleton(Of StandardHelpSystem)), GetType(Singleton(Of ExternalHelpSystem))}
            T.GetField("FInstance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
    End Sub

    <Fact>
    Public Sub ContextHelpFromTheHelpServerAndFromAReference()
        Site.Run(
            Sub()
                TestUser.SignIn("admin", "admin")
                ' Config writes both help settings and resets the singletons, since the help
                ' systems would otherwise keep the settings they read earlier.
                Dim Config = Sub(Server As String, External As String)
                                 API.Application.SBConfiguration("HelpServerName") = Server
                                 API.Application.SBConfiguration("ExternalHelpSystemSettings") = External
                                 ResetHelp()
                             End Sub
                ' Urls keeps only the part of each link before "?", so the token in the query
                ' stays out of the comparison.
                Dim Urls = Function(ID As String) String.Join(" ", HelpSystemHelper.GetLinks(ID).Keys.Select(Function(K) K.Split("?"c)(0)))
                Try
                    Config("help.example.invalid/", "")
                    Assert.True(HelpSystemHelper.IsAvailable)
                    Dim Link = HelpSystemHelper.GetLinks("1006").Single()
                    Assert.StartsWith("http://help.example.invalid/7.50/en/?kind=web&topic=1006&token=", Link.Key)
                    ' The caption comes back HTML-encoded.
                    Assert.Equal("Demo &lt;System&gt; help", Link.Value)
                    Dim Token = Link.Key.Substring(Link.Key.IndexOf("token=") + 6)
                    ' The token is two characters followed by the hex CRC32 (UTF-8) of those two
                    ' characters joined with the topic ID, 1006.
                    Assert.Equal(Crc32.Calculate(Token.Substring(0, 2) & "1006", Encoding.UTF8).ToString("x2"), Token.Substring(2))

                    Config("help.example.invalid/", "HelpLinks#ObjectID")
                    ' With the external setting added, object 2001 gets the help server's link
                    ' first and then the one from the reference.
                    Assert.Equal("http://help.example.invalid/7.50/en/ https://help.example.invalid/en/contract.html", Urls("2001"))
                    Assert.Equal("Contract help", HelpSystemHelper.GetLinks("2001")("https://help.example.invalid/en/contract.html"))

                    ' The reference alone: an object without links gets the default context's.
                    Config("", "HelpLinks#ObjectID")
                    Assert.True(HelpSystemHelper.IsAvailable)
                    Assert.Equal("https://help.example.invalid/en/contract.html", Urls("2001"))
                    ' Object 9999 has no links of its own, so it gets the default context's link.
                    Assert.Equal("https://help.example.invalid/en/index.html", Urls("9999"))
                    ' A caption requisite the reference lacks gives the empty caption.
                    Config("", "HelpLinks#ObjectID#Title")
                    Assert.Equal("(no caption)", HelpSystemHelper.GetLinks("2001")("https://help.example.invalid/en/contract.html"))

                    Config("", "")
                    ' With neither setting, help is unavailable and GetLinks returns Nothing.
                    Assert.False(HelpSystemHelper.IsAvailable)
                    Assert.Null(HelpSystemHelper.GetLinks("2001"))
                Finally
                    ' The Finally goes back to the server-only settings this test started from.
                    Config("help.example.invalid/", "")
                End Try
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

End Class
