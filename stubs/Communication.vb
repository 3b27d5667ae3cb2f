' Stand-in for the back-end server and its connection: the server's function RSWAD_MIME_DOWNLOAD,
' served from a local folder (the mime repository) that the environment variable
' WAD_MIME_REPOSITORY names. As on the server, mime folder names are not case sensitive.
Imports System.IO

Namespace com.sap.bi.et.Communication

    Public Class CommunicationFactory
        ''' <summary>True only when WAD_MIME_REPOSITORY names an existing folder.</summary>
        Public Shared ReadOnly Property Connected As Boolean
            Get
                Return Directory.Exists(Environment.GetEnvironmentVariable("WAD_MIME_REPOSITORY"))
            End Get
        End Property
        Public Shared ReadOnly Property RSWAD As New RSWAD
    End Class

    Public Class RSWAD
        Public Class RSZWMD_X_MIME
            Public NAME As String
        End Class
        Public Class RSZWMD_TX_MIME
            Inherits List(Of RSZWMD_X_MIME)
        End Class
        ''' <summary>The bytes of each mime object, in the order of the mime table.</summary>
        Public Class RSZW_T_BLOBDATA
            Inherits List(Of Byte())
        End Class
        Public Class BICS_PROV_T_MESSAGE
            Inherits List(Of String)
        End Class

        ''' <summary>
        ''' With I_TARGET "FOLDERS", lists every folder below I_MIMEDIR by its name in the
        ''' repository ("a/b/"). Else returns each file of the mime folder I_MIMEDIR, named as a
        ''' file in the local folder I_TARGET, with its bytes. A missing folder gives a message
        ''' and the return code 4.
        ''' </summary>
        Public Sub RSWAD_MIME_DOWNLOAD(ByVal I_MODE As String, ByVal I_TARGET As String, ByVal I_MIMEDIR As String, ByRef E_DUMMY As String, ByRef E_RETURN As Integer, ByVal E_BLOBDATA As RSZW_T_BLOBDATA, ByVal E_MESSAGES As BICS_PROV_T_MESSAGE, ByVal E_MIMES As RSZWMD_TX_MIME)
            Dim lsRoot As String = Path.GetFullPath(Environment.GetEnvironmentVariable("WAD_MIME_REPOSITORY")).TrimEnd(Path.DirectorySeparatorChar)
            Dim lsFolder As String = lsRoot
            For Each lsPart As String In I_MIMEDIR.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                lsFolder = Directory.GetDirectories(lsFolder).FirstOrDefault(Function(ls) String.Equals(Path.GetFileName(ls), lsPart, StringComparison.OrdinalIgnoreCase))
                If lsFolder Is Nothing Then
                    E_MESSAGES.Add("Mime folder " & I_MIMEDIR & " does not exist")
                    E_RETURN = 4
                    Exit Sub
                End If
            Next
            E_RETURN = 0
            If I_TARGET = "FOLDERS" Then
                For Each ls As String In Directory.GetDirectories(lsFolder, "*", SearchOption.AllDirectories)
                    E_MIMES.Add(New RSZWMD_X_MIME With {.NAME = ls.Substring(lsRoot.Length + 1).Replace("\"c, "/"c) & "/"})
                Next
            Else
                For Each ls As String In Directory.GetFiles(lsFolder)
                    E_MIMES.Add(New RSZWMD_X_MIME With {.NAME = Path.Combine(I_TARGET, Path.GetFileName(ls))})
                    E_BLOBDATA.Add(File.ReadAllBytes(ls))
                Next
            End If
        End Sub
    End Class

End Namespace
