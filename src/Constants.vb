Public Class Constants

  Public Const AGENT_INSTALLAPP_PATH = "~\Common\WebAccessAgent.exe"
  Public Const AGENT_RESOURCE_ID As String = "{b36274e5-cfbd-45d7-ae92-f16fab2be3b4}"

  Public Const COOKIE_WEB_ACCESS_USER_UID As String = "WAUID"
  Public Const COOKIE_WEB_ACCESS_USER_OPTOKEN As String = "WAOPTOKEN"

  Public Const WSS_MAX_DEVIATION_TIME As Integer = 10

  Public Const MAX_RUNS_SAVE As Integer = 10
  Public Const IMAGE_CASH_TIME As Integer = 2
  Public Const SESSION_KEEP_ALIVE_TIME As Integer = 10
  Public Const MAX_OBJECT_ROWS_COUNT As Integer = 23
  Public Const PDA_MAX_OBJECT_ROWS_COUNT As Integer = 20
  Public Const RESOURCE_NAME As String = "Resource"
  Public Const CURRENT_YEAR As String = "2015"
  Public Const REFERENCE_REQUISITE_SEARCH_LIMIT As Integer = 10
  Public Const EDOC_LIFE_STAGE_IN_DESING_ALIAS As String = "InDesign"
  Public Const EDOC_LIFE_STAGE_ACTIVE_ALIAS As String = "Active"
  Public Const EDOC_LIFE_STAGE_OBSOLETE_ALIAS As String = "Obsolete"
  Public Const ASYNC_LAST_EX As String = "AsyncLastEx"
  Public Const PREFIX_SUBS As String = "SUBS_"
  Public Const PREFIX_RIGHTS As String = "rights"
  Public Const QUERY_NAME_FOLDER_PATH As String = "fpath"
  Public Const MAX_LAST_OBJECTS As Integer = 20
  Public Const COVER_CACHE_LIMIT As Integer = 30

  Public Const SCRIPT_EDOC_SIGN_INFO As String = "EDocSignInfo"

  Public Const SCRIPT_USERS_TABLE_VIEW As String = "UsersTableView"
  Public Const SCRIPT_TOOLBAR_VIEW As String = "ToolbarView"
  Public Const SCRIPT_DOC_RIGHTS_ADD_USER As String = "DocUserRights"

  Public Const FIELD_HIDDEN_USER_RIGHT As String = "__SELECTED_USERS"
  Public Const FIELD_HIDDEN_USER_CURRENT_RIGHTS As String = "__CURRENT_USERS_RIGHTS"
  Public Const FIELD_HIDDEN_DOC_VER_SELECTED As String = "__DOC_VER_SELECTED"
  Public Const FIELD_HIDDEN_DOC_ID As String = "__DOC_ID"
  Public Const FIELD_HIDDEN_LIST_SIGNED_VER As String = "__SIGNED_VER"
  Public Const FIELD_HIDDEN_DONT_IMP_SIGNED_VER As String = "__SIGN_DONT_IMP"
  Public Const FIELD_HIDDEN_ACTION_TITLE As String = "__ACTION_TITLE"
  Public Const FIELD_HIDDEN_LOCS_STRING As String = "__LOC_STRINGS"
  Public Const FIELD_HIDDEN_JOB_APPROVE_WF_CH As String = "__JOB_APPROVE_WF"

  Public Const COUNT_ERR_LOGINS As Integer = 5
  Public Const COUNT_ERR_PASSWORD As Integer = 20

  ' Строка для замены пробелов в названии реквизита
  Public Const REQ_SPACE_REPLACEMENT As String = "ZPQM8724"

  Public Const REFERENCE_SEARCH_NAME As String = "WEBACCESS_REFERENCE_SEARCH"
  Public Const EDOCUMENT_SEARCH_NAME As String = "WEBACCESS_EDOCUMENT_SEARCH"
  Public Const TASK_SEARCH_NAME As String = "WEBACCESS_TASK_SEARCH"
  Public Const JOB_SEARCH_NAME As String = "WEBACCESS_JOB_SEARCH"


  Public Const JSFILE_DATETIME_PICKER_LOCALIZATION As String = "/js/calendar-{0}.js"
  Public Const JSFILE_PDA_DATETIME_PICKER_LOCALIZATION As String = "/js/localization/cal-{0}.js"

  Public Const LOG_FILE_NAME As String = "WebAccess"

  Public Const FILE_LOGIN_STYLE As String = "/css/StylesLogin.css"

  Public Const CLIENT_SCRIPT_ID_KEEP_ALIVE As String = "CLIENT_SCRIPT_ID_EDOCUMENT_KEEP_ALIVE"
  Public Const CLIENT_SCRIPT_ID_PAGE_HAS_REQUSITE_DATE As String = "CLIENT_SCRIPT_ID_PAGE_HAS_REQUSITE_DATE"
  Public Const CLIENT_SCRIPT_ID_PAGE_HAS_REQUSITE_DOUBLE As String = "CLIENT_SCRIPT_ID_PAGE_HAS_REQUSITE_DOUBLE"
  Public Const CLIENT_SCRIPT_ID_PAGE_HAS_REQUSITE_INTEGER As String = "CLIENT_SCRIPT_ID_PAGE_HAS_REQUSITE_INTEGER"
  Public Const CLIENT_SCRIPT_ID_PAGE_HAS_PICK_REQUSITE As String = "CLIENT_SCRIPT_ID_PAGE_HAS_PICK_REQUSITE"
  Public Const CLIENT_SCRIPT_ID_SESSION_KEEP_ALIVE As String = "CLIENT_SCRIPT_ID_SESSION_KEEP_ALIVE"
  Public Const CLIENT_SCRIPT_IMPORT_DOC As String = "CLIENT_SCRIPT_IMPORT_DOC"
  Public Const CLIETN_SCRIPT_DOC_VER_LIST As String = "CLIETN_SCRIPT_DOC_VER_LIST"
  Public Const CLIENT_SCRIPT_JOB As String = "CLIENT_SCRIPT_JOB"

  Public Const CACHE_NAME_CARD_TYPE_SETTINGS As String = "CACHE_NAME_CARD_TYPE_SETTINGS"
  Public Const CACHE_NAME_USER_TREE As String = "CACHE_NAME_USER_TREE"

  Public Const SESSION_NAME_CONTEXT As String = "WEBACCESS_CONTEXT"

  Public Const REF_REQ_STATE_APPROVED As String = "+"
  Public Const REF_REQ_STATE_NON_APPROVED As String = "?"
  Public Const REFERENCE_REQUISITE_STORAGE_TYPE_VALUE_SQL As String = "S"
  Public Const REF_CODES_USERS_AND_GROUPS As String = "Users_Groups"

  Public Const REF_REQ_FOLDER_PLACEMENT As String = "FolderPlacement"
  Public Const REF_REQ_FOLDER_PLACEMENT_INBOX As String = "I"

  Public Const LOGON_MESSAGE_NEVER As String = "Never"
  Public Const LOGON_MESSAGE_ON_EVERY_LOGON As String = "On every logon"
  Public Const LOGON_MESSAGE_DAILY As String = "Daily"
  Public Const LOGON_MESSAGE_ON_FIRST_LOGON As String = "On first logon"

  Public Shared ReadOnly CRYPTO_IVECTOR() As Byte = New Byte() {0, 0, 0, 0, 0, 0, 0, 0}
  Public Const CRYPTO_KEY As String = "00000000-0000-0000-0000-000000000000"

  Public Const WEB_ACCESS_CODE_LICENSE As String = "WEB_ACCESS"
  Public Const WSS_CODE_LICENSE As String = "SHAREPOINT"

  Public Const FOLDER_SHOW_UNREAD_COUNT_VALUE_NO As String = "N"

  Public Const FOLDERS_COVER_ALLOWED_KEY_NAME As String = "WebFoldersAllowed"
  Public Const FOLDERS_COVER_ALLOWED_VALUE_YES As String = "Y"

  ''' <summary>Константа: Название псевдоссылки, соответствующее последним объектам при маршрутизации
  ''' </summary>
  Public Const ROUTE_LAST_OBJECTS_PSEUDO_REFERENCE_NAME As String = "ROUTELASTOBJS"

  ''' <summary>Константа: Название cookie с информацией об инициализации сессии в Агенте
  ''' </summary>
  Public Const COOKIE_IS_AGENT_SESSION_INITIALIZED As String = "IsAgentSessionInitialized"

  ''' <summary>Константа: Название cookie с информацией об доступности Агента на локальном ПК пользователя (запущен или не запущен)
  ''' </summary>
  Public Const COOKIE_IS_AGENT_AVAILABLE As String = "IsAgentAvailable"

  ''' <summary>Константа: Название cookie с информацией об установке Агента на локальном ПК пользователя (если проверка наличия Агента производилась ранее)
  ''' </summary>
  Public Const COOKIE_IS_AGENT_INSTALLED As String = "IsAgentIstalled"

  ''' <summary>Константа: Значение cookie COOKIE_IS_AGENT_SESSION_INITIALIZED/COOKIE_IS_AGENT_AVAILABLE, если Агент был инициализирован и был обнаружен на локальном ПК пользователя
  ''' </summary>
  Public Const AGENT_COOKIE_TRUE_VALUE As String = "1"

  ''' <summary>Константа: Значение cookie COOKIE_IS_AGENT_INSTALLED или false значение для COOKIE_IS_AGENT_SESSION_INITIALIZED/COOKIE_IS_AGENT_AVAILABLE
  ''' </summary>
  Public Const AGENT_COOKIE_FALSE_VALUE As String = "0"


  ''' <summary>Константа: Название системного справочника "Управляемые папки"
  ''' </summary>
  Public Const REF_MANAGED_FOLDER_NAME As String = "ManagedFolders"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_ANY_OBJECT_FOLDER As String = "ShowFoldersInContentAreaOfAnyObjectFolders"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого системной папки "Документы"
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_DOCUMENTS_FOLDER As String = "ShowFoldersInContentAreaOfDocumentFolders"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого системной папки "Задания"
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_JOBS_FOLDER As String = "ShowFoldersInContentAreaOfJobFolders"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого системной папки "Поручения"
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_TASKS_FOLDER As String = "ShowFoldersInContentAreaOfTaskFolders"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого системных папок объект/документ: "Задания", "Документы" и др.
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_COMPONENT_TOKEN_FOLDER As String = "ShowFoldersInContentAreaOfComponentFolders"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого системных папок объект/документ: "Задания", "Документы" и др., применяется ко всем объектам
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_ANY_OBJECT_FOLDER_FOR_ALL As String = "ShowFoldersInContentAreaOfAnyObjectFoldersForAll"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого системной папки "Документы", применяется ко всем объектам
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_DOCUMENTS_FOLDER_FOR_ALL As String = "ShowFoldersInContentAreaOfDocumentFoldersForAll"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого системной папки "Задания", применяется ко всем объектам
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_JOBS_FOLDER_FOR_ALL As String = "ShowFoldersInContentAreaOfJobFoldersForAll"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого системной папки "Поручения", применяется ко всем объектам
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_TASKS_FOLDER_FOR_ALL As String = "ShowFoldersInContentAreaOfTaskFoldersForAll"

  ''' <summary>Константа: Мнемокод настройки, определяющий показывать ли дочерние элементы папки в области содержимого системных папках объект/документ: "Задания", "Документы" и др., применяется ко всем объектам
  ''' </summary>
  Public Const SHOW_FOLDERS_IN_COMPONENT_TOKEN_FOLDER_FOR_ALL As String = "ShowFoldersInContentAreaOfComponentFoldersForAll"

End Class
