Namespace ElcomEKasa
Partial Public Class FM

#Region " Basic - Práca s tlačiarňou a odosielaní informácií "

    Public Function Ping() As Integer
        If OK = False Then Return _NO_ERROR

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Returns Nothing when not initialised, when no day is open, or when the business-day start
    ''' cannot be read.
    ''' </summary>
    Public Function DatumCasObchodnyDenVrat() As Date
        Dim tmpOD As Date

        If OK = False Then Return Nothing

        If DayOpened() = False Then Return Nothing

        If GetDate(eDatumTyp.ZaciatokObchodnehoDna, tmpOD) = False Then Return Nothing

        If tmpOD = Nothing Then Return Nothing

        Return tmpOD

    End Function

    ''' <summary>
    ''' Expects exactly 14 characters as yyyyMMddHHmmss. They are rebuilt into the ISO form, so
    ''' parsing does not depend on the locale. Invalid parts such as month 13 make
    ''' Convert.ToDateTime fail and return False.
    ''' </summary>
    Public Function DatumCasNastav(ByVal p_YYYYMMDDHHMMSS As String) As Boolean

        Dim tmpDatum As String
        Dim tmpDatum2 As Date

        If OK = False Then Return False
        If p_YYYYMMDDHHMMSS.Length <> 14 Then Return False

        tmpDatum = String.Format("{0}-{1}-{2}T{3}:{4}:{5}",
                                p_YYYYMMDDHHMMSS.Substring(0, 4),
                                p_YYYYMMDDHHMMSS.Substring(4, 2),
                                p_YYYYMMDDHHMMSS.Substring(6, 2),
                                p_YYYYMMDDHHMMSS.Substring(8, 2),
                                p_YYYYMMDDHHMMSS.Substring(10, 2),
                                p_YYYYMMDDHHMMSS.Substring(12, 2))

        Try
            tmpDatum2 = Convert.ToDateTime(tmpDatum)
        Catch ex As Exception
            Return False
        End Try

        If SetDateTime(tmpDatum2) <> _NO_ERROR Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' If either line is blank, the whole display is cleared first. Each line is padded or cut to
    ''' LCDPocetZnakov, and rows and columns start at 1.
    ''' </summary>
    Public Function LCDText(pRiadok1 As String, pRiadok2 As String) As Boolean
        Dim tmpData As Boolean

        If OK = False Then Return False

        If pRiadok1.Trim().Length = 0 Or pRiadok2.Trim().Length = 0 Then ClearDisplay(0)

        pRiadok1 = Left(pRiadok1.PadRight(LCDPocetZnakov), LCDPocetZnakov)
        pRiadok2 = Left(pRiadok2.PadRight(LCDPocetZnakov), LCDPocetZnakov)

        If DisplayTextAt(1, 1, pRiadok1) <> 0 Then Return False

        tmpData = True

        If DisplayTextAt(2, 1, pRiadok2) <> 0 Then Return False

        tmpData = True

        Return tmpData

    End Function

    Public Function LCDTextVymazat() As Boolean

        Dim tmpData As Boolean

        If OK = False Then Return False

        If ClearDisplay(0) = 0 Then

            tmpData = True

        Else

            tmpData = False

        End If

        Return tmpData

    End Function

    Public Function ZasuvkaOtvorit(ByVal pCisloZasuvky As Integer) As Boolean

        Dim tmpData As Boolean

        If OK = False Then

            Return False

        End If

        If CashDraverOpen(pCisloZasuvky) = 0 Then

            tmpData = True

        Else

            tmpData = False

        End If

        Return tmpData

    End Function

    ''' <summary>
    ''' Refuses to reset while the cover is open or paper is missing.
    ''' </summary>
    Public Function Reset() As Boolean

        Dim tmpData As Boolean

        If TestTlaciarnePredTlacou() = False Then Return False

        If ResetFiscalPrinter() = 0 Then

            tmpData = True

        Else

            tmpData = False

        End If

        Return tmpData
    End Function

    ''' <summary>
    ''' Only one receipt object may exist at a time; ParagonZahodit releases it. A printer not in
    ''' state 1 is reset first. Each receipt gets a fresh transaction ID.
    ''' </summary>
    Public Function ParagonVytvorit() As Boolean
        Dim returnStatusPS As String = ""

        If OK = False Then
            Return False
        End If

        If Paragon IsNot Nothing Then
            MBx("Už existuje objekt bločku (ParagonVytvorit)!")
            Return False
        End If

        If TestTlaciarnePredTlacou() = False Then
            Return False
        End If

        If TestDatumJeRozdiel() = False Then
            Return False
        End If

        If GetProperty("PrinterState", returnStatusPS) = _NO_ERROR AndAlso returnStatusPS <> "1" Then
            ResetFiscalPrinter()
        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        _Paragon = New Paragon(VratUnikatneID16(), Me) ' identifikácia transakcie
        _Paragon_VytlacenyOK = False

        Return True

    End Function

    Public Function ParagonZahodit() As Boolean

        _Paragon = Nothing

        Return True

    End Function

    Public Function ParagonPolozkaPridat(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.Normalna)

    End Function

    Public Function ParagonPolozkaPridatZlava(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.Zlava)

    End Function

    Public Function ParagonPolozkaPridatPrirazka(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.Prirazka)

    End Function

    Public Function ParagonPolozkaPridatZapornaPolozka(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.Zaporna)

    End Function

    Public Function ParagonPolozkaPridatStorno(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String, Referencia As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, Referencia, ePolozkaTyp.Storno)

    End Function

    Public Function ParagonPolozkaPridatVratnyObal(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, "4", MJ, Poznamka, String.Empty, ePolozkaTyp.VratnyObal)

    End Function

    Public Function ParagonPolozkaPridatOpravaPriBlokovani(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.OpravaPriBlokovani)

    End Function

    Public Function ParagonPolozkaPridatPoznamka(ID As String, Nazov As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, 0, 0, String.Empty, String.Empty, String.Empty, String.Empty, ePolozkaTyp.Poznamka)

    End Function

    ''' <summary>
    ''' Every type except Poznamka is checked. Quantity must be above 0, at most 999 999, with at
    ''' most three decimals, so 1.2345 is refused. Unit price must be above 0 and at most 999 999.
    ''' The line total must be from 0.01 to 9 999 999. Double inputs are converted to Decimal first.
    ''' </summary>
    Private Function ParagonPolozkaPridat(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String,
                                          Poznamka As String, Referencia As String, Typ As ePolozkaTyp) As Boolean

        Dim tmpMnozstvo As Decimal = Convert.ToDecimal(Mnozstvo)
        Dim tmpJednotkovaCena As Decimal = Convert.ToDecimal(JednotkovaCena)

        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPolozkaPridat)!")
            Return False
        End If

        If String.IsNullOrEmpty(ID.Trim) Then
            MBx("Chýba ID položky (ParagonPolozkaPridat)!")
            Return False
        End If

        If String.IsNullOrEmpty(Nazov.Trim) Then
            MBx("Chýba názov položky (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpMnozstvo <= 0 Then
            MBx("Množstvo nemôže byť nulové alebo záporne (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpMnozstvo > 999999 Then
            MBx("Množstvo nemôže byť väčšie ako 999 999 (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso Math.Abs(tmpMnozstvo - Math.Round(tmpMnozstvo, 3, MidpointRounding.AwayFromZero)) > 0 Then
            MBx("Množstvo nemôže byť na viac ako 3 desatinné miesta (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpJednotkovaCena <= 0 Then
            MBx("Cena nemôže byť nulová alebo záporná (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpJednotkovaCena > 999999 Then
            MBx("Cena nemôže byť väčšia ako 999 999 (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpMnozstvo * tmpJednotkovaCena > 9999999 Then
            MBx("Cena krát množstvo nemôže byť väčšia ako 9 999 999 (ParagonPolozkaPridat)!")
            Return False
        End If

        ' Example: 0.001 of a unit priced 5.00 gives 0.005 and is refused.
        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpMnozstvo * tmpJednotkovaCena < 0.01D Then
            MBx("Cena krát množstvo nemôže byť menšia ako 0,01 (ParagonPolozkaPridat)!")
            Return False
        End If

        ' Returnable packaging needs VAT group 4 set up for containers, as checked by NacitajDPH.
        If Typ = ePolozkaTyp.VratnyObal Then
            If JeMoznyPredajVratneObaly = False Then
                MBx("Nie je nastavená štvrtá DPH skupina pre používanie vratných obalov (ParagonPolozkaPridat)!")
                Return False
            End If
        End If

        If Typ = ePolozkaTyp.Storno Then
            If String.IsNullOrEmpty(Referencia) Then
                MBx("Nie je nastavená referencia pre storno položku (ParagonPolozkaPridat)!")
                Return False
            End If
        End If

        Paragon.PolozkaPridat(ID, Nazov, tmpMnozstvo, tmpJednotkovaCena, DPH, MJ, Poznamka, Referencia, Typ)

        Return True

    End Function

    ''' <summary>
    ''' Refuses empty receipts and receipts with more than MaximalnyPocetPoloziek items. The daily
    ''' document count is taken before printing so the result can be verified afterwards.
    ''' </summary>
    Public Function ParagonUzatvorit(p_Hlavicka As String, p_Pata As String, p_Predavac As String) As Boolean

        Dim returnStr As String = ""
        Dim hodnotaVPamätiPocetPredaj1 As Integer = 0
        Dim hodnotaVPamätiPocetPredaj2 As Integer = 0
        Dim hodnotaCislaVlastnehoBlocku As Integer

        If OK = False Then Return False

        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonUzatvorit)!")
            Return False
        End If

        If Paragon.PolozkyPocet = 0 Then
            MBx("Bloček neobsahuje žiadne položky (ParagonUzatvorit)!")
            Return False
        End If

        If Paragon.PolozkyPocet > MaximalnyPocetPoloziek Then
            MBx($"Bloček obsahuje viac položiek ({Paragon.PolozkyPocet}) ako je technický limit ({MaximalnyPocetPoloziek}) zariadenia (ParagonUzatvorit)!")
            Return False
        End If

        NacitajBuduce_ParagonCislo_CisloDU()
        hodnotaVPamätiPocetPredaj1 = ZaDenPocetDokladov()
        CashDraverOpen(1)

        ' FormatProfile is sent only for a design other than the default 3.
        If Paragon_Design <> 3 Then
            SetProperty("FormatProfile", Paragon_Design.ToString)
        End If

        _Paragon_VytlacenyOK = PrintFiscalReceipt(Paragon_ID, p_Hlavicka, p_Pata, p_Predavac, hodnotaCislaVlastnehoBlocku)
        ' A receipt that failed part way left the logo switched on.
        If Not _Paragon_VytlacenyOK Then TlaceneLogoVypnut()

        ' prepíše sa len vtedy ak prišla aspoň nejaká hodnota

        If hodnotaCislaVlastnehoBlocku > 0 Then
            _Paragon_Cislo = hodnotaCislaVlastnehoBlocku
        End If

        ' A text copy is saved only for a receipt that printed, and never in training mode.
        If Paragon_VytlacenyOK And ParagonUlozitTextovuKopiu Then
            Paragon.UlozNaDisk(Paragon_CisloDU, Paragon_Cislo)
        End If

        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)

        'transactionStatus

        If GetTransactionStatus(Paragon_ID, returnStr) = True Then
            ' When the transaction is not reported done, the document count must have grown by
            ' exactly one, e.g. 41 before and 42 after; otherwise the receipt counts as not
            ' printed. A failed status read keeps the earlier result.
            If returnStr = "FP_TS_DONE" Then
                ' hotové
            Else

                ' kontrola či sa paragon vytlačil podľa počtu dokladov
                hodnotaVPamätiPocetPredaj2 = ZaDenPocetDokladov()
                If hodnotaVPamätiPocetPredaj1 <> (hodnotaVPamätiPocetPredaj2 - 1) Then
                    _Paragon_VytlacenyOK = False
                End If

            End If
        End If

        Return Paragon_VytlacenyOK

    End Function

    Public Function Stav() As String
        ' vracia stav tlačiarne
        ' * FP_PS_MONITOR                                 = 1,    ///< Printer is waiting for command
        ' * FP_PS_FISCAL_RECEIPT                          = 2,    ///< Printer is printing fiscal document
        ' * FP_PS_FISCAL_RECEIPT_TOTAL                    = 3,    ///< Printer is printing fiscal document and the payment part is active
        ' * FP_PS_FISCAL_RECEIPT_ENDING                   = 4,    ///< (NOT SUPPLIED) Printer is printing fiscal document after subtotal
        ' * FP_PS_NONFISCAL                               = 5,    ///< Printer is printing non-fiscal document
        ' * FP_PS_REPORT                                  = 6,    ///< Printer is printing report
        ' * FP_PS_LOCKED                                  = 7,    ///< Printer is locked. Needed to break printing.
        ' * FP_PS_PROGRESS                                = 8     ///< (NOT SUPPLIED) Printer is processing data

        Dim tmpStav As Integer

        If OK = False Then Return "Chyba - !OK"

        If GetFiscalPrinterState(tmpStav) <> _NO_ERROR Then
            Return "Chyba - PrinterState"
        End If

        Select Case tmpStav
            Case 1 ' FP_PS_MONITOR
                Return "FP_PS_MONITOR"
            Case 2 ' FP_PS_FISCAL_RECEIPT
                Return "FP_PS_FISCAL_RECEIPT"
            Case 3 ' FP_PS_FISCAL_RECEIPT_TOTAL
                Return "FP_PS_FISCAL_RECEIPT_TOTAL"
            Case 4 ' FP_PS_FISCAL_RECEIPT_ENDING
                Return "FP_PS_FISCAL_RECEIPT_ENDING"
            Case 5 ' FP_PS_NONFISCAL
                Return "FP_PS_NONFISCAL"
            Case 6 ' FP_PS_REPORT
                Return "FP_PS_REPORT"
            Case 7 ' FP_PS_LOCKED
                Return "FP_PS_LOCKED"
            Case 8 ' FP_PS_PROGRESS
                Return "FP_PS_PROGRESS"
            Case Else
                Return String.Empty
        End Select

    End Function

    Public Function DatumCasVrat() As Date
        Dim tmpPND As Date

        If OK = False Then Return Nothing

        If GetDate(eDatumTyp.Aktualny, tmpPND) = False Then Return Nothing

        If tmpPND = Nothing Then Return Nothing

        Return tmpPND

    End Function

    Public Function Beep() As Boolean

        Dim tmpData As Boolean

        If OK = False Then

            Return False

        End If

        If ImmediatelySound() = 0 Then

            tmpData = True

        Else

            tmpData = False

        End If

        Return tmpData

    End Function

    ''' <summary>
    ''' Refuses when no day is open, or when the printer date lies before the business-day start.
    ''' After a successful Z report, the next closing number is written to DU.txt before the numbers
    ''' are reloaded, and then the business-day CSV files are emptied.
    ''' </summary>
    Public Function UzavierkaDenna(ByVal pPoznamka As String) As Boolean

        Dim tmpData As Boolean

        If OK = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        'kontrola či je v tlačiarni vôbec nejaký bloček
        If DayOpened() = False Then
            MBv($"{Nazov} neobsahuje žiadne bločky, denná uzávierka nie je potrebná!")
            Return False
        End If

        'kontrola dátumu vzhľadom aktuálneho dátumu
        If JeKontrolaDatumovChyba(eKontrolaDatumov.JePosunutyDatum) Then
            MBx("Aktuálny dátum je menší ako dátum otvoreného obchodného dňa!", "Je potrebné opraviť aktuálny dátum.")
            Return False
        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        tmpData = PrintXZReport("Z", pPoznamka)
        If tmpData Then
            _JeMoznyPredaj = True
            ZapisBuduce_CisloDU()
            NacitajBuduce_ParagonCislo_CisloDU()
            CSVVymaz()
        End If

        Return tmpData

    End Function

    Public Function PriamaTlac(pText As String) As Boolean
        Dim tmpData As Boolean

        If OK = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        tmpData = PrintNonFiscalReceipt(pText)

        Return tmpData

    End Function

    ''' <summary>
    ''' Prints an X report, which leaves the day open.
    ''' </summary>
    Public Function UzavierkaDennaPriebezna(ByVal p_Poznamka As String) As Boolean

        If OK = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        NacitajBuduce_ParagonCislo_CisloDU()

        Return PrintXZReport("X", p_Poznamka)

    End Function

    Public Function JournalTextObsadenaPamat() As Double

        Return 0

    End Function

    Public Function JournalBinaryObsadenaPamat() As Double

        Return 0

    End Function

    Public Function JournalExportClear() As Boolean

        Return True

    End Function

    Public Function UzavierkaIntervalova(ByVal p_RokOd As Integer, ByVal p_MesiacOd As Integer, ByVal p_DenOd As Integer, ByVal p_RokDo As Integer, ByVal p_MesiacDo As Integer, ByVal p_DenDo As Integer, ByVal p_Podrobna As Boolean, ByVal p_Poznamka As String) As Boolean

        Dim tmpData As Boolean
        Dim tmpDatumOd As String
        Dim tmpDatumDo As String
        Dim tmpDatumOdD As Date
        Dim tmpDatumDoD As Date

        tmpDatumOd = String.Format("{0:0000}-{1:00}-{2:00}T00:00:00", p_RokOd, p_MesiacOd, p_DenOd)
        tmpDatumDo = String.Format("{0:0000}-{1:00}-{2:00}T00:00:00", p_RokDo, p_MesiacDo, p_DenDo)

        If OK = False Then Return False

        Try

            tmpDatumOdD = Convert.ToDateTime(tmpDatumOd)
            tmpDatumDoD = Convert.ToDateTime(tmpDatumDo)

        Catch ex As Exception

            Return False

        End Try

        If TestTlaciarnePredTlacou() = False Then Return False

        tmpData = PrintReport(tmpDatumOdD, tmpDatumDoD, p_Podrobna, p_Poznamka)

        Return tmpData

    End Function

    ''' <summary>
    ''' The last day is the first day of the next month minus one day, e.g. month 2 of a leap year
    ''' gives 29. An invalid year or month returns False.
    ''' </summary>
    Public Function UzavierkaMesacna(ByVal p_Rok As Integer, ByVal p_Mesiac As Integer, ByVal p_Poznamka As String) As Boolean

        Dim tmpData As Boolean
        Dim pDatum As String
        Dim pDatumStart As Date
        Dim pDatumEnd As Date
        Dim Den As Integer

        pDatum = String.Format("{0:0000}-{1:00}-01T00:00:00", p_Rok, p_Mesiac)

        Try

            pDatumStart = Convert.ToDateTime(pDatum)

        Catch ex As Exception

            Return False

        End Try

        pDatumEnd = pDatumStart.AddMonths(1)

        pDatumEnd = pDatumEnd.AddDays(-1)

        Den = pDatumEnd.Day

        tmpData = UzavierkaIntervalova(p_Rok, p_Mesiac, 1, p_Rok, p_Mesiac, Den, False, p_Poznamka)

        Return tmpData

    End Function

    Public Function TreningovyRezim(ByVal p_Zapnut As Boolean) As Boolean

        Dim tmpData As Boolean

        If OK = False Then Return False

        ' Ak tlačiareň príkaz odmietne, režim ostáva, ako bol.
        Dim bolZapnuty As Boolean = TreningovyRezimZapnuty
        TreningovyRezimZapnuty = p_Zapnut

        If p_Zapnut Then

            If BeginTraining() = 0 Then
                tmpData = True
            Else
                tmpData = False
                TreningovyRezimZapnuty = bolZapnuty
            End If

        Else

            If EndTraining() = 0 Then
                tmpData = True
            Else
                tmpData = False
                TreningovyRezimZapnuty = bolZapnuty
            End If

        End If

        Return tmpData

    End Function

    ''' <summary>
    ''' The amount must be above 0. A printer not in state 1 is reset first. Then the drawer opens
    ''' and a cash-in document with a new transaction ID is printed.
    ''' </summary>
    Public Function ZasuvkaVklad(ByVal pSuma As Double, ByVal pPoznamka As String) As Boolean

        Dim resultasString As String = String.Empty

        If OK = False Then Return False
        If pSuma <= 0 Then
            MBx("Suma nemôže byť menšia alebo rovná nule (ZasuvkaVklad)!")
            Return False
        End If

        If TestTlaciarnePredTlacou() = False Then Return False

        If GetProperty("PrinterState", resultasString) = 0 Then
            If resultasString = "1" Then
                ' OK
            Else
                ResetFiscalPrinter()
            End If
        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        CashDraverOpen(1)
        Return (Cash(VratUnikatneID16(), Convert.ToDecimal(pSuma), pPoznamka, False) = 0)

    End Function

    ''' <summary>
    ''' Same steps as ZasuvkaVklad, but prints a cash-out document.
    ''' </summary>
    Public Function ZasuvkaVyber(ByVal pSuma As Double, ByVal pPoznamka As String) As Boolean

        Dim resultasString As String = String.Empty

        If OK = False Then Return False
        If pSuma <= 0 Then
            MBx("Suma nemôže byť menšia alebo rovná nule (ZasuvkaVyber)!")
            Return False
        End If

        If TestTlaciarnePredTlacou() = False Then Return False

        If GetProperty("PrinterState", resultasString) = 0 Then
            If resultasString = "1" Then
                ' OK
            Else
                ResetFiscalPrinter()
            End If

        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        CashDraverOpen(1)

        Return (Cash(VratUnikatneID16(), Convert.ToDecimal(pSuma), pPoznamka, True) = 0)

    End Function

    Public Function FiServUlozNastavenie(ByVal Com As Integer, ByVal Tcp As Integer, ByVal Typ As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns 0 both when not initialised and when the state cannot be read.
    ''' </summary>
    Public Function StavFM() As Integer
        Dim tmp As Integer

        If OK = False Then Return 0

        If GetFiscalState(tmp) <> _NO_ERROR Then
            Return 0
        End If

        Return tmp

    End Function

    Public Function ZostavajuceDU() As Integer
        Return 999
    End Function

    Public Function DPH_Nastavit(ByVal p_Dan_A As Double, ByVal p_Dan_B As Double, ByVal p_Dan_C As Double) As Boolean
        If OK = False Then Return False
        Return True
    End Function

    Public Function PlatcaDaneNastavit(ByVal p_Zapnut As Boolean) As Boolean
        If OK = False Then Return False
        Return True
    End Function

    Public Function PlatcaDaneNastavitServis(ByVal Zapnut As Boolean) As Boolean

        If OK = False Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Returns True unless VatSummaryPrinting reads as "0". Also returns True when not initialised.
    ''' </summary>
    Public Function PlatcaDane() As Boolean

        Dim resultasString As String = ""

        Dim tmpData As Boolean

        If OK = False Then Return True

        tmpData = True

        If GetProperty("VatSummaryPrinting", resultasString) = 0 Then

            If resultasString = "0" Then

                tmpData = False

            End If

        End If

        Return tmpData

    End Function

    ''' <summary>
    ''' Parsed with the invariant culture, so the dot is the decimal separator. An unreadable value
    ''' gives 0.
    ''' </summary>
    Public Function TotalZaCelkom() As Double

        Dim tmpReturn As String = String.Empty

        Dim tmpData As Double = 0

        If OK = False Then Return 0

        If GetData(FP_GD_GRAND_TOTAL, tmpReturn) = 0 Then

            Try

                tmpData = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)

            Catch ex As Exception

                tmpData = 0

            End Try

        End If

        Return tmpData

    End Function

    ''' <summary>
    ''' The sales total leaves out invoice payments: daily total minus the net invoice totalizer,
    ''' e.g. 500.00 minus 120.00 gives 380.00.
    ''' </summary>
    Public Function TotalZaDenPredaj() As Double

        Dim tmpReturn As String = String.Empty
        Dim tmpData As Double = 0

        If OK = False Then Return Nothing

        If GetData(FP_GD_DAILY_TOTAL, tmpReturn) = 0 Then

            Try

                tmpData = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)

            Catch ex As Exception

                tmpData = 0

            End Try

        End If

        Return tmpData - TotalZaDenUhradaFaktury()

    End Function

    Public Function TotalZaDenVklad() As Double

        Dim tmpReturn As String = String.Empty
        Dim tmpData As Double = 0

        If OK = False Then Return 0

        If GetData(FP_GD_CASH_IN_TOTAL, tmpReturn) = 0 Then
            Try
                tmpData = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                tmpData = 0
            End Try
        End If

        Return tmpData

    End Function

    Public Function TotalZaDenVyber() As Double

        Dim tmpReturn As String = String.Empty
        Dim tmpData As Double = 0

        If OK = False Then Return 0

        If GetData(FP_GD_CASH_OUT_TOTAL, tmpReturn) = 0 Then
            Try
                tmpData = Val(tmpReturn)
            Catch ex As Exception
                tmpData = 0
            End Try
        End If

        Return tmpData

    End Function


    ''' <summary>
    ''' Net invoice amount is the invoice totalizer minus the invoice refund totalizer. A failed
    ''' read counts as 0.
    ''' </summary>
    Public Function TotalZaDenUhradaFaktury() As Double
        Dim tmpReturn As String = String.Empty

        Dim invoiceTotalizer As Double
        Dim invoiceRefundTotalizer As Double

        If OK = False Then
            Return 0
        End If

        If GetTotalizer(FP_GT_INVOICE, tmpReturn) = 0 Then

            Try
                invoiceTotalizer = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                invoiceTotalizer = 0
            End Try

        End If

        If GetTotalizer(FP_GT_INVOICE_REFUND, tmpReturn) = 0 Then

            Try
                invoiceRefundTotalizer = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                invoiceRefundTotalizer = 0
            End Try

        End If

        Return invoiceTotalizer - invoiceRefundTotalizer

    End Function

    ''' <summary>
    ''' The sales count is the document count minus cash-in, cash-out and invoice documents, e.g. 50
    ''' − 2 − 1 − 3 = 44.
    ''' </summary>
    Public Function TotalZaDenPocetPredaj() As Integer

        If OK = False Then Return Nothing

        Return ZaDenPocetDokladov() - ZaDenPocetVklad() - ZaDenPocetVyber() - ZaDenPocetUhradaFaktury()

    End Function

    Public Function TotalZaDenPocetVklad() As Integer

        If OK = False Then Return Nothing

        Return ZaDenPocetVklad()

    End Function

    Public Function TotalZaDenPocetVyber() As Integer

        If OK = False Then Return Nothing

        Return ZaDenPocetVyber()

    End Function

    Public Function TotalZaDenPocetUhradaFaktury() As Integer

        If OK = False Then Return Nothing

        Return ZaDenPocetUhradaFaktury()

    End Function

    ''' <summary>
    ''' The CSV files are consistent when the document file has one line per sale, and each document
    ''' total (column 3) equals the signed sum of its items, matched by ID (column 15 against item
    ''' column 0). The grand total must also match TotalZaDenPredaj to two decimals. The first
    ''' mismatch returns False.
    ''' </summary>
    Public Function CSVJeKonzistentny() As Boolean

        Dim s1 As IO.FileInfo = New IO.FileInfo(IO.Path.Combine(CestaHDD, "Journal\BussinessDay.csv"))
        Dim s2 As IO.FileInfo = New IO.FileInfo(IO.Path.Combine(CestaHDD, "Journal\BussinessDayItems.csv"))

        Dim SumaSumarum As Double = 0
        Dim SumaDokladu As Double = 0
        Dim SumaPoloziek As Double = 0

        Dim LinkyShema1() As String = New String() {""}
        Dim LinkyShema2() As String = New String() {""}

        Dim strPoradieDokladId As String = ""
        Dim strPoradieDokladId2 As String = ""
        Dim strPoradieDokladType As String = ""

        Dim JeChyba As Boolean = False

        '-----------------------------------------------------------------------

        If OK = False Then Return False

        If s1.Exists = False Or s2.Exists = False Then Return False

        '-----------------------------------------------------------------------

        Try

            LinkyShema1 = System.IO.File.ReadAllLines(s1.FullName)
            LinkyShema2 = System.IO.File.ReadAllLines(s2.FullName)

        Catch ex As Exception

            JeChyba = True

        End Try

        '-----------------------------------------------------------------------

        If JeChyba Then Return False

        ' test počtu dokladov

        If LinkyShema1.Length <> TotalZaDenPocetPredaj() Then Return False

        '-----------------------------------------------------------------------

        For Each LinkaShema1 In LinkyShema1

            Try

                SumaDokladu = Convert.ToDouble(LinkaShema1.Split(CChar(";"))(3).Replace(Chr(34), ""), System.Globalization.CultureInfo.InvariantCulture)

                strPoradieDokladId = LinkaShema1.Split(CChar(";"))(15).Replace(Chr(34), "")

            Catch ex As Exception

                SumaDokladu = 0

                strPoradieDokladId = ""

            End Try

            '-------------------------------------------------------------------

            If Not String.IsNullOrEmpty(strPoradieDokladId) Then

                SumaPoloziek = 0

                For Each LinkaShema2 In LinkyShema2

                    strPoradieDokladId2 = LinkaShema2.Split(CChar(";"))(0).Replace(Chr(34), "")

                    strPoradieDokladType = LinkaShema2.Split(CChar(";"))(1).Replace(Chr(34), "")

                    If strPoradieDokladId.Equals(strPoradieDokladId2) Then

                        Try

                            Select Case strPoradieDokladType
                                ' These item types add their amount from column 3, and the next
                                ' group subtracts it. Other types are ignored.
                                Case "PRI", "PRIRV", "PRIAV1", "PRIA2"
                                    SumaPoloziek = SumaPoloziek + Convert.ToDouble(LinkaShema2.Split(CChar(";"))(3).Replace(Chr(34), ""), System.Globalization.CultureInfo.InvariantCulture)
                                Case "PRIV", "PRIR", "PRIA1", "PRIAV2"
                                    SumaPoloziek = SumaPoloziek - Convert.ToDouble(LinkaShema2.Split(CChar(";"))(3).Replace(Chr(34), ""), System.Globalization.CultureInfo.InvariantCulture)
                            End Select

                        Catch ex As Exception

                            SumaPoloziek = SumaPoloziek + 0

                        End Try

                    End If

                    ' Rounding to 6 decimals keeps Double sums from drifting before the exact
                    ' comparison below.
                    SumaPoloziek = Math.Round(SumaPoloziek, 6, MidpointRounding.AwayFromZero)

                Next

            End If

            '-------------------------------------------------------------------

            If SumaDokladu <> SumaPoloziek Then Return False

            SumaSumarum = SumaSumarum + SumaDokladu

        Next

        '-----------------------------------------------------------------------

        If Round(SumaSumarum, 2) <> Round(TotalZaDenPredaj(), 2) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Needs invoice payments enabled through VAT group 5. The transaction ID comes from
    ''' ParagonUhradaFa_ID, which is empty unless an invoice payment object exists.
    ''' </summary>
    Public Function ParagonUhradaFa(pTextUhrady As String, pSuma As Double, pPoznamka As String) As Boolean

        Dim tmpData As Boolean
        Dim returnStr As String = String.Empty

        If OK = False Then Return False

        If JeMoznyPredajUhradaFa = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        If GetProperty("PrinterState", returnStr) = 0 Then
            If returnStr = "1" Then
                ' OK
            Else
                ResetFiscalPrinter()
            End If
        End If

        NacitajBuduce_ParagonCislo_CisloDU()
        CashDraverOpen(1)

        tmpData = PrintInvoice(False, ParagonUhradaFa_ID, pTextUhrady, pSuma, pPoznamka)
        If Not tmpData Then TlaceneLogoVypnut()
        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)

        Return tmpData

    End Function

    ''' <summary>
    ''' A transaction counts as existing when it is done or still started.
    ''' </summary>
    Public Function ParagonExistuje(ByVal p_Id As String) As Boolean

        Dim tmpData As Boolean
        Dim returnStr As String = String.Empty

        tmpData = False

        If OK = False Then

            Return False

        End If

        If String.IsNullOrEmpty(p_Id) Then

            Return False

        End If

        If GetTransactionStatus(p_Id, returnStr) = True Then

            If returnStr = "FP_TS_DONE" Or returnStr = "FP_TS_STARTED" Then

                tmpData = True

            End If

        End If

        Return tmpData

    End Function

    Public Function LCDDatumCas() As Boolean

        Dim tmpData As Boolean

        If OK = False Then Return False

        If DisplayTextAt(0, 0, "") <> 0 Then Return False

        tmpData = True

        Return tmpData
    End Function

    ''' <summary>
    ''' Only one invoice payment object may exist at a time. Runs the same printer and date checks
    ''' as ParagonVytvorit.
    ''' </summary>
    Public Function ParagonUhradaFaMultiVytvorit() As Boolean

        Dim returnStr As String = ""

        If OK = False Then Return False

        If Me.UhradaFaMulti IsNot Nothing Then
            MBx("Už existuje objekt úhrady faktúry (ParagonUhradaFaMultiVytvorit)!")
            Return False
        End If

        If JeMoznyPredajUhradaFa = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        If TestDatumJeRozdiel() = False Then Return False

        If GetProperty("PrinterState", returnStr) = 0 Then

            If returnStr = "1" Then
                ' OK
            Else
                ResetFiscalPrinter()
            End If

        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        _UhradaFaMulti = New UhradaFaMulti(VratUnikatneID16(), Me) ' identifikácia transakcie

        Return True
    End Function

    ''' <summary>
    ''' Negative amounts are allowed and print as a return item. Zero and amounts above 999 999 are
    ''' refused.
    ''' </summary>
    Public Function ParagonUhradaFaMultiPolozkaPridat(ByVal Text As String, ByVal Cena As Double, ByVal Poznamka As String) As Boolean

        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMultiPolozkaPridat)!")
            Return False
        End If

        If String.IsNullOrEmpty(Text.Trim) Then
            MBx("Chýba názov položky (ParagonUhradaFaMultiPolozkaPridat)!")
            Return False
        End If

        If Cena = 0 Then
            MBx("Cena nemôže byť nulová (ParagonUhradaFaMultiPolozkaPridat)!")
            Return False
        End If

        If Cena > 999999 Then
            MBx("Cena nemôže byť väčšia ako 999 999 (ParagonUhradaFaMultiPolozkaPridat)!")
            Return False
        End If

        UhradaFaMulti.PolozkaPridat(Text, Convert.ToDecimal(Cena), Poznamka)

        Return True

    End Function

    ''' <summary>
    ''' Exactly one item is allowed. The footer text p_Pata is printed as the note of the document.
    ''' </summary>
    Public Function ParagonUhradaFaMultiUzatvorit(p_Hlavicka As String, p_Pata As String, p_Predavac As String) As Boolean

        If OK = False Then Return False

        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMultiUzatvorit)!")
            Return False
        End If

        If UhradaFaMulti.PolozkyPocet = 0 Then
            MBx("Úhrada faktúry neobsahuje žiadne položky (ParagonUhradaFaMultiUzatvorit)!")
            Return False
        End If

        If UhradaFaMulti.PolozkyPocet > 1 Then
            MBx("Úhrada faktúry obsahuje viac ako jednu položku (ParagonUhradaFaMultiUzatvorit)!")
            Return False
        End If

        NacitajBuduce_ParagonCislo_CisloDU()
        CashDraverOpen(1)
        Dim Result = PrintInvoice(True, UhradaFaMulti.ID, UhradaFaMulti.Obsah(0).Text, UhradaFaMulti.SumaCelkom, p_Pata)
        If Not Result Then TlaceneLogoVypnut()
        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)

        Return Result

    End Function

    Public Function ParagonUhradaFaMultiZahodit() As Boolean

        _UhradaFaMulti = Nothing

        Return True
    End Function

    Public Function ComPortAutodetect() As Integer

        Return 0

    End Function

    Public Function UzavierkaIntervalovaSubor(ByVal RokOd As Integer, ByVal MesiacOd As Integer, ByVal DenOd As Integer, ByVal RokDo As Integer, ByVal MesiacDo As Integer, ByVal DenDo As Integer, ByVal AjVytlacit As Boolean, ByRef Obsah As String, ByRef Subor As IO.FileInfo) As Boolean
        Obsah = String.Empty
        Subor = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Reads the printer state on a worker and waits at most 2.5 s in a busy loop. The worker
    ''' signals completion through CancelAsync. A timeout returns False.
    ''' </summary>
    Public Function TestKomunikacie() As Boolean

        TestKomunikacieVysledok = False

        TestKomunikacieBGW = New System.ComponentModel.BackgroundWorker With {
            .WorkerSupportsCancellation = True,
            .WorkerReportsProgress = True
        }

        TestKomunikacieBGW.RunWorkerAsync()

        ' čakanie najviac 2,5 sec

        Dim tmpCasStart As Date = Now
        Dim tmpCasDuration As TimeSpan
        Dim canceled As Boolean

        Do
            canceled = TestKomunikacieBGW.CancellationPending
            tmpCasDuration = Now - tmpCasStart

        Loop Until canceled = True Or tmpCasDuration.TotalMilliseconds > 2500

        TestKomunikacieBGW.Dispose()
        TestKomunikacieBGW = Nothing

        Return TestKomunikacieVysledok
    End Function

    ''' <summary>
    ''' CancelAsync only sets CancellationPending here, which ends the wait loop in TestKomunikacie.
    ''' </summary>
    Private Sub TestBGW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles TestKomunikacieBGW.DoWork

        Dim tmpInt As Integer

        TestKomunikacieVysledok = (GetFiscalPrinterState(tmpInt) = _NO_ERROR)

        TestKomunikacieBGW.CancelAsync()

    End Sub

    Public Function VratParagonyPoslednehoObchodnehoDna(ByRef Paragony As List(Of BinaryJournalItem)) As Boolean

        Paragony = New List(Of BinaryJournalItem)

        If OK = False Then Return False

        Return True

    End Function

    Public Function VratNeodoslaneDoklady(ByRef pDoklady As List(Of NeodoslanyDokladItem)) As Boolean

        pDoklady = New List(Of NeodoslanyDokladItem)

        If OK = False Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Prints the unsent data messages of the last seven days.
    ''' </summary>
    Public Function TlacNeodoslaneDoklady() As Boolean

        If OK = False Then Return False

        Return PrintUnsentDataMsgReport() = 0

    End Function

    Public Function OdosliPosledny(ByRef pCislo As String) As Boolean

        If OK = False Then Return False

        Return True

    End Function


    Public Function OdosliVsetky() As Boolean

        Return True

    End Function

    Public Function NastavitTlaciaren(ByVal pRychlost As Integer) As Boolean

        Return True

    End Function

    Public Function TlacitStatus() As Boolean

        If OK = False Then Return False

        Return True

    End Function

    Public Function VratDnesneDoklady(ByRef pDoklady As List(Of DokladItem)) As Boolean

        pDoklady = New List(Of DokladItem)

        If OK = False Then Return False

        Return True

    End Function

    Public Function VratZaDatumDoklady(ByRef pDoklady As List(Of DokladItem), ByVal pDatum As Date) As Boolean

        If pDatum.Date = Now.Date Then

            Return VratDnesneDoklady(pDoklady)

        Else

            pDoklady = New List(Of DokladItem)

            If OK = False Then Return False

            Return True

        End If

    End Function

    Public Function VratDenneUzavierky(ByRef pUzavierky As List(Of DennaUzavierkaItem), ByVal pDatumOd As Date, ByVal pDatumDo As Date) As Boolean

        pUzavierky = New List(Of DennaUzavierkaItem)

        If OK = False Then Return False

        Return True

    End Function

    Public Function DuplikatParagonZobrazit(v1 As Integer, v2 As Integer, v3 As Integer, v4 As Integer) As String
        Return String.Empty
    End Function

    Public Function DuplikatParagonJournal(p_Rok As Integer, p_Mesiac As Integer, p_Den As Integer, p_Cislo As Integer) As Boolean
        Return True
    End Function

    Public Function UlozDokladyPoslednehoObchodnehoDnaDoCsv() As Boolean
        Return True
    End Function

    Public Function DuplikatParagon(Rok As Integer, Mesiac As Integer, Den As Integer, Cislo As Integer) As Boolean
        If Me.OK = False Then Return False

        Dim returnOk As Boolean = PrintDuplicateReceipt()
        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)
        Return returnOk
    End Function

    Public Function HlaseniePolohy(pTyp As Integer, pAdresaUlica As String, pAdresaSupisne As String, pAdresaOrientacne As String, pAdresaMesto As String, pAdresaPSC As String, pGpsLatitude As Single, pGpsLongitude As Single, pEc As String) As Boolean
        Return True
    End Function

    Public Function PoslednaPoloha(ByRef pTyp As Integer, ByRef pAdresaUlica As String, ByRef pAdresaSupisne As String, ByRef pAdresaOrientacne As String, ByRef pAdresaMesto As String, ByRef pAdresaPSC As String, ByRef pGpsLatitude As Single, ByRef pGpsLongitude As Single, ByRef pEc As String) As Boolean
        pTyp = 0
        pAdresaUlica = String.Empty
        pAdresaSupisne = String.Empty
        pAdresaOrientacne = String.Empty
        pAdresaMesto = String.Empty
        pAdresaPSC = String.Empty
        pGpsLatitude = 0
        pGpsLongitude = 0
        pEc = String.Empty
        Return True
    End Function

    ''' <summary>
    ''' Location type 1 maps to an address, 2 to GPS and 3 to a vehicle registration. Other types
    ''' keep "Neznámy typ" with empty text.
    ''' </summary>
    Public Function PoslednaPolohaString(ByRef pTyp As String, ByRef pText As String) As Boolean
        Dim returnOK As Boolean
        Dim pTypInt As Integer
        Dim pAdresaUlica As String = String.Empty
        Dim pAdresaSupisne As String = String.Empty
        Dim pAdresaOrientacne As String = String.Empty
        Dim pAdresaMesto As String = String.Empty
        Dim pAdresaPSC As String = String.Empty
        Dim pEc As String = String.Empty
        Dim pGpsLatitude As Single
        Dim pGpsLongitude As Single

        pTyp = "Neznámy typ"
        pText = String.Empty

        returnOK = PoslednaPoloha(pTypInt, pAdresaUlica, pAdresaSupisne, pAdresaOrientacne, pAdresaMesto, pAdresaPSC, pGpsLatitude, pGpsLongitude, pEc)

        If returnOK Then
            Select Case pTypInt
                Case 1 'poloha adresa
                    pTyp = "Adresa"
                    pText = $"{pAdresaUlica} {pAdresaSupisne} {pAdresaOrientacne} {pAdresaMesto} {pAdresaPSC}"
                Case 2 'poloha gps
                    pTyp = "GPS"
                    pText = $"Latitude: {pGpsLatitude.ToString(Globalization.CultureInfo.InvariantCulture)}, Longitude: {pGpsLongitude.ToString(Globalization.CultureInfo.InvariantCulture)}"
                Case 3 'poloha ec
                    pTyp = "EČ vozidla"
                    pText = pEc
            End Select
        End If

        Return returnOK
    End Function

    ''' <summary>
    ''' Warns about backup battery (type 1) and planned inspection (type 2) requests, and confirms
    ''' each shown request with AffirmInspectionRequest.
    ''' </summary>
    Private Sub ServisnyZasahKontrola()
        Dim blnAktivnaZalozna As Boolean
        If GetInspectionRequest(1, blnAktivnaZalozna) = _NO_ERROR Then
            If blnAktivnaZalozna Then
                MBv("Fiškálna tlačiareň si vyžaduje kontrolu záložnej batérie!", "Prosím volajte servisnú organizáciu.")
                AffirmInspectionRequest(1)
            End If
        End If

        Dim blnAktivnaPlanovana As Boolean
        If GetInspectionRequest(2, blnAktivnaPlanovana) = _NO_ERROR Then
            If blnAktivnaPlanovana Then
                MBv("Fiškálna tlačiareň si vyžaduje plánovanú kontrolu!", "Prosím volajte servisnú organizáciu.")
                AffirmInspectionRequest(2)
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
