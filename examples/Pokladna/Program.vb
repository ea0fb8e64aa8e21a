''' <summary>
''' Robí časť pokladničného programu: vytvorí modul, vytlačí jeden bloček s dvomi položkami
''' zaplatený v hotovosti a vypíše jeho čísla. Návratový kód 0 = bloček sa vytlačil, 1 = nie.
''' </summary>
Module Program

    ''' <summary>
    ''' The data folder is the first argument, or "data" under the current directory if there is
    ''' none. It is created when missing, before FM is built on it.
    ''' </summary>
    Function Main(pArgumenty As String()) As Integer
        Dim cestaData As String = If(pArgumenty.Length > 0, pArgumenty(0), IO.Path.Combine(IO.Directory.GetCurrentDirectory(), "data"))
        IO.Directory.CreateDirectory(cestaData)

        Dim fiskal As New FM(cestaData, 1, 0, Nothing, 0)
        If fiskal.Inicializacia() = False Then
            Console.WriteLine("Inicializácia zlyhala.")
            Return 1
        End If

        fiskal.ParagonVytvorit()
        fiskal.ParagonPolozkaPridat("1", "Rožok", 2, 0.12, "A", "ks", "")
        fiskal.ParagonPolozkaPridat("2", "Mlieko 1 l", 1, 1.19, "B", "ks", "")
        ' Payments start from the receipt total, so every item must be added first. The 5 in cash
        ' then exceeds the total, and the change is read back as Paragon_PlatidlaVydat.
        fiskal.Paragon_PlatidlaInicializacia(Convert.ToDecimal(fiskal.Paragon_SumaCelkom))
        fiskal.Paragon_PlatidlaPridatHotovost(5D)
        Dim vytlaceny As Boolean = fiskal.ParagonUzatvorit("Obchod u Dora", "Ďakujeme za nákup", "Predavač: 1")

        Console.WriteLine($"Číslo bločku: {fiskal.Paragon_Cislo}")
        Console.WriteLine($"Suma celkom: {fiskal.Paragon_SumaCelkom:0.00}")
        Console.WriteLine($"DPH A: {fiskal.Paragon_SumaDPH_A:0.00}")
        Console.WriteLine($"DPH B: {fiskal.Paragon_SumaDPH_B:0.00}")
        Console.WriteLine($"Vydať: {fiskal.Paragon_PlatidlaVydat:0.00}")
        Console.WriteLine($"Vytlačený: {If(vytlaceny, "áno", "nie")}")

        ' The receipt is discarded only after its figures are printed. Destroy then releases the
        ' module before exit.
        fiskal.ParagonZahodit()
        fiskal.Destroy()

        Return If(vytlaceny, 0, 1)
    End Function

End Module
