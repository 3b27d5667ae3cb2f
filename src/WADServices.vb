Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.Communication

Namespace Global.com.sap.bi.et.wad.WADServices

    Public Class WADMimeSyncSettings
        Public Delegate Function DelegMapMimes(ByVal iString As String, ByVal iDirectionXML2HTML As Boolean) As String

        Public MapMimes As DelegMapMimes
        ''' <summary>The local mount folder; %SYSTEM% stands for the back-end system id.</summary>
        Public MimeMountPoint As String = "%TEMP%/SAP_BW_MIME/%SYSTEM%/"
    End Class

    Public Class WADR3Text
        ''' <summary>The language text for the id. No text pool is part of this project, so it is the default text.</summary>
        Public Shared Function WADText(ByVal iId As String, ByVal iDefaultText As String) As String
            Return iDefaultText
        End Function
    End Class

    ''' <summary>Reports the results of server calls on the status bar and in the log.</summary>
    Public Class WADRFCMessageDisplay
        Public Shared Sub processRFCResult(ByVal iMessages As RSWAD.BICS_PROV_T_MESSAGE, ByVal iReturn As Integer, ByVal iDummy As String, ByVal iFunctionName As String)
            For Each lsMessage As String In iMessages
                Report(iFunctionName & ": " & lsMessage)
            Next
            If iReturn <> 0 Then Report(iFunctionName & " returned " & iReturn)
        End Sub

        ''' <summary>Reports the exception and gives the return code, which is never 0.</summary>
        Public Shared Function ProcessRFCException(ByVal iException As Exception, ByVal iReturn As Integer, ByVal iFunctionName As String) As Integer
            Report(iFunctionName & ": " & iException.Message)
            Return If(iReturn = 0, 1, iReturn)
        End Function

        Private Shared Sub Report(ByVal iText As String)
            BExSBMgr.SetSBMessage(New BExSBMsg(BExSBMsg.EnumBEXSBState.Comm, iText))
            Log.Trace.Fail(iText)
        End Sub
    End Class

    Public Class WADStatics
        ''' <summary>The back-end system id, set at logon by the host.</summary>
        Public Shared BWSystem As String = ""

        Public Shared ReadOnly Property CurrentISOLang() As String
            Get
                Return Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper
            End Get
        End Property
    End Class

    Public Class WADDirectories
        ''' <summary>The local metadata folder of the current system and language, ending with a separator.</summary>
        Public Shared ReadOnly Property WADMDLANG() As String
            Get
                Return BExFileServices.ResolveFilename("%APPDATA%/WADServices/Metadata/" & WADStatics.BWSystem & "/" & WADStatics.CurrentISOLang & "/")
            End Get
        End Property
    End Class

End Namespace

Namespace Global.com.sap.bi.et.wad.wadconst

    Public Class Resources
        Public Const DTSMimeDirectoriesUSER As String = "%APPDATA%/WADServices/DTSMimeDirectories.xml"
    End Class

    Public Class BINamespaceManager
        Public Shared ReadOnly xmlnsmgr As New Xml.XmlNamespaceManager(New Xml.NameTable)

        Shared Sub New()
            xmlnsmgr.AddNamespace("h", "http://www.w3.org/1999/xhtml")
        End Sub
    End Class

End Namespace
