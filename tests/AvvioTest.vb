''' <summary>
''' Checks the entity that Avvio builds. InitExt loads company figures, such as 4010, payment 1 and
''' one dttPeca row, and refuses with an empty-code message once TABPEVE is emptied. The engines
''' started by InitVeBoll, InitOrGsor and InitOrGsof also start, and their remote events reach
''' Avvio's handler.
''' </summary>
Public Class AvvioTest
    <Fact>
    Public Sub InitExtLoadsTheCompanySettings()
        Dim a As New Avvio
        Assert.Equal(4010, a.oCle.nContropPeve)
        Assert.Equal(1, a.oCle.nCodpagapredefinito)
        Assert.Equal(1, a.oCle.dttPeca.Rows.Count)
    End Sub

    <Fact>
    Public Sub InitExtRefusesACompanyWithoutSalesSettings()
        Dim a As New Avvio("DELETE FROM TABPEVE", False)
        Assert.False(a.oCle.InitExt())
        Assert.Contains("|Tabella 'Personalizzazione Vendite' non compilata. Impostarla prima di proseguire", a.Eventi)
    End Sub

    <Fact>
    Public Sub EnginesStartAndPassOnTheirMessages()
        Dim a As New Avvio
        Assert.True(a.oCle.InitVeBoll())
        Assert.True(a.oCle.InitOrGsor())
        Assert.True(a.oCle.InitOrGsof())
        Assert.IsType(Of NTSCondCommerciali)(a.oCle.IstanziaNTSCondCommerciali())
        a.oCle.oCleBoll.ThrowRemoteEvent(New NTSEventArgs("", "dal documento"))
        Assert.Contains("|dal documento", a.Eventi)
    End Sub
End Class
