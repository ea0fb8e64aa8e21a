''' <summary>Jeden krátky test na každú úlohu, ako ich volá pokladničný program.</summary>
Public Class UlohyTest
    Inherits TlaciarenZaklad

    <Fact>
    Public Sub Inicializacia_NacitaSNDkpADph()
        ' The serial, the DKP and VAT entry 1 are set on the printer before Start. Inicializacia
        ' should read them without a message and drop the "DKP " prefix. DPH_B reads 19, though no
        ' entry is set for it here.
        Prikaz("setProperty", "11" & vbTab & "SN-4711")
        Prikaz("setProperty", "78" & vbTab & "DKP 8881234")
        Prikaz("setVatEntry", "1" & vbTab & "1" & vbTab & "20.0000")

        Assert.True(Start())

        Assert.Equal(0, Hlasky)
        Assert.Equal("SN-4711", Fiskal.SN)
        Assert.Equal("8881234", Fiskal.DKP)
        Assert.Equal(20D, Fiskal.DPH_A)
        Assert.Equal(19D, Fiskal.DPH_B)
        Assert.True(Fiskal.JeMoznyPredaj)
    End Sub

    <Fact>
    Public Sub Blocek_SPlatidlamiVytlacenyOcislovanyAVJournale()
        Start()

        ' The standard sale is 1.43 paid with 5 cash. For cash, 1.43 rounds to 1.45, so the change
        ' is 5 - 1.45 = 3.55. A two-line copy is written to Journal/<DU>/0001.csv.
        Assert.True(PredajBlocek())

        Assert.Equal(0, Hlasky)
        Assert.Equal(1, Fiskal.Paragon_Cislo)
        Assert.Contains("Číslo dokladu: 1", Papier)
        Assert.Contains("SPOLU EUR: 1.43", Papier)
        Assert.Contains("Vydané: 3.55", Papier)
        Dim kopia = IO.Path.Combine(Cesta, "Journal", Fiskal.Paragon_CisloDU.ToString("0000"), "0001.csv")
        Assert.Equal(2, IO.File.ReadAllLines(kopia).Length)
    End Sub

    <Fact>
    Public Sub ParagonZahodit_NicNevytlaciANovyIdeVytvorit()
        Start()
        Fiskal.ParagonVytvorit()
        Fiskal.ParagonPolozkaPridat("1", "Rožok", 1, 0.12, "A", "ks", "")

        ' Discarding zeroes the total and lets a new receipt be created without a message. Nothing
        ' is printed.
        Assert.True(Fiskal.ParagonZahodit())

        Assert.Equal(0, Fiskal.Paragon_SumaCelkom)
        Assert.True(SOknom(Function() Fiskal.ParagonVytvorit()))
        Assert.Equal(0, Hlasky)
        Assert.DoesNotContain("POKLADNIČNÝ DOKLAD", Papier)
    End Sub

    <Fact>
    Public Sub UhradaFa_ADobropisSaRatajuZvlast()
        Start()

        ' An invoice of 25.5 and a credit note of -5 give 20.5 over two payments. Both are kept
        ' apart from the sales totals.
        Assert.True(SOknom(Function() Fiskal.ParagonUhradaFa("Faktúra 2026/15", 25.5, "Ďakujeme")))
        Assert.True(SOknom(Function() Fiskal.ParagonUhradaFa("Dobropis 2026/3", -5, "")))

        Assert.Equal(20.5, Fiskal.TotalZaDenUhradaFaktury())
        Assert.Equal(2, Fiskal.TotalZaDenPocetUhradaFaktury())
        Assert.Equal(0, Fiskal.TotalZaDenPredaj())
        Assert.Equal(0, Fiskal.TotalZaDenPocetPredaj())
        Assert.Contains("ÚHRADA FAKTÚRY", Papier)
    End Sub

    <Fact>
    Public Sub UhradaFaMulti_SPlatidlami()
        Start()
        Assert.True(SOknom(Function() Fiskal.ParagonUhradaFaMultiVytvorit()))
        Assert.True(Fiskal.ParagonUhradaFaMultiPolozkaPridat("Faktúra 7", 12.34, ""))
        ' Payments start from the invoice sum and are covered in full by card before closing.
        Fiskal.ParagonUhradaFaMulti_PlatidlaInicializacia(12.34D)
        Assert.True(Fiskal.ParagonUhradaFaMulti_PlatidlaPridatKarta(12.34D))

        Assert.True(SOknom(Function() Fiskal.ParagonUhradaFaMultiUzatvorit("H", "P", "S")))

        Assert.Equal(0, Hlasky)
        Assert.Equal(12.34, Fiskal.TotalZaDenUhradaFaktury())
        Assert.Contains("Platobná karta: 12.34", Papier)
    End Sub

    <Fact>
    Public Sub VkladAVyber()
        Start()

        ' The deposit and the withdrawal each count once under their own totals, leaving the sales
        ' count at 0. The note prints above the amount.
        Assert.True(SOknom(Function() Fiskal.ZasuvkaVklad(100.5, "Ranný vklad")))
        Assert.True(SOknom(Function() Fiskal.ZasuvkaVyber(30, "")))

        Assert.Equal(100.5, Fiskal.TotalZaDenVklad())
        Assert.Equal(30, Fiskal.TotalZaDenVyber())
        Assert.Equal(1, Fiskal.TotalZaDenPocetVklad())
        Assert.Equal(1, Fiskal.TotalZaDenPocetVyber())
        Assert.Equal(0, Fiskal.TotalZaDenPocetPredaj())
        Assert.Contains("VKLAD" & vbLf & "DKP", Papier)
        Assert.Contains("Ranný vklad" & vbLf & "Suma: 100.50", Papier)
    End Sub

    <Fact>
    Public Sub ZasuvkaOtvorit()
        Start()
        Assert.True(Fiskal.ZasuvkaOtvorit(2))
        Assert.Contains("[ZÁSUVKA 2 otvorená]", Papier)
    End Sub

    <Fact>
    Public Sub Displej_TextVymazanieDatumCas()
        Start()

        ' Each display row is printed padded to 16 characters, as "Spolu" plus 11 spaces. The
        ' display is cleared only when a row is empty, as in the second call.
        Assert.True(Fiskal.LCDText("Spolu", "1,43 EUR"))
        Assert.DoesNotContain("vymazaný", Papier)
        Assert.Contains("[DISPLEJ riadok 1, stĺpec 1: Spolu           ]", Papier)
        Assert.Contains("[DISPLEJ riadok 2, stĺpec 1: 1,43 EUR        ]", Papier)
        Assert.True(Fiskal.LCDText("", "Ďakujeme"))
        Assert.Contains("[DISPLEJ vymazaný]", Papier)
        Assert.True(Fiskal.LCDTextVymazat())
        Assert.True(Fiskal.LCDDatumCas())
        Assert.Contains("[DISPLEJ dátum a čas:", Papier)
    End Sub

    <Fact>
    Public Sub UzavierkaX_NechaDenOtvoreny()
        Start()
        PredajBlocek()

        ' The X report prints the 1.43 turnover and the note as a non-fiscal document. The
        ' business day stays open and keeps its sales total.
        Assert.True(SOknom(Function() Fiskal.UzavierkaDennaPriebezna("Poznámka X")))

        Assert.Contains("X-SÚHRN", Papier)
        Assert.Contains("Obrat dňa: 1.43", Papier)
        Assert.Contains("NEFIŠKÁLNY DOKLAD" & vbLf & "Poznámka X", Papier)
        Assert.NotEqual(Nothing, Fiskal.DatumCasObchodnyDenVrat())
        Assert.Equal(1.43, Fiskal.TotalZaDenPredaj())
    End Sub

    <Fact>
    Public Sub UzavierkaZ_ZavrieDenPrepiseDUAVyprazdniCsv()
        Start()
        PredajBlocek()
        Dim cisloDU = Fiskal.Paragon_CisloDU
        ' Writing "x" and "y" first shows that the Z closure empties both journal CSV files.
        IO.File.WriteAllText(IO.Path.Combine(Cesta, "Journal", "BussinessDay.csv"), "x")
        IO.File.WriteAllText(IO.Path.Combine(Cesta, "Journal", "BussinessDayItems.csv"), "y")

        ' The Z closure ends the business day and zeroes the day total, while the grand total
        ' keeps 1.43. It raises DU by one in both DU.txt and the property.
        Assert.True(SOknom(Function() Fiskal.UzavierkaDenna("")))

        Assert.Contains("Z-SÚHRN", Papier)
        Assert.Equal(Nothing, Fiskal.DatumCasObchodnyDenVrat())
        Assert.Equal(0, Fiskal.TotalZaDenPredaj())
        Assert.Equal(1.43, Fiskal.TotalZaCelkom())
        Assert.Equal((cisloDU + 1).ToString(), IO.File.ReadAllText(IO.Path.Combine(Cesta, "DU.txt")))
        Assert.Equal(cisloDU + 1, Fiskal.Paragon_CisloDU)
        Assert.Equal("", IO.File.ReadAllText(IO.Path.Combine(Cesta, "Journal", "BussinessDay.csv")))
        Assert.Equal("", IO.File.ReadAllText(IO.Path.Combine(Cesta, "Journal", "BussinessDayItems.csv")))
    End Sub

    <Fact>
    Public Sub UzavierkaIntervalovaAMesacna()
        Start()
        PredajBlocek()
        Dim dnes = Now.Date

        ' A detailed interval report for today lists receipt 1 with its 1.43 total.
        Assert.True(SOknom(Function() Fiskal.UzavierkaIntervalova(dnes.Year, dnes.Month, dnes.Day, dnes.Year, dnes.Month, dnes.Day, True, "")))
        Assert.Contains("INTERVALOVÝ SÚHRN (podrobný)", Papier)
        Assert.Contains("č. 1  POKLADNIČNÝ DOKLAD  1.43", Papier)

        ' February 2024 runs to 29.02 23:59 because of the leap day, and it holds no documents.
        ' Month 13 is refused.
        Assert.True(SOknom(Function() Fiskal.UzavierkaMesacna(2024, 2, "")))
        Assert.Contains("INTERVALOVÝ SÚHRN (súhrnný)" & vbLf & "Od 01.02.2024 00:00 do 29.02.2024 23:59" & vbLf & "Dokladov: 0", Papier)
        Assert.False(Fiskal.UzavierkaMesacna(2024, 13, ""))
    End Sub

    <Fact>
    Public Sub PriamaTlac_NefiskalnyText()
        Start()
        ' The empty line between the two texts does not appear on paper.
        Assert.True(SOknom(Function() Fiskal.PriamaTlac("Prvý riadok" & vbLf & vbLf & "Druhý riadok")))
        Assert.Contains("NEFIŠKÁLNY DOKLAD" & vbLf & "Prvý riadok" & vbLf & "Druhý riadok" & vbLf, Papier)
    End Sub

    <Fact>
    Public Sub DuplikatPoslednehoBlocku()
        Start()
        ' A duplicate is refused before any receipt exists. After one sale it reprints the last
        ' receipt under a DUPLIKÁT heading.
        Assert.False(Fiskal.DuplikatParagon(0, 0, 0, 0))

        PredajBlocek()

        Assert.True(Fiskal.DuplikatParagon(0, 0, 0, 0))
        Assert.Contains("*** DUPLIKÁT ***" & vbLf & "POKLADNIČNÝ DOKLAD", Papier)
    End Sub

    <Fact>
    Public Sub NeodoslaneDoklady()
        Start()
        Assert.True(Fiskal.TlacNeodoslaneDoklady())
        ' The report of unsent documents starts at midnight seven days before today.
        Assert.Contains($"NEODOSLANÉ DOKLADY{vbLf}Od {Now.Date.AddDays(-7):dd.MM.yyyy} 00:00", Papier)
    End Sub

    <Fact>
    Public Sub TreningovyRezim_BlocekSaNeratA_NeukladaSa()
        Start()
        ' In training mode the sale prints as a training document and counts in no total. It
        ' creates no journal folder and keeps ParagonUlozitTextovuKopiu off until the mode is
        ' left.
        Assert.True(Fiskal.TreningovyRezim(True))

        PredajBlocek()

        Assert.Contains("TRÉNINGOVÝ DOKLAD", Papier)
        Assert.Equal(0, Fiskal.TotalZaDenPocetPredaj())
        Assert.Equal(0, Fiskal.TotalZaDenPredaj())
        Assert.False(IO.Directory.Exists(IO.Path.Combine(Cesta, "Journal")))
        Assert.False(Fiskal.ParagonUlozitTextovuKopiu)
        Assert.True(Fiskal.TreningovyRezim(False))
        Assert.True(Fiskal.ParagonUlozitTextovuKopiu)

        ' Tlačiareň s otvoreným dokladom zmenu režimu odmietne a režim ostane, ako bol.
        OtvorNefiskalnyDoklad()
        Assert.False(Fiskal.TreningovyRezim(True))
        Assert.True(Fiskal.ParagonUlozitTextovuKopiu)
    End Sub

    <Fact>
    Public Sub DatumCas_NastavCitajAZaciatokDna()
        Start()
        Dim poludnie = Now.Date.AddHours(12).AddMinutes(34)

        ' A clock set to 12:34 today reads back exactly. The business day stays Nothing until the
        ' first document, here a deposit, starts it at that time. Month 13 is refused.
        Assert.True(Fiskal.DatumCasNastav(poludnie.ToString("yyyyMMddHHmmss")))
        Assert.Equal(poludnie, Fiskal.DatumCasVrat())
        Assert.Equal(Nothing, Fiskal.DatumCasObchodnyDenVrat())
        Assert.False(Fiskal.DatumCasNastav("20261315123400"))

        SOknom(Function() Fiskal.ZasuvkaVklad(10, ""))

        Assert.Equal(poludnie, Fiskal.DatumCasObchodnyDenVrat())
    End Sub

    <Fact>
    Public Sub StavoveVolania()
        Start()
        ' Property 2 at 3 is reported as status FP_PS_MONITOR and as numeric status 3.
        Prikaz("setProperty", "2" & vbTab & "3")

        Assert.Equal("FP_PS_MONITOR", Fiskal.Stav())
        Assert.Equal(3, Fiskal.StavFM())
        Assert.True(Fiskal.TestKomunikacie())
        Assert.True(SOknom(Function() Fiskal.Reset()))
        Assert.True(Fiskal.Beep())
        Assert.Contains("[PÍPNUTIE]", Papier)
        Assert.True(Fiskal.PlatcaDane())
        ' Property 34 at 0 turns PlatcaDane false.
        Prikaz("setProperty", "34" & vbTab & "0")
        Assert.False(Fiskal.PlatcaDane())
    End Sub

    <Fact>
    Public Sub DenneSumyAPocty()
        Start()
        PredajBlocek()
        PredajBlocek()
        SOknom(Function() Fiskal.ZasuvkaVklad(10, ""))

        ' Two sales of 1.43 give 2.86 and a count of 2, while the deposit counts on its own. The
        ' grand total equals the day total because no day has been closed.
        Assert.Equal(2.86, Fiskal.TotalZaDenPredaj())
        Assert.Equal(2, Fiskal.TotalZaDenPocetPredaj())
        Assert.Equal(1, Fiskal.TotalZaDenPocetVklad())
        Assert.Equal(2.86, Fiskal.TotalZaCelkom())
    End Sub

    <Fact>
    Public Sub ParagonExistuje_PodlaTransakcie()
        Start()
        SOknom(Function() Fiskal.ParagonVytvorit())
        Dim id = Fiskal.Paragon_ID
        ' A receipt exists only once closed. Unknown and empty IDs are not found.
        Assert.False(Fiskal.ParagonExistuje(id))
        Fiskal.ParagonPolozkaPridat("1", "Rožok", 1, 0.12, "A", "ks", "")
        SOknom(Function() Fiskal.ParagonUzatvorit("", "", ""))

        Assert.True(Fiskal.ParagonExistuje(id))
        Assert.False(Fiskal.ParagonExistuje("INEID"))
        Assert.False(Fiskal.ParagonExistuje(""))
    End Sub

    <Fact>
    Public Sub Journal_ObnovZDiskuSDiakritikouAParagonUzatvorit()
        Start()
        SOknom(Function() Fiskal.ParagonVytvorit())
        ' The ";" and "|" separators and the diacritics in ID, name and note must survive the
        ' journal round trip. The total is 3 x 0.15 - 0.05 = 0.40.
        Fiskal.ParagonPolozkaPridat("1|2", "Rožok; ťahaný", 3, 0.15, "A", "ks", "čerstvý")
        Fiskal.ParagonPolozkaPridatZlava("2", "Zľava", 1, 0.05, "A", "", "")
        Dim id = Fiskal.Paragon_ID
        Dim suma = Fiskal.Paragon_SumaCelkom
        SOknom(Function() Fiskal.ParagonUzatvorit("", "", ""))

        Dim kopia As New Paragon("", Fiskal)
        Assert.True(kopia.ObnovZDisku(Fiskal.Paragon_CisloDU, Fiskal.Paragon_Cislo))

        Assert.Equal(id, kopia.ID)
        Assert.Equal(CDec(suma), kopia.SumaCelkom)
        Assert.Equal("Rožok; ťahaný", kopia.Obsah(0).Nazov)
        Assert.Equal("1|2", kopia.Obsah(0).IDPolozky)
        Assert.Equal("čerstvý", kopia.Obsah(0).Poznamka)
        Assert.Equal(ePolozkaTyp.Zlava, kopia.Obsah(1).Typ)
        ' Receipt number 99 is not on disk, so restoring it fails.
        Assert.False(kopia.ObnovZDisku(Fiskal.Paragon_CisloDU, 99))

        ' Closing the restored copy returns its original ID and stores the header, footer and
        ' seller.
        Assert.Equal(id, kopia.ParagonUzatvorit("H", "P", "S", 0, ""))
        Assert.Equal("H", kopia.Hlavicka)
        Assert.Equal("P", kopia.Pata)
        Assert.Equal("S", kopia.Predavac)
    End Sub

    <Fact>
    Public Sub CSVJeKonzistentny_DokladyProtiPolozkam()
        Start()
        PredajBlocek()
        Dim doklady = IO.Path.Combine(Cesta, "Journal", "BussinessDay.csv")
        Dim polozky = IO.Path.Combine(Cesta, "Journal", "BussinessDayItems.csv")
        ' Right after a real sale, the files are expected to be reported inconsistent.
        Assert.False(Fiskal.CSVJeKonzistentny())

        ' Document D1, with 1.43 in its fourth field, matches items PRI 1.50 minus PRIV 0.07 =
        ' 1.43. The D2 line has no document and does not change the result.
        IO.File.WriteAllText(doklady, """1"";""a"";""b"";""1.43"";""4"";""5"";""6"";""7"";""8"";""9"";""10"";""11"";""12"";""13"";""14"";""D1""")
        IO.File.WriteAllLines(polozky, {"""D1"";""PRI"";""x"";""1.50""", """D1"";""PRIV"";""x"";""0.07""", """D2"";""PRI"";""x"";""9.00"""})
        Assert.True(Fiskal.CSVJeKonzistentny())

        ' With both items as PRI the sum is 1.57, not 1.43, so the check fails.
        IO.File.WriteAllLines(polozky, {"""D1"";""PRI"";""x"";""1.50""", """D1"";""PRI"";""x"";""0.07"""})
        Assert.False(Fiskal.CSVJeKonzistentny())
    End Sub

    <Fact>
    Public Sub Destroy_OdpojiTlaciaren()
        Start()
        Assert.True(Fiskal.Beep())

        ' After Destroy the printer is disconnected, so Beep fails.
        Assert.True(Fiskal.Destroy())

        Assert.False(Fiskal.Beep())
    End Sub

End Class
