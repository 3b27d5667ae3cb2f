''' <summary>
''' Checks WADImgSelectBox against the shared mime directory table. A box placed on a shown form
''' must start in the mount folder of the image directory, with a trailing separator, and browsing
''' must set FileName from the chosen file. Setting URL stores the mapped local file name, and
''' reading URL maps it back to the same URL.
''' </summary>
Public Class SelectBoxTests
    Inherits TestBase

    <Fact>
    Sub StartsInImageFolderAndBrowsingSetsFileName()
        Dim lsFolder As String = NewFolder()
        Mimes.Clear()
        AddRow("a/Icons/", lsFolder)
        Using lForm As New Form, lBox As New WADImgSelectBox
            lForm.Controls.Add(lBox)
            lForm.Show()
            Assert.Equal(New Drawing.Size(328, 20), lBox.Size)
            Assert.Equal(lsFolder & Path.DirectorySeparatorChar, lBox.Foldername)
            Assert.Equal(lBox.Foldername, lBox.Text)
            ' Answers the file dialog: a name of a file that does not exist, then OK.
            Dim lTimer As New Timer With {.Interval = 100}
            AddHandler lTimer.Tick,
                Sub()
                    lTimer.Stop()
                    Dim lDialog As Form = Application.OpenForms.Cast(Of Form).Last
                    ' The dialog's focused combo box is its file name field. The assertion below
                    ' needs the dialog to accept a file that does not exist.
                    lDialog.Controls.OfType(Of ComboBox).Single(Function(lCombo) lCombo.Focused).Text = "new.gif"
                    lDialog.AcceptButton.PerformClick()
                End Sub
            lTimer.Start()
            lBox.Controls.OfType(Of Button).Single.PerformClick()
            Assert.Equal(Path.Combine(lsFolder, "new.gif"), lBox.FileName)
        End Using
    End Sub

    <Fact>
    Sub URLIsStoredAsLocalFileNameAndMappedBack()
        Mimes.Clear()
        AddRow("a/Icons/", "/icons", "/img/")
        Using lBox As New WADImgSelectBox
            lBox.URL = "bwmimedir:///img/x.gif"
            Assert.Equal("file://\icons\x.gif", lBox.FileName)
            Assert.Equal("bwmimedir:///img/x.gif", lBox.URL)
        End Using
    End Sub
End Class
