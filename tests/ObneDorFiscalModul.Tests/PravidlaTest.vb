''' <summary>Pravidlá, na ktorých stoja úlohy modulu: sumy a DPH, kontroly položiek, DPH skupiny,
''' kontroly tlačiarne, číslovanie a odmietnutia.</summary>
Public Class PravidlaTest
    Inherits TlaciarenZaklad

    ''' <summary>
    ''' Adds one item of each kind. Group A gets 12.3 minus a 1.3 discount = 11. Group B gets 2 x
    ''' 5.95 + 0.5 surcharge - 0.4 void = 12. Group C gets 3. Group 0 gets the book 2 plus the 0.15
    ''' bottle = 1.85. That makes 27.85 in all.
    ''' </summary>
    Private Sub PridajVsetkyTypyPoloziek()
        Fiskal.ParagonPolozkaPridat("1", "Syr", 1, 12.3, "A", "ks", "")
        Fiskal.ParagonPolozkaPridatZlava("2", "Zľava", 1, 1.3, "A", "", "")
        Fiskal.ParagonPolozkaPridat("3", "Chlieb", 2, 5.95, "B", "ks", "")
        Fiskal.ParagonPolozkaPridatPrirazka("4", "Prirážka", 1, 0.5, "B", "", "")
        Fiskal.ParagonPolozkaPridatStorno("5", "Storno", 1, 0.4, "B", "ks", "", "3")
        Fiskal.ParagonPolozkaPridat("6", "Služba", 1, 3, "C", "ks", "")
        Fiskal.ParagonPolozkaPridat("7", "Kniha", 1, 2, "0", "ks", "")
        Fiskal.ParagonPolozkaPridatVratnyObal("8", "Fľaša", 1, 0.15, "ks", "")
    End Sub

    <Fact>
    Public Sub SumyADph_PodlaSadziebAVypocetZHoraAZDola()
        Start()
        SOknom(Function() Fiskal.ParagonVytvorit())
        PridajVsetkyTypyPoloziek()

        Assert.Equal(11, Fiskal.Paragon_SumaCelkom_A)
        Assert.Equal(12, Fiskal.Paragon_SumaCelkom_B)
        Assert.Equal(3, Fiskal.Paragon_SumaCelkom_C)
        Assert.Equal(1.85, Fiskal.Paragon_SumaCelkom_0)
        Assert.Equal(27.85, Fiskal.Paragon_SumaCelkom)
        ' These match VAT taken out of gross at 23 % for A and 19 % for B: 11 x 23/123 ≈ 2.06 and
        ' 12 x 19/119 ≈ 1.92.
        Assert.Equal(2.06, Fiskal.Paragon_SumaDPH_A)
        Assert.Equal(1.92, Fiskal.Paragon_SumaDPH_B)
        Assert.Equal(0, Fiskal.Paragon_SumaDPH_C)
        Assert.True(SOknom(Function() Fiskal.ParagonUzatvorit("", "", "")))
        Assert.Contains("SPOLU EUR: 27.85", Papier)

        Fiskal.ParagonZahodit()
        ' The receipt is rebuilt from zero with DPH_ZHora off, and VAT is then computed on the net
        ' side. A gives 11 x 0.23 = 2.53 and B gives 12 x 0.19 = 2.28, with A's net at 11 - 2.53 =
        ' 8.47.
        Fiskal.DPH_ZHora = False
        SOknom(Function() Fiskal.ParagonVytvorit())
        PridajVsetkyTypyPoloziek()

        Assert.Equal(2.53, Fiskal.Paragon_SumaDPH_A)
        Assert.Equal(2.28, Fiskal.Paragon_SumaDPH_B)
        Assert.Equal(8.47, Fiskal.Paragon_SumaBez_A)

        ' Bežná položka v skupine 4 sa pripočíta ako v skupine 0.
        Fiskal.ParagonPolozkaPridat("9", "Obal", 1, 0.2, "4", "ks", "")
        ' The 0.2 in group 4 lifts the group 0 total from 1.85 to 2.05.
        Assert.Equal(2.05, Fiskal.Paragon_SumaCelkom_0)
    End Sub

    <Fact>
    Public Sub KontrolyPolozky_OdmietnuSHlaskouANicNepridaju()
        Start()
        SOknom(Function() Fiskal.ParagonVytvorit())
        ' Each call breaks one rule. The list is: blank ID, blank name, zero or too large
        ' quantity, four decimal places, zero or too large price, a line of 11 x 999999, a line
        ' worth 0.001 x 5 = 0.005, and a void without a reference.
        Dim chybne As New List(Of Func(Of Boolean)) From {
            Function() Fiskal.ParagonPolozkaPridat(" ", "Rožok", 1, 1, "A", "ks", ""),
            Function() Fiskal.ParagonPolozkaPridat("1", " ", 1, 1, "A", "ks", ""),
            Function() Fiskal.ParagonPolozkaPridat("1", "Rožok", 0, 1, "A", "ks", ""),
            Function() Fiskal.ParagonPolozkaPridat("1", "Rožok", 1000000, 1, "A", "ks", ""),
            Function() Fiskal.ParagonPolozkaPridat("1", "Rožok", 1.2345, 1, "A", "ks", ""),
            Function() Fiskal.ParagonPolozkaPridat("1", "Rožok", 1, 0, "A", "ks", ""),
            Function() Fiskal.ParagonPolozkaPridat("1", "Rožok", 1, 1000000, "A", "ks", ""),
            Function() Fiskal.ParagonPolozkaPridat("1", "Rožok", 11, 999999, "A", "ks", ""),
            Function() Fiskal.ParagonPolozkaPridat("1", "Rožok", 0.001, 5, "A", "ks", ""),
            Function() Fiskal.ParagonPolozkaPridatStorno("1", "Rožok", 1, 1, "A", "ks", "", "")
        }

        For Each volanie In chybne
            Assert.False(SOknom(volanie))
        Next

        ' One message per refused call and a zero total show that each check warns and adds
        ' nothing. 0.002 x 5 = 0.01 is then accepted.
        Assert.Equal(chybne.Count, Hlasky)
        Assert.Equal(0, Fiskal.Paragon_SumaCelkom)
        Assert.True(Fiskal.ParagonPolozkaPridat("1", "Rožok", 0.002, 5, "A", "ks", ""))
    End Sub

    <Fact>
    Public Sub SkupinyDph_VratneObalyUhradyFaASuhrnDph()
        ' The printer is set before Start so that Inicializacia meets groups 4 and 5 at 0 % and
        ' property 34 at 0. StavoveVolania shows that property 34 at 0 makes PlatcaDane false.
        Prikaz("setVatEntry", "4" & vbTab & "1" & vbTab & "0.0000")
        Prikaz("setVatEntry", "5" & vbTab & "1" & vbTab & "0.0000")
        Prikaz("setProperty", "34" & vbTab & "0")
        Start()

        ' Both features are reported unavailable and both attempts fail. Only one message is
        ' expected across the two attempts.
        Assert.False(Fiskal.JeMoznyPredajVratneObaly)
        Assert.False(Fiskal.JeMoznyPredajUhradaFa)
        Assert.False(SOknom(Function() Fiskal.ParagonUhradaFa("Faktúra", 10, "")))
        SOknom(Function() Fiskal.ParagonVytvorit())
        Assert.False(SOknom(Function() Fiskal.ParagonPolozkaPridatVratnyObal("1", "Fľaša", 1, 0.15, "ks", "")))
        Assert.Equal(1, Hlasky)
        Fiskal.ParagonPolozkaPridat("1", "Syr", 1, 2, "A", "ks", "")
        Fiskal.ParagonPolozkaPridat("2", "Chlieb", 1, 1, "B", "ks", "")
        SOknom(Function() Fiskal.ParagonUzatvorit("", "", ""))

        Assert.DoesNotContain("ÚHRADA FAKTÚRY", Papier)
        ' The A and B items are both expected under the same "DPH 3" label, with zero VAT for A
        ' and no invoice-payment text.
        Assert.Contains("2.00  DPH 3", Papier)
        Assert.Contains("1.00  DPH 3", Papier)
        Assert.Equal(0, Fiskal.Paragon_SumaDPH_A)
    End Sub

    <Fact>
    Public Sub KontrolyTlaciarne_KrytPapierADatum()
        Start()
        ' Property 12 at 1 blocks a new receipt with one message. Property 13 at 1 then blocks
        ' direct printing the same way.
        Prikaz("setProperty", "12" & vbTab & "1")
        Assert.False(SOknom(Function() Fiskal.ParagonVytvorit()))
        Assert.Equal(1, Hlasky)

        Prikaz("setProperty", "12" & vbTab & "0")
        Prikaz("setProperty", "13" & vbTab & "1")
        Assert.False(SOknom(Function() Fiskal.PriamaTlac("Text")))
        Assert.Equal(2, Hlasky)

        Prikaz("setProperty", "13" & vbTab & "0")
        ' A printer clock one day behind now also blocks a receipt. Nothing reaches paper in any
        ' of the three cases.
        Fiskal.DatumCasNastav(Now.AddDays(-1).ToString("yyyyMMddHHmmss"))
        Assert.False(SOknom(Function() Fiskal.ParagonVytvorit()))
        Assert.Equal(3, Hlasky)
        Assert.Equal("", Papier)
    End Sub

    <Fact>
    Public Sub Cislovanie_PoslednyDokladAZaciatokMesiaca()
        Start()
        ' After one sold receipt, the next gets number 2. It is discarded, not closed.
        PredajBlocek()
        SOknom(Function() Fiskal.ParagonVytvorit())
        Assert.Equal(2, Fiskal.Paragon_Cislo)
        Fiskal.ParagonZahodit()

        ' A deposit dated last month, followed by the clock set back to now, makes numbering start
        ' again at 1.
        Fiskal.DatumCasNastav(Now.AddMonths(-1).ToString("yyyyMMddHHmmss"))
        SOknom(Function() Fiskal.ZasuvkaVklad(1, ""))
        Fiskal.DatumCasNastav(Now.ToString("yyyyMMddHHmmss"))
        SOknom(Function() Fiskal.ParagonVytvorit())

        Assert.Equal(1, Fiskal.Paragon_Cislo)
    End Sub

    <Fact>
    Public Sub Cislovanie_DUZoSuboruAPrepisUzavierkou()
        ' "0042" in DU.txt gives DU 42, and the copy lands in Journal/0042/0001.csv. After the
        ' daily closure the file holds "43" without zero padding.
        IO.File.WriteAllText(IO.Path.Combine(Cesta, "DU.txt"), "0042")
        Start()
        Assert.Equal(42, Fiskal.Paragon_CisloDU)

        PredajBlocek()
        Assert.True(IO.File.Exists(IO.Path.Combine(Cesta, "Journal", "0042", "0001.csv")))
        SOknom(Function() Fiskal.UzavierkaDenna(""))

        Assert.Equal("43", IO.File.ReadAllText(IO.Path.Combine(Cesta, "DU.txt")))
        Assert.Equal(43, Fiskal.Paragon_CisloDU)
    End Sub

    <Fact>
    Public Sub Odmietnutia_BezObjektuPrazdnyDruhyNulovyVkladBezDna()
        Start()
        ' With no receipt created, adding an item and closing each fail with one message.
        Assert.False(SOknom(Function() Fiskal.ParagonPolozkaPridat("1", "Rožok", 1, 1, "A", "ks", "")))
        Assert.False(SOknom(Function() Fiskal.ParagonUzatvorit("", "", "")))
        Assert.Equal(2, Hlasky)

        SOknom(Function() Fiskal.ParagonVytvorit())
        ' With a receipt open, four more calls are refused with a message each, for six in all.
        ' They are: closing it empty, creating a second, a zero deposit and a daily closure.
        ' Nothing is printed.
        Assert.False(SOknom(Function() Fiskal.ParagonUzatvorit("", "", "")))
        Assert.False(SOknom(Function() Fiskal.ParagonVytvorit()))
        Assert.False(SOknom(Function() Fiskal.ZasuvkaVklad(0, "")))
        Assert.False(SOknom(Function() Fiskal.UzavierkaDenna("")))
        Assert.Equal(6, Hlasky)
        Assert.Equal("", Papier)
    End Sub

    <Fact>
    Public Sub Odmietnutia_KratkaPlatbaADruhaPolozkaUhradyFa()
        Start()
        SOknom(Function() Fiskal.ParagonVytvorit())
        Fiskal.ParagonPolozkaPridat("1", "Rožok", 1, 1.43, "A", "ks", "")
        ' A card payment of 1 against 1.43 leaves a shortfall, so closing is refused.
        Fiskal.Paragon_PlatidlaInicializacia(1.43D)
        Fiskal.Paragon_PlatidlaPridatKarta(1D)
        Assert.False(SOknom(Function() Fiskal.ParagonUzatvorit("", "", "")))
        Assert.Equal(1, Hlasky)

        SOknom(Function() Fiskal.ParagonUhradaFaMultiVytvorit())
        Fiskal.ParagonUhradaFaMultiPolozkaPridat("Faktúra 1", 10, "")
        Fiskal.ParagonUhradaFaMultiPolozkaPridat("Faktúra 2", 20, "")
        ' A multi-invoice payment holding two invoices is refused on close. The only expected
        ' output is the drawer-1 marker, which is removed before the comparison.
        Assert.False(SOknom(Function() Fiskal.ParagonUhradaFaMultiUzatvorit("", "", "")))
        Assert.Equal(2, Hlasky)
        Assert.Equal("", Papier.Replace("[ZÁSUVKA 1 otvorená]" & vbLf, ""))
    End Sub

End Class
