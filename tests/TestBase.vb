Imports com.sap.bi.et.wad.WADServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the user's application-data folder at a new temporary folder before the services
''' start, and puts the shared tables back after each test.
''' </summary>
Public MustInherit Class TestBase
    Implements IDisposable

    Private Shared ReadOnly msRoot As String = Path.Combine(Path.GetTempPath, "wadtests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly mMimes As DataTable

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", NewFolder())
        WADStatics.BWSystem = "BWX"
    End Sub

    Protected Sub New()
        mMimes = Mimes.Copy()
        WADStyleSheetServer.msDTSStyles.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("WAD_MIME_REPOSITORY", Nothing)
        Mimes.Clear()
        Mimes.Merge(mMimes)
    End Sub

    Protected Shared ReadOnly Property Mimes() As DTSMimeDirectories.MIMEDIRECTORYDataTable
        Get
            Return WADMimeServer.KnownMimeDirectories
        End Get
    End Property

    ''' <summary>A new folder holding the given files (paths below it, content "x").</summary>
    Protected Shared Function NewFolder(ByVal ParamArray iFiles() As String) As String
        Dim lsFolder As String = Path.Combine(msRoot, Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lsFolder)
        For Each lsFile As String In iFiles
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(lsFolder, lsFile)))
            File.WriteAllText(Path.Combine(lsFolder, lsFile), "x")
        Next
        Return lsFolder
    End Function

    Protected Shared Function AddRow(ByVal iMimeDir As String, ByVal iMount As String, Optional ByVal iPrefix As String = "", Optional ByVal iSynced As Boolean = False) As DTSMimeDirectories.MIMEDIRECTORYRow
        Return Mimes.AddMIMEDIRECTORYRow(iSynced, iMimeDir, iMount, iPrefix, "", "", "")
    End Function
End Class
