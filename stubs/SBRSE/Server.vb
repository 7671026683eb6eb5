' Stand-in for the system's server (its database and services), which can't be had: a plain
' in-memory store of what the server holds, loaded from a seed data file (ServerData.json beside
' this file; the site's Web.config names it in the ServerDataFile setting) and kept in memory
' while the process runs. Objects are documents (EDOC), folders (FOL), jobs (JOB), tasks (TASK)
' and component tokens (COMP); reference records (REF) live in their references. Its licence
' part always refuses: no licence is ever available.
Imports Newtonsoft.Json

Namespace SBRSE.Server

    Public Class ServerStore
        Public System As New SystemData
        Public Configuration As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The server's localized strings, by key.</summary>
        Public Strings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The requisite descriptions of the object kinds (EDOC, FOL, JOB, TASK).</summary>
        Public Descriptions As New Dictionary(Of String, List(Of RequisiteData))
        ''' <summary>The requisites that the dialogs ask for, by dialog name.</summary>
        Public Dialogs As New Dictionary(Of String, List(Of RequisiteData))(StringComparer.OrdinalIgnoreCase)
        Public References As New List(Of ReferenceData)
        Public Objects As New List(Of ObjectData)
        ''' <summary>Per-user profile values, keyed by the user's ID.</summary>
        Public Profiles As New Dictionary(Of String, Dictionary(Of String, String))

        Private FLastID As Integer

        Public Shared Function Load(FileName As String) As ServerStore
            Dim Store = JsonConvert.DeserializeObject(Of ServerStore)(IO.File.ReadAllText(FileName),
                New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Local})
            Store.FLastID = Store.Objects.Select(Function(O) O.ID).Concat(
                Store.References.SelectMany(Function(R) R.Records.Select(Function(O) O.ID).Concat({R.ID}))).DefaultIfEmpty(0).Max()
            For Each Ref In Store.References
                For Each Rec In Ref.Records
                    Rec.Type = "REF"
                    Rec.Reference = Ref.Name
                Next
            Next
            Return Store
        End Function

        Public Function NewID() As Integer
            Return Threading.Interlocked.Increment(FLastID)
        End Function

        Public Function FindObject(ID As Integer) As ObjectData
            SyncLock Me
                Return Objects.FirstOrDefault(Function(O) O.ID = ID)
            End SyncLock
        End Function

        Public Function FindReference(Name As String) As ReferenceData
            Return References.FirstOrDefault(Function(R) String.Equals(R.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function FindReference(ID As Integer) As ReferenceData
            Return References.FirstOrDefault(Function(R) R.ID = ID)
        End Function

        ''' <summary>The object, or the reference record, with this ID.</summary>
        Public Function FindAny(ID As Integer) As ObjectData
            Return If(FindObject(ID), References.SelectMany(Function(R) R.Records).FirstOrDefault(Function(O) O.ID = ID))
        End Function

        ''' <summary>The objects whose Children list holds a link to the object.</summary>
        Public Function Parents(ID As Integer) As IEnumerable(Of ObjectData)
            SyncLock Me
                Return Objects.Where(Function(O) O.Children.Any(Function(L) L.ID = ID)).ToList()
            End SyncLock
        End Function

        Public Function Profile(UserID As Integer) As Dictionary(Of String, String)
            SyncLock Profiles
                Dim Result As Dictionary(Of String, String) = Nothing
                If Not Profiles.TryGetValue(CStr(UserID), Result) Then
                    Result = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    Profiles(CStr(UserID)) = Result
                End If
                Return Result
            End SyncLock
        End Function
    End Class

    Public Class SystemData
        ''' <summary>en or ru.</summary>
        Public Language As String = "en"
        Public Code As String = ""
        Public OrgName As String = ""
    End Class

    ''' <summary>The licence service of the server: no licence is ever available.</summary>
    Public Class LicenseService
        Public Shared Function AvailableLicensesCount(LicenseCode As String) As Integer
            Return 0
        End Function
    End Class

    Public Class ReferenceData
        Public ID As Integer
        Public Name As String
        Public Caption As String
        Public CaptionEd As String
        Public IsShared As Boolean
        ''' <summary>The logins of the users who may not view it; "*" for everybody.</summary>
        Public Restricted As New List(Of String)
        Public ReadOnlyFor As New List(Of String)
        Public Requisites As New List(Of RequisiteData)
        Public Views As New List(Of ViewData)
        Public Records As New List(Of ObjectData)
    End Class

    Public Class RequisiteData
        Public Name As String
        Public Caption As String
        ''' <summary>String, Integer, Float, Date, Reference, ExtendedString, Image, Text.</summary>
        Public Type As String = "String"
        Public ReferenceName As String = ""
        Public Count As Integer
        ''' <summary>Header, Main or a table.</summary>
        Public Section As String = "Header"
        ''' <summary>Hidden, ReadOnly or Full.</summary>
        Public Rights As String = "Full"
        Public Tooltip As Boolean
    End Class

    Public Class ViewData
        Public Name As String
        Public StyleRules As New List(Of StyleRuleData)
    End Class

    Public Class StyleRuleData
        Public Requisite As String
        Public Value As String
        Public Color As String
        Public BackColor As String
        Public Bold As Boolean
    End Class

    Public Class ObjectData
        Public ID As Integer
        ''' <summary>EDOC, FOL, JOB, TASK, COMP or REF.</summary>
        Public Type As String
        ''' <summary>The reference of a record.</summary>
        Public Reference As String
        Public Requisites As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Rights codes by user login; "*" for everybody else.</summary>
        Public Rights As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Children As New List(Of LinkData)
        Public Attachments As New List(Of LinkData)
        Public Bound As New List(Of LinkData)
        Public Versions As New List(Of VersionData)
        Public History As New List(Of HistoryData)
        Public Observers As New List(Of Integer)
        Public RouteSteps As New List(Of Integer)
        Public GlobalLock As LockData
        Public DatabaseLock As LockData
        Public WorkTree As String

        Public Function Value(Name As String) As Object
            Dim Result As Object = Nothing
            Requisites.TryGetValue(Name, Result)
            Return Result
        End Function
    End Class

    Public Class LinkData
        Public ID As Integer
        Public Type As String
        Public Reference As String = ""
    End Class

    Public Class VersionData
        ''' <summary>The version's own ID, unique among all versions.</summary>
        Public ID As Integer
        Public Number As Integer
        Public Note As String = ""
        ''' <summary>1 draft, 2 actual, 3 obsolete.</summary>
        Public LifeStage As Integer = 1
        Public Author As Integer
        Public Editor As Integer
        Public Hidden As Boolean
        Public Signed As Boolean
        Public SignType As Integer
        Public Modified As Date
        ''' <summary>The version's file, base64.</summary>
        Public Content As String = ""
        Public GlobalLock As LockData
        Public DatabaseLock As LockData
    End Class

    Public Class HistoryData
        Public [Date] As Date
        Public Action As String
        Public User As Integer
        Public Version As Integer
        Public Detail As String = ""
        Public Host As String = ""
    End Class

    Public Class LockData
        Public User As String
        Public Time As Date
        ''' <summary>The session (context) that holds the lock.</summary>
        Public Owner As String = ""
    End Class

End Namespace
