Partial Public Class WADImgSelectBox
    Inherits com.sap.bi.et.common.BExControls.BExFileSelectBox

    Private Sub InitializeComponent()
        '
        'WADImgSelectBox
        '
        Me.Name = "WADImgSelectBox"
        Me.Size = New System.Drawing.Size(328, 20)
    End Sub
End Class 'WADImgSelectBox
