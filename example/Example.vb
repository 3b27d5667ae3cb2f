Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.WADStyleSheetServices

''' <summary>
''' Does the host's part: a window with the image select box, the class names of a tag of a
''' page and a status line. Arguments: [page.html tag]. Writes what it shows to standard output.
''' </summary>
Module Example

    Sub Main(ByVal iArgs() As String)
        WADStatics.BWSystem = "BW1" ' as a logon would
        Dim lForm As New Form With {.Text = "WAD services", .ClientSize = New Drawing.Size(336, 200)}
        Dim lStatus As New Label With {.Dock = DockStyle.Bottom}
        Dim lClassNames As New ListBox With {.Location = New Drawing.Point(4, 28), .Size = New Drawing.Size(328, 140)}
        Dim lBox As New WADImgSelectBox With {.Location = New Drawing.Point(4, 4)}
        lForm.Controls.AddRange({lBox, lClassNames, lStatus})
        AddHandler BExSBMgr.SBMessage,
            Sub(lMsg)
                Console.WriteLine("status: " & lMsg.Text)
                lForm.BeginInvoke(Sub() lStatus.Text = lMsg.Text)
            End Sub
        AddHandler lForm.Shown,
            Sub()
                Console.WriteLine("image select box: " & lBox.Width & "x" & lBox.Height & " in " & lBox.Text)
                For Each lType As WADMimeServer.EnumMimeType In [Enum].GetValues(GetType(WADMimeServer.EnumMimeType))
                    Console.WriteLine("default folder " & lType.ToString & ": " & WADMimeServer.GetDefaultDir(lType))
                Next
                If CommunicationFactory.Connected Then
                    WADMimeServer.ReloadDirectories()
                    WADMimeServer.AcceptChanges()
                    WADMimeServer.DownloadMimes()
                End If
                For Each lr As DTSMimeDirectories.MIMEDIRECTORYRow In WADMimeServer.KnownMimeDirectories.Rows
                    Console.WriteLine("mime directory: " & String.Join(" | ", lr.ItemArray))
                Next
                If iArgs.Length < 2 Then Exit Sub
                ' The page's stylesheets are local files, named relative to the page.
                Environment.CurrentDirectory = Path.GetDirectoryName(Path.GetFullPath(iArgs(0)))
                WADStyleSheetServer.LoadStyleSheets(New mshtml.HTMLDocument(File.ReadAllText(Path.GetFileName(iArgs(0)))).body)
                For Each lrv As DataRowView In WADStyleSheetServer.AvailableClassNames(iArgs(1))
                    Dim lsName As String = lrv("TAGNAME") & "." & lrv("CSSCLASSNAME")
                    lClassNames.Items.Add(lsName)
                    Console.WriteLine("class name for " & iArgs(1) & ": " & lsName)
                Next
            End Sub
        Application.Run(lForm)
    End Sub

End Module
