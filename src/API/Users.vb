Imports SBRSE.Server

Namespace API

    ''' <summary>A user of the system: a record of the users reference.</summary>
    Public Class User

        ''' <summary>
        ''' Status maps stored codes to these members. Only the code "D" gives Disabled; every other
        ''' value falls through to Active.
        ''' </summary>
        Public Enum UserStatus
            Active = 0
            Disabled = 1
        End Enum

        ''' <summary>
        ''' This is the record that every property reads. It is Friend, so it is visible across the
        ''' assembly. Each text property goes through Text, so a missing value reads as "" and never
        ''' as Nothing.
        ''' </summary>
        Friend ReadOnly FData As ObjectData
        Private ReadOnly FContext As Context

        ''' <summary>
        ''' Both arguments are stored as given. A Nothing Data only surfaces when a property is
        ''' first read, because FData.ID or FData.Value then throws.
        ''' </summary>
        Friend Sub New(Data As ObjectData, Context As Context)
            FData = Data
            FContext = Context
        End Sub

        Public ReadOnly Property ID As Integer
            Get
                Return FData.ID
            End Get
        End Property

        ''' <summary>
        ''' Reads a named value of the record as text. The If supplies "" when Value returns
        ''' Nothing, so IsClosed, Status and Groups can compare or split without a null check. CStr
        ''' converts non-string values by VB rules, so the Integer 5 becomes "5".
        ''' </summary>
        Private ReadOnly Property Text(Name As String) As String
            Get
                Return CStr(If(FData.Value(Name), ""))
            End Get
        End Property

        ''' <summary>
        ''' The same "Login" key is one of the two that GetUserByName matches against.
        ''' </summary>
        Public ReadOnly Property Login As String
            Get
                Return Text("Login")
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Text(SBRSE.Constants.ReferenceRequisites.REQ_NAME)
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return Text("FullName")
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return Text(SBRSE.Constants.ReferenceRequisites.REQ_CODE)
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean
            Get
                ' Only an exact, case-sensitive "Y" counts as closed. "y", "N" and a missing value
                ' all give False.
                Return Text("Closed") = "Y"
            End Get
        End Property

        Public ReadOnly Property Status As UserStatus
            Get
                ' Only an exact "D" gives Disabled. Anything else, including the "" of a missing
                ' value, gives Active, so Active is the default.
                Return If(Text("Status") = "D", UserStatus.Disabled, UserStatus.Active)
            End Get
        End Property

        ''' <summary>The names of the groups the user belongs to.</summary>
        Friend ReadOnly Property Groups As IEnumerable(Of String)
            Get
                ' The stored value is a semicolon-separated list. Empty segments are dropped
                ' before Trim, so "Admins; ;Users;" yields "Admins", "" and "Users". The sequence
                ' is lazy and is split again on each enumeration.
                Return Text("Groups").Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(G) G.Trim())
            End Get
        End Property
    End Class

    ''' <summary>A group of users: a record of the user groups reference.</summary>
    Public Class Group
        Friend ReadOnly FData As ObjectData

        Friend Sub New(Data As ObjectData)
            FData = Data
        End Sub

        Public ReadOnly Property ID As Integer
            Get
                Return FData.ID
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return CStr(If(FData.Value(SBRSE.Constants.ReferenceRequisites.REQ_NAME), ""))
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                ' Falls back to Name only when the "FullName" value is Nothing. A group named
                ' "Sales" with no full name gives "Sales", but a stored "" is returned as "".
                Return CStr(If(FData.Value("FullName"), Name))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Each lookup scans the records of a store reference in order, with no caching. The first
    ''' matching record wins, and a fresh User or Group wraps it on every call.
    ''' </summary>
    Public Class UserFactory
        Private ReadOnly FContext As Context

        Friend Sub New(Context As Context)
            FContext = Context
        End Sub

        Private Function Records(ReferenceName As String) As IEnumerable(Of ObjectData)
            Dim Ref = FContext.Store.FindReference(ReferenceName)
            ' A reference the store does not find gives an empty sequence. The lookups then return
            ' Nothing instead of throwing.
            Return If(Ref Is Nothing, Enumerable.Empty(Of ObjectData)(), Ref.Records)
        End Function

        ''' <summary>
        ''' Accepts an Integer or its text: CStr(12) is "12", which parses to 12. Nothing, DBNull
        ''' and text that Integer.TryParse rejects, such as "12a" or "3.5", give Nothing, so callers
        ''' can treat a bad ID as "none".
        ''' </summary>
        Private Shared Function IDOf(Value As Object) As Integer?
            Dim Result As Integer
            If Value Is Nothing OrElse IsDBNull(Value) OrElse Not Integer.TryParse(CStr(Value), Result) Then Return Nothing
            Return Result
        End Function

        ''' <summary>The user with the ID (an Integer, or its text); Nothing for none.</summary>
        Public Function GetUserByID(ID As Object) As User
            Dim Key = IDOf(ID)
            If Not Key.HasValue Then Return Nothing
            Dim Data = Records(SBRSE.Constants.UsersReference.REFERENCE_NAME).FirstOrDefault(Function(R) R.ID = Key.Value)
            Return If(Data Is Nothing, Nothing, New User(Data, FContext))
        End Function

        ''' <summary>The user whose name (or login) it is; Nothing for none.</summary>
        Public Function GetUserByName(Name As String) As User
            ' A record matches when either its "Name" or its "Login" equals the argument, ignoring
            ' case. A record earlier in the reference wins even if a later one matches the other
            ' key.
            Dim Data = Records(SBRSE.Constants.UsersReference.REFERENCE_NAME).FirstOrDefault(
                Function(R) String.Equals(CStr(R.Value("Name")), Name, StringComparison.OrdinalIgnoreCase) OrElse
                            String.Equals(CStr(R.Value("Login")), Name, StringComparison.OrdinalIgnoreCase))
            Return If(Data Is Nothing, Nothing, New User(Data, FContext))
        End Function

        Public Function GetGroupByID(ID As Object) As Group
            Dim Key = IDOf(ID)
            If Not Key.HasValue Then Return Nothing
            Dim Data = Records(SBRSE.Constants.UserGroupsReference.REFERENCE_NAME).FirstOrDefault(Function(R) R.ID = Key.Value)
            ' Same lookup as GetUserByID, run over the user groups reference. The Group is built
            ' without a context.
            Return If(Data Is Nothing, Nothing, New Group(Data))
        End Function

        Public Function IsUserMemberOfGroup(User As User, GroupName As String) As Boolean
            ' A Nothing user gives False rather than throwing. The group name is compared
            ' case-insensitively with the trimmed names from Groups, so "admins" matches a stored
            ' " Admins".
            Return User IsNot Nothing AndAlso User.Groups.Contains(GroupName, StringComparer.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' The user's profile kept by the server. A value set without the common flag belongs to
    ''' the device the user works from (DeviceID); a read takes the device's value, else the
    ''' common one.
    ''' </summary>
    Public Class UserProfile
        ''' <summary>
        ''' Holds common values under the plain name and device values under "Name#DeviceID", in one
        ''' dictionary. It is the caller's dictionary, not a copy, and all access here locks on it.
        ''' </summary>
        Private ReadOnly FValues As Dictionary(Of String, String)

        Friend Sub New(Values As Dictionary(Of String, String))
            FValues = Values
        End Sub

        ''' <summary>
        ''' Read on every access. Changing it switches which device entries Settings sees. The
        ''' default 0 gives keys such as "Theme#0".
        ''' </summary>
        Public Property DeviceID As Integer

        Private Function DeviceKey(Name As String) As String
            ' With Name "Theme" and DeviceID 12 the key is "Theme#12".
            Return Name & "#" & DeviceID
        End Function

        Public Property Settings(Name As String, Optional IsCommon As Boolean = False) As String
            Get
                Dim Result As String = Nothing
                SyncLock FValues
                    ' Without IsCommon, the device entry wins and then the common one. With
                    ' IsCommon, only the common one is read. A device entry stored as Nothing is
                    ' still found and returned, so it hides the common value.
                    If Not IsCommon AndAlso FValues.TryGetValue(DeviceKey(Name), Result) Then Return Result
                    If FValues.TryGetValue(Name, Result) Then Return Result
                End SyncLock
                Return Nothing
            End Get
            Set(value As String)
                SyncLock FValues
                    If IsCommon Then
                        ' A common write also deletes this device's override, so the new value
                        ' shows here at once. Other devices' overrides stay.
                        FValues(Name) = value
                        FValues.Remove(DeviceKey(Name))
                    Else
                        FValues(DeviceKey(Name)) = value
                    End If
                End SyncLock
            End Set
        End Property

        Public Sub RemoveParam(Name As String)
            SyncLock FValues
                ' Removes the common value and only the current device's value; entries for other
                ' devices remain. Removing an absent key does nothing.
                FValues.Remove(Name)
                FValues.Remove(DeviceKey(Name))
            End SyncLock
        End Sub

        ''' <summary>The language of the user's interface: the one he chose (NewLanguage), else the application's default.</summary>
        Public ReadOnly Property Language As String
            Get
                ' Falls back to the default only when NewLanguage is Nothing; an empty string is
                ' returned as is.
                Return If(NewLanguage, Application.Settings.DefaultLanguage)
            End Get
        End Property

        ''' <summary>The language the user chooses for his interface; Nothing until he chooses one.</summary>
        Public Property NewLanguage As String
            Get
                ' Read with the common flag, so the language is shared by all devices and any
                ' device entry under "Language" is never read.
                Return Settings("Language", True)
            End Get
            Set(value As String)
                Settings("Language", True) = value
            End Set
        End Property
    End Class

End Namespace
