' Gives ASP.NET web service methods, which ScriptService also exposes to script callers, protected
' access to the signed-in user's session context, its factories and localized strings through
' WebSession. PrepareService is the per-call entry point. It first checks the session's operation
' token against the client address, the operation code and its parameters. It then sets the thread
' culture. Every factory accessor reads through UserContext, so each one fails the same way when
' the session has no context.
Imports System.Globalization
Imports System.Threading
Imports TelreLor.WebAccess.API.Exceptions

<System.Web.Services.WebService(Namespace:="http://webaccess.example/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=System.Web.Services.WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Web.Script.Services.ScriptService()> _
Public Class WebAccessService
  Inherits System.Web.Services.WebService

#Region " Свойства для использования в сервисах. "

  ''' <summary>
  ''' Получить контекст работы пользователя.
  ''' </summary>
  Protected ReadOnly Property UserContext(Optional throwException As Boolean = True) As API.Context
    Get
      Dim context = WebSession.Context

      ' With throwException set to False, a missing context comes back as Nothing instead of an
      ' exception, which lets callers probe for a session.
      If context Is Nothing AndAlso throwException Then
        Throw New ContextNotFoundException()
      Else
        Return context
      End If
    End Get
  End Property

  Protected ReadOnly Property UserProfile() As UserProfile
    Get
      Dim context = WebSession.Context
      ' The context is only checked for existence here, and the profile itself is read from
      ' WebSession. A request without a context fails with the same exception as the factory
      ' accessors.
      If context Is Nothing Then
        Throw New ContextNotFoundException()
      End If

      Return WebSession.Profile
    End Get
  End Property

  ''' <summary>
  ''' Предоставляет доступ к документам сеанса.
  ''' </summary>
  Protected ReadOnly Property EDocuments() As API.EDocumentFactory
    Get
      ' UserContext is called with its default True, so this accessor and the others below throw
      ' ContextNotFoundException rather than returning Nothing.
      Return UserContext.EDocuments
    End Get
  End Property

  ''' <summary>
  ''' Предоставляет доступ к заданиям сеанса.
  ''' </summary>
  Protected ReadOnly Property Jobs() As API.JobFactory
    Get
      Return UserContext.Jobs
    End Get
  End Property

  Protected ReadOnly Property Tasks() As API.TaskFactory
    Get
      Return UserContext.Tasks
    End Get
  End Property

  Protected ReadOnly Property Reference(ByVal Name As String) As API.Reference
    Get
      ' Looks up a reference by name through the session context's reference collection.
      Return UserContext.References.Reference(Name)
    End Get
  End Property

  ''' <summary>
  ''' Предоставляет доступ к папкам сеанса.
  ''' </summary>
  Protected ReadOnly Property Folders() As API.FolderFactory
    Get
      Return UserContext.Folders
    End Get
  End Property

  ''' <summary>
  ''' Предоставляет доступ к пользователям и предприятию.
  ''' </summary>
  Protected ReadOnly Property Users() As API.UserFactory
    Get
      Return UserContext.Users
    End Get
  End Property

  ''' <summary>
  ''' Предоставляет доступ к поиску в web-сеансе.
  ''' </summary>
  Protected ReadOnly Property Searches() As API.SearchFactory
    Get
      Return UserContext.Searches
    End Get
  End Property

  Protected ReadOnly Property Scripts() As API.ScriptFactory
    Get
      Return UserContext.Scripts
    End Get
  End Property

  Protected ReadOnly Property Wizards() As API.WizardFactory
    Get
      Return UserContext.Wizards
    End Get
  End Property

  ''' <summary>
  ''' Получает строку локализации W-сервера.
  ''' </summary>
  ''' <param name="StringCode">Код строки.</param>
  ''' <returns>Строка локализации.</returns>
  Protected Function L(ByVal StringCode As String, ByVal ParamArray Params As Object()) As String
    ' Passes the code and format arguments to the session's localization.
    Return WebSession.L(StringCode, Params)
  End Function

  Protected Sub PrepareService(ByVal ServiceOperation As UserOperationToken.OperationCode, ByVal ParamArray OperationParams As Object())
    ' Undefined skips token validation entirely, but language setup still runs.
    If ServiceOperation <> UserOperationToken.OperationCode.Undefined Then
      Dim FileOperationToken As UserOperationToken = SessionHelper.OperationToken
      ' A session with no operation token is not checked at all. Only an existing token can reject
      ' the call.
      If FileOperationToken IsNot Nothing Then
        ' Parameters are compared as their ToString forms, together with the client host address
        ' and the operation code.
        If Not FileOperationToken.IsOperationValid(System.Web.HttpContext.Current.Request.UserHostAddress, ServiceOperation, OperationParams.Select(Function(P) P.ToString()).ToArray()) Then
          Throw New InvalidTokenException()
        End If
      End If
    End If

    SetupLanguage()
  End Sub

  Protected Sub SetupLanguage()
    ' False is passed so that an anonymous request falls through to browser-based language choice
    ' instead of throwing.
    If Me.UserContext(False) Is Nothing Then
      ' Stays en-US when the application language is English, or when no browser or default
      ' language passes CheckLanguage.
      Dim language = CultureInfo.CreateSpecificCulture("en-US")

      If API.Application.Language <> API.ApplicationLanguage.English Then
        If System.Web.HttpContext.Current IsNot Nothing AndAlso System.Web.HttpContext.Current.Request.UserLanguages IsNot Nothing AndAlso System.Web.HttpContext.Current.Request.UserLanguages.Length > 0 Then
          For i = 0 To System.Web.HttpContext.Current.Request.UserLanguages.Length - 1
            ' Drops the quality suffix, so "ru-RU;q=0.8" becomes "ru-RU". Header order decides,
            ' and the first supported entry wins.
            Dim userLanguage = System.Web.HttpContext.Current.Request.UserLanguages(i).Split(";"c)(0)

            If API.Application.CheckLanguage(userLanguage) Then
              language = CultureInfo.CreateSpecificCulture(userLanguage)
              Exit For
            End If
          Next
        ElseIf API.Application.CheckLanguage(API.Application.Settings.DefaultLanguage) Then
          language = CultureInfo.CreateSpecificCulture(API.Application.Settings.DefaultLanguage)
        End If
      End If

      ' Both cultures are set, so formatting and resource lookup agree.
      Thread.CurrentThread.CurrentCulture = language
      Thread.CurrentThread.CurrentUICulture = language
    Else
      ' With a session context, language choice is left to the session.
      WebSession.SetupLanguage()
    End If
  End Sub

#End Region

End Class
