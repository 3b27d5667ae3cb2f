Imports System.IO

Namespace Global.com.sap.bi.et.common

    Public Class BExFileServices
        Public Shared ReadOnly cDirSep As Char = Path.DirectorySeparatorChar

        ''' <summary>
        ''' Expands the environment variables in the name, %APPDATA% being the user's
        ''' application-data folder, and gives the full path.
        ''' </summary>
        Public Shared Function ResolveFilename(ByVal iFileName As String) As String
            Dim ls As String = iFileName.Replace("%APPDATA%", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
            Return Path.GetFullPath(Environment.ExpandEnvironmentVariables(ls))
        End Function

        ''' <summary>As ResolveFilename, but a name that cannot be resolved comes back as it is.</summary>
        Public Shared Function ResolveFilenameSafe(ByVal iFileName As String) As String
            Try
                Return ResolveFilename(iFileName)
            Catch ex As Exception
                Return iFileName
            End Try
        End Function

        Public Shared Function ExtractPath(ByVal iFileName As String) As String
            Return iFileName.Substring(0, iFileName.LastIndexOfAny({"/"c, "\"c}) + 1)
        End Function

        Public Shared Sub AssurePathExists(ByVal iPath As String)
            Directory.CreateDirectory(ResolveFilename(iPath))
        End Sub

        Public Shared Function GetTempPathFN() As String
            Return Path.GetTempPath()
        End Function

        Public Shared Function FileToStringFN(ByVal iFileName As String) As String
            Return File.ReadAllText(iFileName)
        End Function
    End Class

    ''' <summary>Writes to the .NET trace output.</summary>
    Public Class Log
        Public Shared ReadOnly Debug As New Log, Trace As New Log

        Public Sub Exception(ByVal iText As String, ByVal iException As System.Exception)
            System.Diagnostics.Trace.WriteLine(iText & ": " & iException.ToString)
        End Sub

        Public Sub Fail(ByVal iText As String)
            System.Diagnostics.Trace.WriteLine(iText)
        End Sub
    End Class

    Public Class BExCAServices
        ''' <summary>Writes each mime object's bytes to its local file name, creating its folder.</summary>
        Public Shared Sub WriteClientBuffer(ByVal iMimes As Communication.RSWAD.RSZWMD_TX_MIME, ByVal iBlobs As Communication.RSWAD.RSZW_T_BLOBDATA)
            For li As Integer = 0 To iMimes.Count - 1
                Directory.CreateDirectory(Path.GetDirectoryName(iMimes(li).NAME))
                File.WriteAllBytes(iMimes(li).NAME, iBlobs(li))
            Next
        End Sub
    End Class

End Namespace

Namespace Global.com.sap.bi.et.common.BExData
    Public Class BExCommonData
        Public Shared Function SelectSingleRow(ByVal iTable As DataTable, ByVal iFilter As String) As DataRow
            Return iTable.Select(iFilter).FirstOrDefault()
        End Function
    End Class
End Namespace

Namespace Global.com.sap.bi.et.common.appl

    Public Class PubSettings
        Public Shared ReadOnly AppSettings As New PubSettings
        Public ReadOnly MimeSyncSettings As New wad.WADServices.WADMimeSyncSettings
    End Class

    ''' <summary>Whether the application is busy with a server call, and with which.</summary>
    Public Class State
        ''' <summary>The name of the running server call, or Nothing when the application is free.</summary>
        Public Shared Property CurrentServerCall() As String

        Public Shared Sub ServerCall(ByVal iName As String)
            CurrentServerCall = iName
        End Sub

        Public Shared Sub Free()
            CurrentServerCall = Nothing
        End Sub
    End Class

End Namespace

Namespace Global.com.sap.bi.et.common.BExSB

    Public Class BExSBMsg
        Public Enum EnumBEXSBState
            Comm
        End Enum

        Public ReadOnly State As EnumBEXSBState, Text As String

        Public Sub New(ByVal iState As EnumBEXSBState, ByVal iText As String)
            State = iState
            Text = iText
        End Sub
    End Class

    ''' <summary>Hands each status bar message to whoever shows the status line, and keeps the last.</summary>
    Public Class BExSBMgr
        Public Shared Event SBMessage(ByVal iMsg As BExSBMsg)
        Public Shared Property LastMessage() As BExSBMsg

        Public Shared Sub SetSBMessage(ByVal iMsg As BExSBMsg)
            LastMessage = iMsg
            RaiseEvent SBMessage(iMsg)
        End Sub
    End Class

End Namespace
