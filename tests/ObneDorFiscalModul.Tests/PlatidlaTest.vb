''' <summary>Pravidlá platidiel: zaokrúhlenie hotovosti na 5 centov, výdavok, zostatok a odmietnutia.</summary>
Public Class PlatidlaTest

    ''' <summary>
    ''' Cash in the payment makes the 10.02 total round to 10.00, a rounding of -0.02. Card 5 plus
    ''' cash covers it, the change is exactly 5 and nothing is left to pay.
    ''' </summary>
    <Fact>
    Public Sub ZaokruhlujeLenHotovostnuCastAVydava()
        Dim platidla As New Platidla
        platidla.Inicializacia(10.02D)

        Assert.True(platidla.PridatKarta(5D))
        Assert.True(platidla.PridatHotovost(10.01D))

        Assert.Equal(10D, platidla.Celkom)
        Assert.Equal(-0.02D, platidla.Zaokruhlenie)
        Assert.Equal(5D, platidla.Vydavok)
        Assert.Equal(0D, platidla.Zostava)
        Assert.True(platidla.JeSucetOK)
    End Sub

    ''' <summary>
    ''' With card only, 10.02 stays unrounded and 10.02 - 3 = 7.02 remains due, so the sum is not
    ''' OK.
    ''' </summary>
    <Fact>
    Public Sub BezHotovostiNezaokruhlujeAZostavaDoplatit()
        Dim platidla As New Platidla
        platidla.Inicializacia(10.02D)

        platidla.PridatKarta(3D)

        Assert.Equal(10.02D, platidla.Celkom)
        Assert.Equal(7.02D, platidla.Zostava)
        Assert.Equal(0D, platidla.Vydavok)
        Assert.False(platidla.JeSucetOK)
    End Sub

    ''' <summary>
    ''' A negative total keeps its sign through rounding. -5.02 becomes -5.00, and paying -10 yields
    ''' -5 change.
    ''' </summary>
    <Fact>
    Public Sub ZapornyBlocekDrziZnamienko()
        Dim platidla As New Platidla
        platidla.Inicializacia(-5.02D)

        platidla.PridatHotovost(-10D)

        Assert.Equal(-5D, platidla.Celkom)
        Assert.Equal(-5D, platidla.Vydavok)
        Assert.Equal(0D, platidla.Zostava)
    End Sub

    ''' <summary>
    ''' All of these are refused: adding before Inicializacia, a zero amount, a second cash entry
    ''' and a change entry. Only the first cash entry remains.
    ''' </summary>
    <Fact>
    Public Sub OdmietaDruhuHotovostNuluAPridanieBezInicializacie()
        Dim platidla As New Platidla
        Assert.False(platidla.PridatKarta(1D))

        platidla.Inicializacia(3D)

        Assert.False(platidla.PridatKarta(0D))
        Assert.True(platidla.PridatHotovost(1D))
        Assert.False(platidla.PridatHotovost(2D))
        Assert.False(platidla.PridatVydavok(1D))
        Assert.Equal(1, platidla.Zoznam.Count)
    End Sub

End Class
