Public Class MainFormTests

    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub Start_ShowsTheSwitchToTheNewRates()
        Dim form As MainForm = Nothing
        Dim texts = Answering(Sub()
                                  form = New MainForm()
                                  form.Show()
                                  Application.DoEvents()
                              End Sub)
        Assert.Empty(texts)
        Assert.Equal("Auf Corona MwSt/USt umstellen", form.Header.Text)
        texts = Answering(Sub()
                              form.PriceChange.Checked = True
                              form.cmdStart.PerformClick()
                          End Sub)
        Assert.Equal(2, texts.Count)
        Assert.Contains("erfolgreich", texts(1))
        Assert.True(form.IsDisposed)
    End Sub

End Class
