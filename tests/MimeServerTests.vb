Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.WADStyleSheetServices.WADMimeServer

''' <summary>
''' Each test reads and changes the shared directory table through Mimes and AddRow. Some tests set
''' WAD_MIME_REPOSITORY, which CommunicationFactory.Connected and the RSWAD download read on every
''' call.
''' </summary>
Public Class MimeServerTests
    Inherits TestBase

    Private Shared ReadOnly msSep As Char = Path.DirectorySeparatorChar

    ''' <summary>
    ''' Joins each row's values with commas and the rows with bars. Two tables match only with the
    ''' same values in the same row order; row states are left out.
    ''' </summary>
    Private Shared Function Describe(ByVal iTable As DTSMimeDirectories.MIMEDIRECTORYDataTable) As String
        Return String.Join("|", iTable.Rows.Cast(Of DTSMimeDirectories.MIMEDIRECTORYRow).Select(Function(lr) String.Join(",", lr.ItemArray)))
    End Function

    <Fact>
    Sub StartAddsCommittedDefaultRowsAndRegistersMapMimes()
        ' The five default directories, in this order, must exist right after start.
        Assert.Equal({"SAP/BW/BEX/Icons/", "SAP/BW/BEX/MIME/", "SAP/BW/BEX/StyleSheets/", "SAP/BW/Customer/", "SAP/BW/BCT/"}, Mimes.Rows.Cast(Of DTSMimeDirectories.MIMEDIRECTORYRow).Select(Function(lr) lr.MIMEDIR))
        For Each lr As DTSMimeDirectories.MIMEDIRECTORYRow In Mimes.Rows
            ' Every default row must already be committed, with an empty TMSTMP, the current UI
            ' language in upper case and the system id BWX.
            Assert.Equal({"", WADStatics.CurrentISOLang, "BWX", DataRowState.Unchanged.ToString}, {lr.TMSTMP, lr.LANG, lr.SYSID, lr.RowState.ToString})
        Next
        Dim lsURL As String = "bwmimedir:///SAP/BW/Mime/BCT/a.gif"
        ' The MapMimes delegate placed in the shared sync settings must give the same file name as
        ' ResolveURLToFN when called with the direction flag True.
        Assert.Equal(WADMimeServer.ResolveURLToFN(lsURL), PubSettings.AppSettings.MimeSyncSettings.MapMimes(lsURL, True))
    End Sub

    <Fact>
    Sub DefaultDirTakesFirstKeywordRowElseFirstRowElseNothing()
        Mimes.Clear()
        AddRow("x/other/", "/m0")
        AddRow("x/Css/", "/m1")
        AddRow("x/StyleSheets/", "/m2")
        AddRow("x/Images/", "/m3")
        Dim lrScript = AddRow("x/Scripts/", "/m4")
        ' x/Css/ is the first row matching a CSS keyword, so its mount /m1 wins over
        ' x/StyleSheets/. The result gains a trailing slash.
        Assert.Equal("/m1/", GetDefaultDir(EnumMimeType.CSS))
        Assert.Equal("/m3/", GetDefaultDir(EnumMimeType.IMG))
        Assert.Equal("/m4/", GetDefaultDir(EnumMimeType.SCRIPT))
        ' After removing x/Css/ and x/Scripts/, CSS falls to x/StyleSheets/ (/m2). SCRIPT has no
        ' keyword row left, so it falls back to the first row, /m0.
        Mimes.Rows(1).Delete()
        lrScript.Delete()
        Assert.Equal("/m2/", GetDefaultDir(EnumMimeType.CSS))
        Assert.Equal("/m0/", GetDefaultDir(EnumMimeType.SCRIPT))
        Mimes.Clear()
        ' An empty table gives Nothing, not an empty string.
        Assert.Null(GetDefaultDir(EnumMimeType.IMG))
    End Sub

    <Fact>
    Sub MountPlaceholdersAreReplacedOnlyBeforeASlash()
        Dim lsMD As String = WADDirectories.WADMDLANG
        ' %TEMP% and the metadata placeholders are replaced only when a slash or backslash follows
        ' them, and each result ends with the separator.
        Assert.Equal(Path.GetTempPath & "X" & msSep & "Icons" & msSep, MimeResolveDir("%TEMP%/X/Icons"))
        Assert.Equal(Path.GetTempPath & "X" & msSep, MimeResolveDir("%TEMP%\X"))
        Assert.Equal(lsMD & "a" & msSep, MimeResolveDir("%BEXWAD_METADATADIR%/a"))
        Assert.Equal(lsMD & "b" & msSep, MimeResolveDir("$WADMDLANG$\b"))
        ' Followed directly by c, $WADMDLANG$ stays as text. An empty name gives the separator
        ' alone.
        Assert.EndsWith(msSep & "$WADMDLANG$c" & msSep, MimeResolveDir("$WADMDLANG$c"))
        Assert.Equal(msSep.ToString, MimeResolveDir(""))
    End Sub

    <Fact>
    Sub MapMimesMapsURLsToFilesAndBack()
        Mimes.Clear()
        AddRow("a/Icons/", "/icons", "/img/")
        AddRow("a/css/", "/styles", "/css/")
        Dim lsHTML As String = "<img src=""bwmimedir:///img/a.gif""/><link href=""bwmimedir:///css/b.css""/><a href=""x.htm""/>"
        Dim lsFiles As String = "<img src=""file://\icons\a.gif""/><link href=""file://\styles\b.css""/><a href=""x.htm""/>"
        Assert.Equal(lsFiles, WADMimeServer.MapMimes(lsHTML, True))
        ' The mapping must round-trip: ResolveFNToURL turns the file links back into the same
        ' HTML.
        Assert.Equal(lsHTML, WADMimeServer.ResolveFNToURL(lsFiles))
    End Sub

    ''' <summary>
    ''' Runs in a second AppDomain, whose shared fields start afresh, so WADMimeServer loads its
    ''' table as at a new start. The result comes back as a string through domain data.
    ''' </summary>
    Public Shared Sub ReportMimeDirectories()
        AppDomain.CurrentDomain.SetData("table", Describe(WADMimeServer.KnownMimeDirectories))
    End Sub

    <Fact>
    Sub SavedTableIsReadAtTheNextStart()
        ' On Unix, .NET takes the application-data folder from XDG_CONFIG_HOME, so a new empty
        ' folder keeps files of earlier runs from being read. The new domain inherits the
        ' variable.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", NewFolder())
        AddRow("x/saved/", "/saved", "/s/", True)
        WADMimeServer.AcceptChanges()
        Dim lDomain As AppDomain = AppDomain.CreateDomain("next start", Nothing, AppDomain.CurrentDomain.SetupInformation)
        lDomain.DoCallBack(AddressOf ReportMimeDirectories)
        ' After AcceptChanges, the fresh start must see exactly the same rows and values as this
        ' domain.
        Assert.Equal(Describe(Mimes), lDomain.GetData("table"))
        AppDomain.Unload(lDomain)
    End Sub

    <Fact>
    Sub ReloadAddsStampedRowsForUnknownServerFoldersWhenConnected()
        Dim lsRepository As String = NewFolder("SAP/BW/BEx/Icons/a.gif", "SAP/BW/BEx/New/b.gif")
        WADMimeServer.ReloadDirectories()
        ' With no repository folder named yet, Connected is False and reloading keeps the five
        ' default rows.
        Assert.Equal(5, Mimes.Count)
        Environment.SetEnvironmentVariable("WAD_MIME_REPOSITORY", lsRepository)
        WADMimeServer.ReloadDirectories()
        Assert.Equal(6, Mimes.Count)
        ' Exactly one row is added, for SAP/BW/BEx/New/. It is unsynced, has empty mount, prefix
        ' and stamp, carries language and system id, and is committed.
        Assert.Equal({"False", "SAP/BW/BEx/New/", "", "", "", WADStatics.CurrentISOLang, "BWX", DataRowState.Unchanged.ToString}, Mimes(5).ItemArray.Select(Function(lo) lo.ToString).Concat({Mimes(5).RowState.ToString}))
    End Sub

    <Fact>
    Sub DownloadCopiesSyncedFoldersAndGoesOnAfterAFailure()
        Dim lsLocal As String = NewFolder()
        Environment.SetEnvironmentVariable("WAD_MIME_REPOSITORY", NewFolder("m/a/1.gif", "m/c/3.gif"))
        Mimes.Clear()
        AddRow("m/a/", lsLocal & "/a", "", True)
        AddRow("m/missing/", lsLocal & "/missing", "", True)
        AddRow("m/c/", lsLocal & "/c", "", True)
        AddRow("m/c/", lsLocal & "/unsynced")
        ' Only rows with SYNCED True may download; the unsynced row and the DBNull row must be
        ' skipped without an exception.
        AddRow("m/c/", lsLocal & "/null")("SYNCED") = DBNull.Value
        Dim lMessages As New List(Of String)
        Dim lHandler As BExSBMgr.SBMessageEventHandler = Sub(lMsg) lMessages.Add(lMsg.Text)
        AddHandler BExSBMgr.SBMessage, lHandler
        WADMimeServer.DownloadMimesBackground()
        RemoveHandler BExSBMgr.SBMessage, lHandler
        Assert.Equal({"a/1.gif", "c/3.gif"}, Directory.GetFiles(lsLocal, "*", SearchOption.AllDirectories).Select(Function(ls) ls.Substring(lsLocal.Length + 1)).OrderBy(Function(ls) ls))
        ' The missing folder gives both the server message and the return code 4 as status
        ' messages. The later m/c row still downloads after that failure.
        Assert.Equal({"RSWAD_MIME_DOWNLOAD: Mime folder m/missing/ does not exist", "RSWAD_MIME_DOWNLOAD returned 4"}, lMessages)
        ' The server-call state must be freed once the download ends, even after a failure.
        Assert.Null(State.CurrentServerCall)
    End Sub

    <Fact>
    Sub DownloadMimesRunsInTheBackgroundWhenConnected()
        Dim lsFile As String = Path.Combine(NewFolder(), "1.gif")
        Mimes.Clear()
        AddRow("m/", Path.GetDirectoryName(lsFile), "", True)
        BExSBMgr.SetSBMessage(Nothing)
        WADMimeServer.DownloadMimes()
        ' Without a connection, DownloadMimes does nothing and sends no status message at all.
        Assert.Null(BExSBMgr.LastMessage)
        Environment.SetEnvironmentVariable("WAD_MIME_REPOSITORY", NewFolder("m/1.gif"))
        WADMimeServer.DownloadMimes()
        ' When connected, it reports the start and returns at once. The file appears later from a
        ' worker, which then clears CurrentServerCall.
        Assert.Equal("Download of mime directory has been started", BExSBMgr.LastMessage.Text)
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(lsFile) AndAlso State.CurrentServerCall Is Nothing, 10000))
        Threading.Thread.Sleep(200) ' lets the worker commit the table before the test puts it back
    End Sub
End Class
