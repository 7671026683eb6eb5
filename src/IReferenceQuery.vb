Imports TelreLor.WebAccess.API

''' <summary>
''' Интерфейс построителя запросов справочников.
''' </summary>
''' <remarks>Позволяет строить запросы, комбинируя различные методы запросов, которые являются фильтрами, модификаторами, и.т.п, 
''' данные методы являются аналогами аргументов для схожего метода <see cref="IReferenceService.GetReferenceRecords"/>.
''' Результирующая выборка записей складывается при помощи метода <see cref="Result"/>, который по умолчанию пустой.</remarks>
Public Interface IReferenceQuery

  ''' <summary>
  ''' Получение результирующей выборки.
  ''' </summary>
  ReadOnly Property Result() As IEnumerable(Of ReferenceRecord)

  ''' <summary>
  ''' Обновление данных запроса, количеством получаемых записей.
  ''' </summary>
  ''' <param name="TakeCount">Кол-во записей.</param>
  Function Take(ByVal TakeCount As Integer) As IReferenceQuery

  ''' <summary>
  ''' Обновление данных запроса, с ограничением получаемых записей.
  ''' </summary>
  ''' <param name="SkipCount">Кол-во записей.</param>
  Function Skip(ByVal SkipCount As Integer) As IReferenceQuery

  ''' <summary>
  ''' Обновление данных запроса, с условием поиска вхождения строки.
  ''' </summary>
  ''' <param name="Requisites">Реквизиты.</param>
  ''' <param name="Value">Значение.</param>
  Function Filter(ByVal Requisites As IEnumerable(Of String), ByVal Value As String) As IReferenceQuery

  ''' <summary>
  ''' Обновление данных запроса, с сортировкой по реквизиту.
  ''' </summary>
  ''' <param name="Requisite">Реквизит.</param>
  ''' <param name="Direction"><see cref="SortDirection">направление</see> сортировки.</param>
  Function OrderBy(ByVal Requisite As String, Optional ByVal Direction As SortDirection = SortDirection.Ascending) As IReferenceQuery

  ''' <summary>
  ''' Обновление данных запроса, с условием выборки записей.
  ''' </summary>
  ''' <param name="Expression">Выражение.</param>
  Function Where(ByVal Expression As String) As IReferenceQuery

  ''' <summary>
  ''' Обновление данных запроса, с указанием выбираемых реквизитов.
  ''' </summary>
  ''' <param name="Requisites">Реквизиты.</param>
  Function [Select](ByVal Requisites As IEnumerable(Of String)) As IReferenceQuery

  ''' <summary>
  ''' Обновление данных запроса, с установкой опций, влияющих на выборку.
  ''' </summary>
  ''' <param name="Options">Опции.</param>
  Function SetOptions(ByVal Options As ReferenceQueryOption) As IReferenceQuery

  ''' <summary>
  ''' Выполнение запросов по выборке записей, с фильтрами, при помощи методов данного интерфейса.
  ''' </summary>
  ''' <remarks>Используется для объединения ранее полученных данных по выборке с новыми данными.</remarks>
  Function Execute() As Integer

End Interface

''' <summary>
''' Maps each object type to the page that shows it; the string argument of each attribute is the
''' page name.
''' </summary>
Public Enum SiteCompType

  <SiteCompTypeAttribute("reference.asp", False)>
  ctReference = 1

  <SiteCompTypeAttribute("script.asp", True)>
  ctScript = 2

  <SiteCompTypeAttribute("report.asp", False)>
  ctReport = 4

  <SiteCompTypeAttribute("folder.asp", False)>
  ctFolder = 7

  <SiteCompTypeAttribute("doc.asp", False)>
  ctEDocument = 8

  <SiteCompTypeAttribute("task.asp", False)>
  ctTask = 9

  <SiteCompTypeAttribute("job.asp", False)>
  ctJob = 10

  <SiteCompTypeAttribute("notice.asp", False)>
  ctNotice = 11

  <SiteCompTypeAttribute("controljob.asp", False)>
  ctControlJob = 12

  ''' <summary>
  ''' ctAccDoc, ctAccAnalysis, ctAccConduct and ctCurrency reuse the values 8, 10, 11 and 12 of
  ''' ctEDocument, ctJob, ctNotice and ctControlJob, so a value alone cannot tell a pair apart,
  ''' and name or attribute lookup by value finds only one member of each pair.
  ''' </summary>
  <SiteCompTypeAttribute("accdoc.asp", True)>
  ctAccDoc = 8

  <SiteCompTypeAttribute("accanalysis.asp", True)>
  ctAccAnalysis = 10

  <SiteCompTypeAttribute("accconduct.asp", True)>
  ctAccConduct = 11

  <SiteCompTypeAttribute("currency.asp", True)>
  ctCurrency = 12

  ''' <summary>
  ''' ctUnknown has an empty page name.
  ''' </summary>
  <SiteCompTypeAttribute("", False)>
  ctUnknown = 13

End Enum

''' <summary>
''' Each option is its own bit (1, 2, 4), so options combine with Or; a new option takes 2 ^ 3.
''' </summary>
<Flags>
Public Enum ReferenceQueryOption

  None = 0
  UseAdditionalRequisites = 2 ^ 0
  OnlyActiveRecords = 2 ^ 1
  ShowAllStandartRoute = 2 ^ 2

End Enum

''' <summary>
''' Members number 0 to 3 in order; an unset ModelType holds Full.
''' </summary>
Public Enum ModelType
  Full
  Card
  Content
  Link
End Enum
