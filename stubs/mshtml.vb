' Stand-in for the browser's HTML renderer (its DOM), which this machine lacks: the interfaces
' and members that the library calls, and one plain document made from HTML text.
Imports System.Text.RegularExpressions

Namespace mshtml

    Public Interface IHTMLElement
        ReadOnly Property document As Object
    End Interface

    Public Interface IHTMLDocument2
        ReadOnly Property styleSheets As IHTMLStyleSheetsCollection
    End Interface

    Public Interface IHTMLStyleSheetsCollection
        ReadOnly Property length As Integer
        Function item(ByVal pvarIndex As Object) As Object
    End Interface

    Public Interface IHTMLStyleSheet
        ReadOnly Property href As String
    End Interface

    ''' <summary>
    ''' A document whose style sheets are its link elements with rel="stylesheet" and its style
    ''' elements, in order; a style element's sheet has an empty href. Its body is an element
    ''' whose document is this one.
    ''' </summary>
    Public Class HTMLDocument
        Implements IHTMLDocument2, IHTMLStyleSheetsCollection, IHTMLElement

        Private ReadOnly mSheets As New List(Of IHTMLStyleSheet)

        Public Sub New(ByVal iHTML As String)
            For Each lMatch As Match In Regex.Matches(iHTML, "<(link|style)\b[^>]*>", RegexOptions.IgnoreCase)
                Dim lsTag As String = lMatch.Value
                If lMatch.Groups(1).Value.ToLower = "style" Then
                    mSheets.Add(New StyleSheet(""))
                ElseIf Regex.IsMatch(lsTag, "\brel\s*=\s*[""']?stylesheet\b", RegexOptions.IgnoreCase) Then
                    mSheets.Add(New StyleSheet(Regex.Match(lsTag, "\bhref\s*=\s*(?:""(?<v>[^""]*)|'(?<v>[^']*)|(?<v>[^\s>]*))", RegexOptions.IgnoreCase).Groups("v").Value))
                End If
            Next
        End Sub

        Public ReadOnly Property body As IHTMLElement
            Get
                Return Me
            End Get
        End Property

        Private ReadOnly Property document As Object Implements IHTMLElement.document
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property styleSheets As IHTMLStyleSheetsCollection Implements IHTMLDocument2.styleSheets
            Get
                Return Me
            End Get
        End Property

        Private ReadOnly Property length As Integer Implements IHTMLStyleSheetsCollection.length
            Get
                Return mSheets.Count
            End Get
        End Property

        Private Function item(ByVal pvarIndex As Object) As Object Implements IHTMLStyleSheetsCollection.item
            Return mSheets(pvarIndex)
        End Function

        Private Class StyleSheet
            Implements IHTMLStyleSheet
            Private ReadOnly mHref As String
            Public Sub New(ByVal iHref As String)
                mHref = iHref
            End Sub
            Public ReadOnly Property href As String Implements IHTMLStyleSheet.href
                Get
                    Return mHref
                End Get
            End Property
        End Class
    End Class

End Namespace
