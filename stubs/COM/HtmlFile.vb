' Stand-in for the htmlfile document: elements with attributes and text, and a window whose
' execScript runs the script with Jint, "document" being this document.
Imports System.Runtime.InteropServices

''' <summary>
''' Unlike the real htmlfile, getElementById here looks only among elements appended straight to the
''' document.
''' </summary>
<ProgId("htmlfile")>
Public Class HtmlFile
    Private ReadOnly children As New List(Of HtmlElement)

    Public Function createElement(tagName As String) As HtmlElement
        ' The tag name is ignored, unlike the real htmlfile, which makes an element of that tag.
        Return New HtmlElement()
    End Function

    Public Function appendChild(element As HtmlElement) As HtmlElement
        children.Add(element)
        Return element
    End Function

    Public Function getElementById(id As String) As HtmlElement
        Return children.Find(Function(element) element.getAttribute("id") = id)
    End Function

    Public ReadOnly Property parentWindow As HtmlWindow
        Get
            Return New HtmlWindow(Me)
        End Get
    End Property
End Class

Public Class HtmlElement
    Private ReadOnly attributes As New Dictionary(Of String, String)

    Public Property innerText As String

    Public Sub setAttribute(name As String, value As String)
        attributes(name) = value
    End Sub

    Friend Function getAttribute(name As String) As String
        Dim value As String = Nothing
        attributes.TryGetValue(name, value)
        Return value
    End Function
End Class

Public Class HtmlWindow
    Private ReadOnly document As HtmlFile

    Public Sub New(document As HtmlFile)
        Me.document = document
    End Sub

    Public Sub execScript(code As String, language As String)
        Dim engine As New Jint.Engine()
        engine.SetValue("document", document)
        engine.Execute(code)
    End Sub
End Class
