' Stands in for the members of AjaxMin (Microsoft.Ajax.Utilities) that Bundle/BaseBundle.vb calls, in the form
' it calls them. AjaxMin is not served here: the minifying and the source map are handed to the served NUglify
' package (Uglify.Js, Uglify.Css and its own V3SourceMap), so the result file and its .map are really written.
' What NUglify reports as an error lands in Minifier.ErrorList (its default warning level keeps warnings out).
Imports System.IO

Namespace Microsoft.Ajax.Utilities

    Public Enum EvalTreatment
        MakeImmediateSafe = NUglify.JavaScript.EvalTreatment.MakeImmediateSafe
    End Enum

    Public Enum LocalRenaming
        CrunchAll = NUglify.JavaScript.LocalRenaming.CrunchAll
    End Enum

    ''' <summary>
    ''' Script settings over NUglify's own; what is not set keeps NUglify's default.
    ''' </summary>
    Public Class CodeSettings
        Friend ReadOnly Inner As New NUglify.JavaScript.CodeSettings()
        Private FSymbolsMap As V3SourceMap

        Public Property EvalTreatment As EvalTreatment
            Get
                Return CType(Inner.EvalTreatment, EvalTreatment)
            End Get
            Set(value As EvalTreatment)
                Inner.EvalTreatment = CType(value, NUglify.JavaScript.EvalTreatment)
            End Set
        End Property

        Public Property PreserveImportantComments As Boolean
            Get
                Return Inner.PreserveImportantComments
            End Get
            Set(value As Boolean)
                Inner.PreserveImportantComments = value
            End Set
        End Property

        Public Property TermSemicolons As Boolean
            Get
                Return Inner.TermSemicolons
            End Get
            Set(value As Boolean)
                Inner.TermSemicolons = value
            End Set
        End Property

        Public Property MinifyCode As Boolean
            Get
                Return Inner.MinifyCode
            End Get
            Set(value As Boolean)
                Inner.MinifyCode = value
            End Set
        End Property

        Public Property LocalRenaming As LocalRenaming
            Get
                Return CType(Inner.LocalRenaming, LocalRenaming)
            End Get
            Set(value As LocalRenaming)
                Inner.LocalRenaming = CType(value, NUglify.JavaScript.LocalRenaming)
            End Set
        End Property

        ''' <summary>
        ''' The source map the script minifying writes into; Nothing writes none.
        ''' </summary>
        Public Property SymbolsMap As V3SourceMap
            Get
                Return FSymbolsMap
            End Get
            Set(value As V3SourceMap)
                FSymbolsMap = value
                Inner.SymbolsMap = If(value Is Nothing, Nothing, value.MinifierView)
            End Set
        End Property
    End Class

    Public Class CssSettings
        Friend ReadOnly Inner As New NUglify.Css.CssSettings()

        Public Property TermSemicolons As Boolean
            Get
                Return Inner.TermSemicolons
            End Get
            Set(value As Boolean)
                Inner.TermSemicolons = value
            End Set
        End Property

        ''' <summary>
        ''' Comma-separated error codes (such as "CSS1062") that are not reported.
        ''' </summary>
        Public Property IgnoreErrorList As String
            Get
                Return Inner.IgnoreErrorList
            End Get
            Set(value As String)
                Inner.IgnoreErrorList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A version 3 source map written to a TextWriter by NUglify's V3SourceMap.
    ''' </summary>
    Public NotInheritable Class V3SourceMap
        Implements IDisposable

        Private ReadOnly Inner As NUglify.JavaScript.V3SourceMap
        Friend ReadOnly MinifierView As NUglify.JavaScript.ISourceMap

        Public Sub New(ByVal Writer As TextWriter)
            Inner = New NUglify.JavaScript.V3SourceMap(Writer)
            MinifierView = New MapWithoutEndFile(Inner)
        End Sub

        ''' <summary>
        ''' Starts the map of one result file (its path and the map's own path).
        ''' </summary>
        Public Sub StartPackage(ByVal SourcePath As String, ByVal MapPath As String)
            Inner.StartPackage(SourcePath, MapPath)
        End Sub

        ''' <summary>
        ''' Writes the map of the package into the map's writer.
        ''' </summary>
        Public Sub EndPackage()
            Inner.EndPackage()
        End Sub

        ''' <summary>
        ''' Writes the comment that points the result file at its map.
        ''' </summary>
        Public Sub EndFile(ByVal Writer As TextWriter, ByVal NewLine As String)
            Inner.EndFile(Writer, NewLine)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub

        ''' <summary>
        ''' The map as the script minifying sees it. NUglify's Uglify.Js ends the file itself; that is left to the
        ''' caller's EndFile, so the comment pointing at the map is written once.
        ''' </summary>
        Private NotInheritable Class MapWithoutEndFile
            Implements NUglify.JavaScript.ISourceMap

            Private ReadOnly Map As NUglify.JavaScript.ISourceMap

            Public Sub New(ByVal Map As NUglify.JavaScript.ISourceMap)
                Me.Map = Map
            End Sub

            Public Sub EndFile(ByVal Writer As TextWriter, ByVal NewLine As String) Implements NUglify.JavaScript.ISourceMap.EndFile
            End Sub

            Public Sub StartPackage(ByVal SourcePath As String, ByVal MapPath As String) Implements NUglify.JavaScript.ISourceMap.StartPackage
                Map.StartPackage(SourcePath, MapPath)
            End Sub

            Public Sub EndPackage() Implements NUglify.JavaScript.ISourceMap.EndPackage
                Map.EndPackage()
            End Sub

            Public Function StartSymbol(ByVal Node As NUglify.JavaScript.Syntax.AstNode, ByVal StartLine As Integer, ByVal StartColumn As Integer) As Object _
                Implements NUglify.JavaScript.ISourceMap.StartSymbol
                Return Map.StartSymbol(Node, StartLine, StartColumn)
            End Function

            Public Sub MarkSegment(ByVal Node As NUglify.JavaScript.Syntax.AstNode, ByVal StartLine As Integer, ByVal StartColumn As Integer,
                                   ByVal Name As String, ByVal Context As NUglify.JavaScript.SourceContext) Implements NUglify.JavaScript.ISourceMap.MarkSegment
                Map.MarkSegment(Node, StartLine, StartColumn, Name, Context)
            End Sub

            Public Sub EndSymbol(ByVal Symbol As Object, ByVal EndLine As Integer, ByVal EndColumn As Integer, ByVal ParentContext As String) _
                Implements NUglify.JavaScript.ISourceMap.EndSymbol
                Map.EndSymbol(Symbol, EndLine, EndColumn, ParentContext)
            End Sub

            Public Sub EndOutputRun(ByVal LineNumber As Integer, ByVal ColumnPosition As Integer) Implements NUglify.JavaScript.ISourceMap.EndOutputRun
                Map.EndOutputRun(LineNumber, ColumnPosition)
            End Sub

            Public Sub NewLineInsertedInOutput() Implements NUglify.JavaScript.ISourceMap.NewLineInsertedInOutput
                Map.NewLineInsertedInOutput()
            End Sub

            Public ReadOnly Property Name As String Implements NUglify.JavaScript.ISourceMap.Name
                Get
                    Return Map.Name
                End Get
            End Property

            Public Property SafeHeader As Boolean Implements NUglify.JavaScript.ISourceMap.SafeHeader
                Get
                    Return Map.SafeHeader
                End Get
                Set(value As Boolean)
                    Map.SafeHeader = value
                End Set
            End Property

            Public Property SourceRoot As String Implements NUglify.JavaScript.ISourceMap.SourceRoot
                Get
                    Return Map.SourceRoot
                End Get
                Set(value As String)
                    Map.SourceRoot = value
                End Set
            End Property

            ' The map itself is disposed by its V3SourceMap.
            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class

    Public Class Minifier

        ''' <summary>
        ''' The errors of the last MinifyJavaScript or MinifyStyleSheet call; each item's ToString describes one.
        ''' </summary>
        Public ReadOnly Property ErrorList As New List(Of NUglify.UglifyError)

        ''' <summary>
        ''' The minified script; with errors, what NUglify made of it (the caller then reads ErrorList).
        ''' </summary>
        Public Function MinifyJavaScript(ByVal Source As String, ByVal Settings As CodeSettings) As String
            Return Take(NUglify.Uglify.Js(Source, If(Settings, New CodeSettings()).Inner))
        End Function

        Public Function MinifyStyleSheet(ByVal Source As String, ByVal Settings As CssSettings, ByVal ScriptSettings As CodeSettings) As String
            Return Take(NUglify.Uglify.Css(Source, If(Settings, New CssSettings()).Inner, If(ScriptSettings, New CodeSettings()).Inner))
        End Function

        Private Function Take(ByVal Result As NUglify.UglifyResult) As String
            ErrorList.Clear()
            If Result.Errors IsNot Nothing Then ErrorList.AddRange(Result.Errors)
            Return Result.Code
        End Function

    End Class

End Namespace
