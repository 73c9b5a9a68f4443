Namespace Global.Atlas.SyntaxHighlighting

    ''' <summary>
    ''' Writes pieces of source code as HTML: encoded, and wrapped in a
    ''' coloured span when the highlighter gives them a kind.
    ''' </summary>
    Public Class HtmlParser
        Private Shared ReadOnly Colors As New Dictionary(Of String, String) From {
            {"keyword", "blue"}, {"comment", "green"}, {"string", "maroon"}}

        Public Sub Write(ByVal output As StringBuilder, ByVal text As String, ByVal kind As String)
            text = HttpUtility.HtmlEncode(text)
            If kind Is Nothing Then
                output.Append(text)
            Else
                output.AppendFormat("<span style='color:{0}'>{1}</span>", Colors(kind), text)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Splits Visual Basic source into keywords, comments, string literals
    ''' and plain text, and has the parser write each piece.
    ''' </summary>
    Public Class VBHighlighter
        Private Shared ReadOnly Tokens As New Regex(
            "(?<comment>('|\bREM\b).*)|(?<string>""([^""]|"""")*""?)|(?<keyword>\b(AddHandler|AddressOf|And|AndAlso|As|Boolean|ByRef|Byte|ByVal|Call|Case|Catch|CBool|CInt|Class|Const|CStr|CType|Date|Dim|DirectCast|Do|Double|Each|Else|ElseIf|End|Enum|Event|Exit|False|Finally|For|Friend|Function|Get|Global|GoTo|Handles|If|Implements|Imports|In|Inherits|Integer|Interface|Is|IsNot|Long|Loop|Me|Module|MustInherit|MustOverride|MyBase|Namespace|New|Next|Not|Nothing|NotInheritable|Object|Of|On|Option|Optional|Or|OrElse|Overloads|Overridable|Overrides|Partial|Private|Property|Protected|Public|RaiseEvent|ReadOnly|ReDim|RemoveHandler|Resume|Return|Select|Set|Shadows|Shared|Short|Single|Static|Step|String|Structure|Sub|SyncLock|Then|Throw|To|True|Try|TryCast|Until|Using|When|While|With|WithEvents|WriteOnly|Xor)\b)",
            RegexOptions.IgnoreCase Or RegexOptions.Multiline)

        Private _parser As HtmlParser

        Public Sub New(ByVal parser As HtmlParser)
            _parser = parser
        End Sub

        ''' <summary>
        ''' Returns the source as HTML for a pre block, every character kept.
        ''' </summary>
        Public Function Parse(ByVal source As String) As String
            Dim sb As New StringBuilder()
            Dim last As Integer = 0
            For Each m As Match In Tokens.Matches(source)
                _parser.Write(sb, source.Substring(last, m.Index - last), Nothing)
                For Each kind As String In New String() {"comment", "string", "keyword"}
                    If m.Groups(kind).Success Then _parser.Write(sb, m.Value, kind)
                Next
                last = m.Index + m.Length
            Next
            _parser.Write(sb, source.Substring(last), Nothing)
            Return sb.ToString()
        End Function
    End Class
End Namespace
