' Stand-in for mshtml's IHTMLScriptElement: the script element behind HtmlElement.DomElement.
Namespace mshtml
    Public Interface IHTMLScriptElement
        Property type As String
        Property text As String
    End Interface
End Namespace
