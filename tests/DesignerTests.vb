Public Class DesignerTests
    <Fact>
    Sub StartShowsTheDefaultDesign()
        Dim Form = StartDesigner()
        Try
            Assert.Equal("11 x 8", Form.cbLayout.Text)
            Assert.Equal("dBV", Form.cbUnit.Text)
            Assert.Equal("2", Form.tbFSL.Text)
            Assert.Equal("-17.1", Form.tbExtGain.Text)
            Assert.Equal("820", Form.tbRg.Text)
        Finally
            CloseDesigner(Form)
        End Try
    End Sub
End Class
