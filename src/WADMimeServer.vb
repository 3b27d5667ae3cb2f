Imports System.xml
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExData
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADServices

Public Class WADMimeServer

	''' <summary>
	''' Shared store for every member, filled once by the shared constructor; the file is written
	''' only by the shared AcceptChanges, so rows added later exist only in memory until it runs.
	''' </summary>
	Friend Shared msDTSMimes As New DTSMimeDirectories
	Shared Sub New()
		' A missing or unreadable user file is not fatal: the exception is logged and the defaults
		' from InitDTS are used instead.
		Try
			msDTSMimes.ReadXml(BExFileServices.ResolveFilename(Resources.DTSMimeDirectoriesUSER))
		Catch ex As Exception
			Log.Debug.Exception("$ Load Mime DTS from" & Resources.DTSMimeDirectoriesUSER, ex)
			InitDTS()
		End Try
		' Registering MapMimes here lets the sync settings translate addresses through this same
		' table, whether it came from the file or from the defaults.
		PubSettings.AppSettings.MimeSyncSettings.MapMimes = New WADMimeSyncSettings.DelegMapMimes(AddressOf MapMimes)
	End Sub

	''' <summary>
	''' Rows are tested in table order against lowercased MIMEDIR substrings (CSS: "stylesheet" or
	''' "css"; IMG: "image" or "icon"; SCRIPT: "script"), and the first matching row is resolved and
	''' returned. Without any match the first row's mount is used, and an empty table leaves the
	''' result as Nothing.
	''' </summary>
	Public Shared Function GetDefaultDir(ByVal iMimetype As EnumMimeType) As String
		Dim lrMimeDir As DTSMimeDirectories.MIMEDIRECTORYRow
		For Each lrMimeDir In msDTSMimes.MIMEDIRECTORY.Rows
			Select Case iMimetype
				Case EnumMimeType.CSS
					If lrMimeDir.MIMEDIR.ToLower.IndexOf("stylesheet") <> -1 Then
						GetDefaultDir = MimeResolveDir(lrMimeDir)
                           Exit Function
					End If
					If lrMimeDir.MIMEDIR.ToLower.IndexOf("css") <> -1 Then
                           GetDefaultDir = MimeResolveDir(lrMimeDir)
                           Exit Function
					End If
                   Case EnumMimeType.IMG
                       If lrMimeDir.MIMEDIR.ToLower.IndexOf("image") <> -1 OrElse _
                           lrMimeDir.MIMEDIR.ToLower.IndexOf("icon") <> -1 Then
                           GetDefaultDir = MimeResolveDir(lrMimeDir)
                           Exit Function
                       End If
				Case EnumMimeType.SCRIPT
					If lrMimeDir.MIMEDIR.ToLower.IndexOf("script") <> -1 Then
						GetDefaultDir = MimeResolveDir(lrMimeDir)
                           Exit Function
					End If
			End Select
		Next
		If msDTSMimes.MIMEDIRECTORY.Count > 0 Then
			Return MimeResolveDir(msDTSMimes.MIMEDIRECTORY(0).MIMEMOUNT)
		End If

	End Function

	''' <summary>
	''' Seeds five rows with fixed values; each goes through RectifyMimeDirectoryEntry so it carries
	''' the current language and system and counts as unchanged.
	''' </summary>
	Private Shared Sub InitDTS()

           Dim lrMimeDirectory As DTSMimeDirectories.MIMEDIRECTORYRow
           lrMimeDirectory = msDTSMimes.MIMEDIRECTORY.AddMIMEDIRECTORYRow(False, "SAP/BW/BEX/Icons/", "%TEMP%/SAP_BW_MIME/SAP/BW/BEX/Icons", "/SAP/BW/Mime/BEx/Icons", "", "", "")
           RectifyMimeDirectoryEntry(lrMimeDirectory)
           lrMimeDirectory = msDTSMimes.MIMEDIRECTORY.AddMIMEDIRECTORYRow(False, "SAP/BW/BEX/MIME/", "%TEMP%/SAP_BW_MIME/SAP/BW/BEX/MIME", "/SAP/BW/Mime/BEx/MIME", "", "", "")
           RectifyMimeDirectoryEntry(lrMimeDirectory)


           lrMimeDirectory = msDTSMimes.MIMEDIRECTORY.AddMIMEDIRECTORYRow(False, "SAP/BW/BEX/StyleSheets/", "%TEMP%/SAP_BW_MIME/SAP/BW/BEX/StyleSheets", "/SAP/BW/Mime/BEx/Stylesheets", "", "", "")
           RectifyMimeDirectoryEntry(lrMimeDirectory)

           lrMimeDirectory = msDTSMimes.MIMEDIRECTORY.AddMIMEDIRECTORYRow(False, "SAP/BW/Customer/", "%TEMP%/SAP_BW_MIME/SAP/BW/Customer", "/SAP/BW/Mime/Customer/", "", "", "")
           RectifyMimeDirectoryEntry(lrMimeDirectory)

           lrMimeDirectory = msDTSMimes.MIMEDIRECTORY.AddMIMEDIRECTORYRow(False, "SAP/BW/BCT/", "%TEMP%/SAP_BW_MIME/SAP/BW/BCT/", "/SAP/BW/Mime/BCT/", "", "", "")
           RectifyMimeDirectoryEntry(lrMimeDirectory)

	End Sub

	''' <summary>
	''' Returns the live table, so edits made through it affect MapMimes and GetDefaultDir at once
	''' and are saved only by AcceptChanges.
	''' </summary>
	Public Shared ReadOnly Property KnownMimeDirectories() As DTSMimeDirectories.MIMEDIRECTORYDataTable
		Get
			Return msDTSMimes.MIMEDIRECTORY
		End Get
	End Property

	Public Sub New()
		MyBase.New()
	End Sub

	Public Enum EnumMimeType
		IMG
		CSS
		SCRIPT
	End Enum

	''' <summary>
	''' Collects the href of each stylesheet in the element's document, skipping sheets whose href
	''' is empty. If the document cannot be read the exception is logged and Nothing is returned; a
	''' failure inside the loop returns the hrefs gathered so far.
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
	''' Commits pending row changes, makes sure the folder of the user file exists, then writes the
	''' whole data set there; a write failure is only logged, so memory and file can then differ.
	''' </summary>
	Public Shared Sub AcceptChanges()
           msDTSMimes.MIMEDIRECTORY.AcceptChanges()
           BExFileServices.AssurePathExists(BExFileServices.ExtractPath(Resources.DTSMimeDirectoriesUSER))
           Dim lsFN As String = BExFileServices.ResolveFilename(Resources.DTSMimeDirectoriesUSER)
           Try
               msDTSMimes.WriteXml(lsFN)
           Catch ex As Exception
               Log.Debug.Exception("File Access failed " & lsFN, ex)
           End Try
       End Sub

       Public Shared starter As Boolean

	''' <summary>
	''' Returns without effect when not connected. The work runs on a background thread, so the
	''' status message only reports the start, and the process does not wait for the download on
	''' exit.
	''' </summary>
	Public Shared Sub DownloadMimes()
           If Not Communication.CommunicationFactory.Connected Then Exit Sub
           Dim lThread As New System.Threading.Thread(AddressOf DownloadMimesBackground)
           lThread.IsBackground = True
           lThread.Start()
           BExSBMgr.SetSBMessage(New BExSBMsg(BExSBMsg.EnumBEXSBState.Comm, WADR3Text.WADText("547", "Download of mime directory has been started")))
       End Sub

       Public Shared Sub DownloadMimesBackground()
           Dim lrMimeDirectory As DTSMimeDirectories.MIMEDIRECTORYRow
           Dim lDummy As String, lReturn As Integer
           Dim lBlobDataX As RSWAD.RSZW_T_BLOBDATA
           Dim lMimeDataX As RSWAD.RSZWMD_TX_MIME
           Dim lMessages As RSWAD.BICS_PROV_T_MESSAGE
           Dim lMimeDirLocal As String

           ' download styles and meta info
           For Each lrMimeDirectory In msDTSMimes.MIMEDIRECTORY.Rows
               ' A null SYNCED counts as not synced; only rows with SYNCED set to True are
               ' downloaded.
               If Not lrMimeDirectory.IsSYNCEDNull AndAlso lrMimeDirectory.SYNCED Then
                   ' Fresh structures per row keep the results of one directory out of the next
                   ' call.
                   lBlobDataX = New RSWAD.RSZW_T_BLOBDATA
                   lMimeDataX = New RSWAD.RSZWMD_TX_MIME
                   lMessages = New RSWAD.BICS_PROV_T_MESSAGE
                   lMimeDirLocal = MimeResolveDir(lrMimeDirectory)
                   ' The exception is caught inside ServerCall/Free, so Free is reached for every
                   ' row and one failing directory does not stop the rest.
                   State.ServerCall("RSWAD.RSWAD_MIME_DOWNLOAD")
                   Try
                       Communication.CommunicationFactory.RSWAD.RSWAD_MIME_DOWNLOAD(" ", lMimeDirLocal, lrMimeDirectory.MIMEDIR, lDummy, lReturn, lBlobDataX, lMessages, lMimeDataX)
                       WADRFCMessageDisplay.processRFCResult(lMessages, lReturn, lDummy, "RSWAD_MIME_DOWNLOAD")
                       BExCAServices.WriteClientBuffer(lMimeDataX, lBlobDataX)
                   Catch ex As System.Exception
                       lReturn = WADRFCMessageDisplay.ProcessRFCException(ex, lReturn, "RSWAD_MIME_DOWNLOAD")
                   End Try
                   State.Free()
               End If
           Next lrMimeDirectory
           msDTSMimes.MIMEDIRECTORY.AcceptChanges()
       End Sub

       ''' <summary>
       ''' Asks the server for the folder list by passing "FOLDERS" and the folder base to the same
       ''' download call, then adds a row for each returned folder not yet known. Existing rows are
       ''' left as they are, so repeated calls add no duplicates.
       ''' </summary>
       Public Shared Sub ReloadDirectories()
           If Not Communication.CommunicationFactory.Connected Then Exit Sub
           Dim lDummy As String, lReturn As Integer
           Dim lBlobDataX As New RSWAD.RSZW_T_BLOBDATA
           Dim lMimeDataX As New RSWAD.RSZWMD_TX_MIME
           Dim lMimeDirName As String = "FOLDERS", lFolderbase As String = "SAP/BW/BEx/"
           Dim lMessages As New RSWAD.BICS_PROV_T_MESSAGE
           State.ServerCall("RSWAD.RSWAD_MIME_DOWNLOAD")
           Try

               Communication.CommunicationFactory.RSWAD.RSWAD_MIME_DOWNLOAD(" ", lMimeDirName, lFolderbase, lDummy, lReturn, lBlobDataX, lMessages, lMimeDataX)
               WADRFCMessageDisplay.processRFCResult(lMessages, lReturn, lDummy, "RSWAD_MIME_DOWNLOAD")
           Catch ex As System.Exception
               lReturn = WADRFCMessageDisplay.ProcessRFCException(ex, lReturn, "RSWAD_MIME_DOWNLOAD")
               Log.Trace.Fail("RFC FAiled: " & ex.Message)
           End Try
           State.Free()
           msDTSMimes.MIMEDIRECTORY.AcceptChanges()

           Dim lDTSMYMIME As RSWAD.RSZWMD_X_MIME
           Dim lqDTSMIMEDIR As DTSMimeDirectories.MIMEDIRECTORYRow

           For Each lDTSMYMIME In lMimeDataX
               ' The leading "/" is dropped to match how RectifyMimeDirectoryEntry stores MIMEDIR,
               ' and quotes are doubled for the filter expression; a NAME of "/a'b" is looked up
               ' as MIMEDIR = 'a''b'.
               lqDTSMIMEDIR = BExCommonData.SelectSingleRow(msDTSMimes.MIMEDIRECTORY, "MIMEDIR = '" & If(lDTSMYMIME.NAME.StartsWith("/"), lDTSMYMIME.NAME.Substring(1), lDTSMYMIME.NAME).Replace("'", "''") & "'")
               If lqDTSMIMEDIR Is Nothing Then
                   ' A new row gets the server name and empty other fields; the rectify step then
                   ' strips the leading slash and stamps language and system.
                   lqDTSMIMEDIR = msDTSMimes.MIMEDIRECTORY.AddMIMEDIRECTORYRow(False, lDTSMYMIME.NAME, "", "", "", "", "")
                   RectifyMimeDirectoryEntry(lqDTSMIMEDIR)
               End If
           Next lDTSMYMIME
           msDTSMimes.MIMEDIRECTORY.AcceptChanges()
       End Sub

       ''' <summary>
       ''' Normalises a row so MIMEDIR never starts with "/", clears TMSTMP, stamps the current ISO
       ''' language and WADStatics.BWSystem, then accepts the row so it is not reported as a pending
       ''' change.
       ''' </summary>
       Private Shared Sub RectifyMimeDirectoryEntry(ByVal ilr As DTSMimeDirectories.MIMEDIRECTORYRow)
           If ilr.MIMEDIR.StartsWith("/") Then
               ilr.MIMEDIR = ilr.MIMEDIR.Substring(1)
           End If
           ilr.TMSTMP = ""
           ilr.LANG = WADStatics.CurrentISOLang
           ilr.SYSID = WADStatics.BWSystem
           ilr.AcceptChanges()
       End Sub

       Public Shared Function ResolveURLToFN(ByVal iURL As String) As String
           Return MapMimes(iURL, True)
       End Function
       Public Shared Function ResolveFNToURL(ByVal iFNFull As String) As String
           Return MapMimes(iFNFull, False)
       End Function


       Public Shared Function MapMimes(ByVal iString As String, ByVal iDirectionXML2HTML As Boolean) As String
           Dim lsMapFrom As String = "bwmimedir://"
           For Each lrMimeDir As DTSMimeDirectories.MIMEDIRECTORYRow In msDTSMimes.MIMEDIRECTORY.Rows
               lsMapFrom = "bwmimedir://" & lrMimeDir.WEBPREFIX
               Dim lsMapTo As String = "file://" & MimeResolveDir(lrMimeDir).Replace("/"c, "\"c)
               If iDirectionXML2HTML Then
                   iString = iString.Replace(lsMapFrom, lsMapTo)
               Else
                   iString = iString.Replace(lsMapTo, lsMapFrom)
               End If
           Next
           Return iString
       End Function

	''' <summary>
	''' Resolves the row's MIMEMOUNT through the string overload.
	''' </summary>
	Public Shared Function MimeResolveDir(ByVal lr As DTSMimeDirectories.MIMEDIRECTORYRow) As String
		Return MimeResolveDir(lr.MIMEMOUNT)
	End Function

	''' <summary>
	''' Substitutes the temp path for %TEMP% and WADDirectories.WADMDLANG for %BEXWAD_METADATADIR%
	''' and $WADMDLANG$, each followed by either slash, before ResolveFilenameSafe; only then are
	''' forward slashes turned into cDirSep and one trailing cDirSep added if missing, so callers
	''' can append file names directly.
	''' </summary>
	Public Shared Function MimeResolveDir(ByVal ls As String) As String

           MimeResolveDir = ls.Replace("%TEMP%/", BExFileServices.GetTempPathFN)
           MimeResolveDir = MimeResolveDir.Replace("%TEMP%\", BExFileServices.GetTempPathFN)
           MimeResolveDir = MimeResolveDir.Replace("%BEXWAD_METADATADIR%/", WADDirectories.WADMDLANG)
           MimeResolveDir = MimeResolveDir.Replace("%BEXWAD_METADATADIR%\", WADDirectories.WADMDLANG)
           MimeResolveDir = MimeResolveDir.Replace("$WADMDLANG$/", WADDirectories.WADMDLANG)
           MimeResolveDir = MimeResolveDir.Replace("$WADMDLANG$\", WADDirectories.WADMDLANG)
           MimeResolveDir = BExFileServices.ResolveFilenameSafe(MimeResolveDir)

           MimeResolveDir = MimeResolveDir.Replace("/"c, BExFileServices.cDirSep)
           If Not MimeResolveDir.EndsWith(BExFileServices.cDirSep) Then MimeResolveDir &= BExFileServices.cDirSep

	End Function




       ''' <summary>
       ''' Only the %SYSTEM% token is replaced: a MimeMountPoint of C:\m\%SYSTEM%\ with system ABC
       ''' gives C:\m\ABC\.
       ''' </summary>
       Friend Shared ReadOnly Property CurrentSystemMimeRootDir() As String
           Get
               Return PubSettings.AppSettings.MimeSyncSettings.MimeMountPoint.Replace("%SYSTEM%", WADStatics.BWSystem)
           End Get
       End Property
   End Class
