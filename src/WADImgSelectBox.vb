Partial Public Class WADImgSelectBox

    ''' <summary>
    ''' Starts in the default image folder and shows that path as text. Both are Nothing when no
    ''' directories are known.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Mode = BExFileSelectMode.ANYFILE
        Foldername = WADMimeServer.GetDefaultDir(WADMimeServer.EnumMimeType.IMG)
        Text = WADMimeServer.GetDefaultDir(WADMimeServer.EnumMimeType.IMG)
    End Sub
    Public Property URL() As String
        Get
            Return WADMimeServer.ResolveFNToURL(FileName)
        End Get
        Set(ByVal value As String)
            Me.FileName = WADMimeServer.ResolveURLToFN(value)
        End Set
    End Property
End Class 'WADImgSelectBox
