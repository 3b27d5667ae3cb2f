' Builds a shared cache of CSS class names per stylesheet. LoadStyleSheets takes the stylesheet
' URLs of an HTML element's document, maps each to a local file through
' WADMimeServer.ResolveURLToFN and hands unseen existing files to LoadStyleSheet. LoadStyleSheet
' parses the selectors into CSSCLASSNAME rows keyed by the URL and records the URL in STYLESHEET.
' AvailableClassNames then offers those rows filtered by tag.
Imports System.io
Imports System.Text.RegularExpressions
Imports System.IO.IsolatedStorage
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExData
Imports com.sap.bi.et.wad.wadconst

Public Class WADStyleSheetServer
    ''' <summary>
    ''' STYLESHEET lists parsed sheets with the tick count of their load; CSSCLASSNAME holds one row
    ''' per stylesheet, tag and class name found.
    ''' </summary>
    Public Shared msDTSStyles As New DTSStyleSheets

    Public Shared ReadOnly Property KnownCSSClassNames() As DTSStyleSheets.CSSCLASSNAMEDataTable
        Get
            Return msDTSStyles.CSSCLASSNAME
        End Get
    End Property


    ''' <summary>
    ''' A sheet is parsed only if it has no STYLESHEET row yet and its local file exists, so a
    ''' changed file is not re-read here; calling LoadStyleSheet directly refreshes it.
    ''' </summary>
    Public Shared Sub LoadStyleSheets(ByVal iHTMLElement As mshtml.IHTMLElement)

        Dim ls As System.Collections.ArrayList
        ls = ExtractStyleSheets(iHTMLElement)
        If ls Is Nothing Then Exit Sub
        Dim lUrl As String, lFn As String
        Dim lrrStyleSheet As DTSStyleSheets.STYLESHEETRow
        For Each lUrl In ls
            lFn = WADMimeServer.ResolveURLToFN(lUrl)
            lrrStyleSheet = BExCommonData.SelectSingleRow(msDTSStyles.STYLESHEET, "STYLESHEET='" & lUrl.Replace("'", "''") & "'")
            If lrrStyleSheet Is Nothing AndAlso System.IO.File.Exists(lFn) Then
                LoadStyleSheet(lUrl, BExFileServices.FileToStringFN(lFn))
            End If

        Next
    End Sub

    ''' <summary>
    ''' On failure it logs and returns Nothing or a partial list, which is why LoadStyleSheets
    ''' checks for Nothing.
    ''' </summary>
    Public Shared Function ExtractStyleSheets(ByVal iHTMLElement As mshtml.IHTMLElement) As System.Collections.ArrayList
        Try
            Dim li As Integer
            Dim iHTMLDocument2 As mshtml.IHTMLDocument2
            Dim iHTMLStyleSheet As mshtml.IHTMLStyleSheet
            iHTMLDocument2 = iHTMLElement.document
            ExtractStyleSheets = New System.Collections.ArrayList
            For li = 0 To iHTMLDocument2.styleSheets.length - 1
                iHTMLStyleSheet = iHTMLDocument2.styleSheets.item(li)
                If iHTMLStyleSheet.href <> String.Empty Then ExtractStyleSheets.Add(iHTMLStyleSheet.href)
            Next
        Catch ex As Exception
            Log.Debug.Exception("$ ", ex)
        End Try
    End Function

    ''' <summary>
    ''' The XPath uses the h prefix from BINamespaceManager.xmlnsmgr and picks link elements with
    ''' rel='stylesheet' or type='text/css'; a Nothing document gives an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function ExtractStyleSheets(ByVal iXMLDoc As System.Xml.XmlDocument) As System.Collections.ArrayList
        ExtractStyleSheets = New System.Collections.ArrayList
        If iXMLDoc Is Nothing Then Exit Function
        Dim liStyleSheet As System.Xml.XmlElement
        Dim lslistStyleSheets As System.Xml.XmlNodeList = iXMLDoc.SelectNodes("//h:link[@rel='stylesheet' or @type='text/css']", BINamespaceManager.xmlnsmgr)
        For Each liStyleSheet In lslistStyleSheets
            If liStyleSheet.GetAttribute("href") <> String.Empty Then
                ExtractStyleSheets.Add(liStyleSheet.GetAttribute("href"))
            End If
        Next
    End Function




    ''' <summary>
    ''' Filters the live class table for the upper-cased tag or the "NULL" tag stored for classes
    ''' defined without one; "td" gives TAGNAME='TD' or TAGNAME='NULL', and a Nothing tag becomes
    ''' "", matching only the tag-less classes.
    ''' </summary>
    Public Shared Function AvailableClassNames(ByVal iTag As String) As DataView
        AvailableClassNames = New DataView
        If iTag Is Nothing Then iTag = ""
        AvailableClassNames.BeginInit()
        AvailableClassNames.Table = KnownCSSClassNames
        AvailableClassNames.RowFilter = "TAGNAME='" & iTag.ToUpper & "' or TAGNAME='NULL'"
        AvailableClassNames.EndInit()
    End Function



    ''' <summary>
    ''' Replaces any earlier parse of the same URL: its STYLESHEET row and class rows are removed
    ''' first, and the new STYLESHEET row is added last, which is what marks the sheet as loaded for
    ''' LoadStyleSheets.
    ''' </summary>
    Friend Shared Sub LoadStyleSheet(ByVal iStyleSheetRelativeURL As String, ByVal iStyleSheetContent As String)
        ' Parse the cssText and load it into the Data-Store DTSStyleSheets
        Dim lTagName As String, lClassName As String, lStyles As String
        Dim lmatchOuterBlock As Match, lmatchInnerBlock As Match
        Dim li As Integer, lj As Integer, lsInner As String
        Dim lrrStyleSheet As DataRow
        lrrStyleSheet = BExCommonData.SelectSingleRow(msDTSStyles.STYLESHEET, "STYLESHEET='" & iStyleSheetRelativeURL.Replace("'", "''") & "'")
        If Not lrrStyleSheet Is Nothing Then lrrStyleSheet.Delete()
        msDTSStyles.STYLESHEET.AcceptChanges()
        RemoveStyleSheetClassnames(iStyleSheetRelativeURL)

        lStyles = iStyleSheetContent

        ' Comments are removed and declaration bodies collapsed to "{}" so property text is not
        ' read as selectors.
        lStyles = Regex.Replace(lStyles, "\/\*(.*?)(?=\*\/)\*\/", "")
        lStyles = Regex.Replace(lStyles, "\{[^{}]+\}", "{}")
        lStyles = Regex.Replace(lStyles, "\{[^{}]+\}", "{}")

        ' The outer pattern matches selector text up to each "{"; the inner one splits it into
        ' items ending in "," or "{", with an optional leading ":" (group 1), an optional "tag."
        ' (group 2, tag in group 3) and the name (group 4).
        Dim lreOuterBlock As New Regex("([a-zA-Z0-9_,:.\t ]|\s+)+\{")
        Dim lreInnerBlock As New Regex("(:)?(([a-zA-Z]+)?\.)?([a-zA-Z0-9_]+)\s*(\{|,)")
        li = 0 : lj = 0
        lmatchOuterBlock = lreOuterBlock.Match(lStyles, 0)
        msDTSStyles.CSSCLASSNAME.BeginInit()
        ' Load mode suspends notifications and index upkeep while the rows are added.
        msDTSStyles.CSSCLASSNAME.BeginLoadData()
        While lmatchOuterBlock.Success
            lsInner = lmatchOuterBlock.Value
            lj = 0
            lmatchInnerBlock = lreInnerBlock.Match(lsInner, 0)
            While lmatchInnerBlock.Success
                ' Pseudo-class items are skipped, and a bare name without "tag." or "." is a tag
                ' with no class, so no row is added. Example: "td.cell, .hdr {" adds (td, cell)
                ' and (NULL, hdr), while in "a:hover {" "hover" follows ":" and is ignored.
                If lmatchInnerBlock.Groups.Item(1).Value <> ":" Then
                    lTagName = lmatchInnerBlock.Groups.Item(3).Value
                    lClassName = lmatchInnerBlock.Groups.Item(4).Value
                    If lmatchInnerBlock.Groups.Item(2).Value = String.Empty Then
                        lTagName = lClassName
                        lClassName = ""
                    End If
                    If lTagName = String.Empty Then lTagName = "NULL"
                    If lClassName <> String.Empty Then
                        msDTSStyles.CSSCLASSNAME.AddCSSCLASSNAMERow(iStyleSheetRelativeURL, lTagName, lClassName)
                    End If
                End If
                ' Each search resumes after the previous match, so each item and each block is
                ' visited once.
                lj = lmatchInnerBlock.Index + lmatchInnerBlock.Length
                lmatchInnerBlock = lreInnerBlock.Match(lsInner, lj)
            End While
            li = lmatchOuterBlock.Index + lmatchOuterBlock.Length
            lmatchOuterBlock = lreOuterBlock.Match(lStyles, li)
        End While
        msDTSStyles.CSSCLASSNAME.AcceptChanges()
        msDTSStyles.CSSCLASSNAME.EndLoadData()
        msDTSStyles.CSSCLASSNAME.EndInit()
        msDTSStyles.STYLESHEET.AddSTYLESHEETRow(iStyleSheetRelativeURL, DateTime.Now.Ticks)
    End Sub

    ''' <summary>
    ''' Deletes the class rows of one stylesheet and accepts the deletion so they leave the table
    ''' immediately.
    ''' </summary>
    Private Shared Sub RemoveStyleSheetClassnames(ByVal iStyleSheetName As String)
        Dim qrRow As DataRow
        Dim qraRows() As DataRow = KnownCSSClassNames.Select("STYLESHEET='" & iStyleSheetName.Replace("'", "''") & "'")
        KnownCSSClassNames.BeginInit()
        For Each qrRow In qraRows
            qrRow.Delete()
        Next qrRow
        KnownCSSClassNames.AcceptChanges()
        KnownCSSClassNames.EndInit()
    End Sub
End Class
