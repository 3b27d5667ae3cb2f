Imports com.sap.bi.et.wad.WADStyleSheetServices.WADStyleSheetServer

Public Class StyleSheetTests
    Inherits TestBase

    ''' <summary>
    ''' Joins each row's TAGNAME and CSSCLASSNAME with a dot through late-bound indexing, so a class
    ''' without a tag shows up as "NULL.y" in the expectations below.
    ''' </summary>
    Private Shared Function ClassNames(ByVal iRows As IEnumerable) As String()
        Return iRows.Cast(Of Object).Select(Function(lr) CStr(lr("TAGNAME") & "." & lr("CSSCLASSNAME"))).ToArray
    End Function

    <Fact>
    Sub LivePageListsNonEmptyHrefs()
        ' The markup mixes an inline style element, an icon link, and unquoted and quoted
        ' stylesheet links, and both servers must return only the two stylesheet hrefs in document
        ' order.
        Dim lDocument As New mshtml.HTMLDocument("<link rel=stylesheet href='a.css'><style>td {}</style><link rel=icon href=i.ico><link rel=""stylesheet"" href=""b.css"">")
        Assert.Equal({"a.css", "b.css"}, WADMimeServer.ExtractStyleSheets(lDocument.body).Cast(Of String))
        Assert.Equal({"a.css", "b.css"}, WADStyleSheetServer.ExtractStyleSheets(lDocument.body).Cast(Of String))
    End Sub

    <Fact>
    Sub TemplateListsNonEmptyLinkHrefs()
        Dim lTemplate As New Xml.XmlDocument
        ' A link counts when rel is stylesheet or type is text/css, and the one with an empty href
        ' is dropped.
        lTemplate.LoadXml("<html xmlns='http://www.w3.org/1999/xhtml'><link rel='stylesheet' href='a.css'/><link type='text/css' href=''/><link rel='icon' href='i.ico'/><link type='text/css' href='b.css'/></html>")
        Assert.Equal({"a.css", "b.css"}, WADStyleSheetServer.ExtractStyleSheets(lTemplate).Cast(Of String))
        ' A missing template yields an empty list rather than an exception.
        Assert.Empty(WADStyleSheetServer.ExtractStyleSheets(CType(Nothing, Xml.XmlDocument)))
    End Sub

    <Fact>
    Sub LoadStyleSheetsParsesEachLocalSheetOnce()
        Dim lsFolder As String = NewFolder()
        Dim lsSheet As String = Path.Combine(lsFolder, "a.css")
        File.WriteAllText(lsSheet, "td.x { color: red }")
        ' The second link names a file that is never written, so it must add no stylesheet row.
        Dim lDocument As New mshtml.HTMLDocument("<link rel=stylesheet href=" & lsSheet & "><link rel=stylesheet href=" & Path.Combine(lsFolder, "missing.css") & ">")
        LoadStyleSheets(lDocument.body)
        ' The sheet is rewritten before loading again, so the single td.x result shows that the
        ' second load did not parse the file again.
        File.WriteAllText(lsSheet, ".y {}")
        LoadStyleSheets(lDocument.body)
        Assert.Equal({lsSheet}, msDTSStyles.STYLESHEET.Select.Select(Function(lr) lr("STYLESHEET")))
        Assert.Equal({"td.x"}, ClassNames(KnownCSSClassNames.Rows))
    End Sub

    <Fact>
    Sub LoadStyleSheetSkipsCommentsPseudoClassesAndBareTags()
        ' Class names inside block comments, including one spanning lines, are ignored, as are
        ' selectors with pseudo-classes and bare tags.
        LoadStyleSheet("a.css", "/* .c {} */ td.x, .y, p {} /* .d {} */" & vbLf & "/* .e," & vbLf & "  */ a:hover.x, .z:first {}")
        Assert.Equal({"td.x", "NULL.y"}, ClassNames(KnownCSSClassNames.Rows))
        LoadStyleSheet("b.css", ".b {}")
        ' Reloading a.css replaces its earlier classes instead of adding a second stylesheet row.
        LoadStyleSheet("a.css", ".w {}")
        Assert.Equal({"NULL.b", "NULL.w"}, ClassNames(KnownCSSClassNames.Rows))
        Assert.Equal(2, msDTSStyles.STYLESHEET.Count)
    End Sub

    <Fact>
    Sub ClassNamesForATagAreItsOwnAndTheTaglessOnes()
        LoadStyleSheet("a.css", "td.x {} .y {} p.z {}")
        ' A tag gets its own classes plus the tagless ones, and no tag gets only the tagless ones.
        Assert.Equal({"td.x", "NULL.y"}, ClassNames(AvailableClassNames("td")))
        Assert.Equal({"NULL.y"}, ClassNames(AvailableClassNames(Nothing)))
        ' Filtering by tag leaves all three stored class rows in place.
        Assert.Equal(3, KnownCSSClassNames.Count)
    End Sub
End Class
