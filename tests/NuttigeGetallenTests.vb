''' <summary>
''' Checks CRC_CALC against the CRC-8 check value of the ASCII digits 1 to 9, and checks that
''' AfrondenS rounds halves away from zero, including negative ones.
''' </summary>
Public Class NuttigeGetallenTests

    <Fact>
    Sub CRC_CALC_GivesTheCheckValue()
        Assert.Equal(CByte(&HF4), NuttigeGetallen.CRC_CALC(Text.Encoding.ASCII.GetBytes("123456789")))
    End Sub

    <Fact>
    Sub AfrondenS_RoundsToTheNearestStep()
        Assert.Equal(23.5F, NuttigeGetallen.AfrondenS(23.45F, 0.1F))
        Assert.Equal(-7.13F, NuttigeGetallen.AfrondenS(-7.125F, 0.01F))
        Assert.Equal(3.0F, NuttigeGetallen.AfrondenS(2.5F, 1.0F))
    End Sub

End Class
