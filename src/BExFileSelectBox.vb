Namespace Global.com.sap.bi.et.common.BExControls

    ''' <summary>
    ''' A file select box: a text box with the file name and a browse button. The button opens a
    ''' file dialog in Foldername; the chosen file becomes FileName.
    ''' </summary>
    Public Class BExFileSelectBox
        Inherits UserControl

        Public Enum BExFileSelectMode
            ANYFILE
        End Enum

        Private WithEvents mButton As New Button With {.Text = "...", .Dock = DockStyle.Right, .Width = 30, .Font = New Drawing.Font(DefaultFont.FontFamily, 6)}
        Private ReadOnly mTextBox As New TextBox With {.Dock = DockStyle.Fill}

        Public Mode As BExFileSelectMode
        Public Foldername As String

        Public Sub New()
            Controls.Add(mTextBox)
            Controls.Add(mButton)
        End Sub

        Public Overrides Property Text() As String
            Get
                Return mTextBox.Text
            End Get
            Set(ByVal value As String)
                mTextBox.Text = value
            End Set
        End Property

        ''' <summary>The file name, shown in the text box.</summary>
        Public Property FileName() As String
            Get
                Return Text
            End Get
            Set(ByVal value As String)
                Text = value
            End Set
        End Property

        Private Sub mButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mButton.Click
            Using lDialog As New OpenFileDialog
                lDialog.InitialDirectory = Foldername
                lDialog.CheckFileExists = Mode <> BExFileSelectMode.ANYFILE
                If lDialog.ShowDialog(Me) = DialogResult.OK Then FileName = lDialog.FileName
            End Using
        End Sub
    End Class

End Namespace
