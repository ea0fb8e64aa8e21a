Namespace ElcomEKasa
Partial Public Class FM

#Region " Verzia "

    Public Shared ReadOnly Property Verzia() As String
        Get
            Return VerziaFM
        End Get
    End Property

    Public Shared ReadOnly Property VerziaDatum() As String
        Get
            Return VerziaFMDatum
        End Get
    End Property

    Public Shared ReadOnly Property Nazov() As String
        Get
            Return NazovFM
        End Get
    End Property

    ''' <summary>
    ''' Replaces a comma with a dot before converting with the invariant culture, so the result
    ''' does not depend on the current culture. Any conversion failure gives 999.
    ''' </summary>
    Public ReadOnly Property ProtokolNum As Double
        Get
            Try
                Return Convert.ToDouble(Protokol.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return 999
            End Try
        End Get
    End Property

#End Region

#Region " Bloček Posledný "

    ''' <summary>
    ''' These totals return 0 when no document object exists, instead of throwing.
    ''' </summary>
    Public ReadOnly Property ParagonUhradaFaMulti_SumaCelkom As Double
        Get
            If UhradaFaMulti Is Nothing Then
                Return 0
            End If
            Return UhradaFaMulti.SumaCelkom
        End Get
    End Property


    Public ReadOnly Property Paragon_SumaCelkom As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom
        End Get
    End Property


    Public ReadOnly Property Paragon_SumaCelkom_A As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_A
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaCelkom_B As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_B
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaCelkom_C As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_C
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaCelkom_0 As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_0
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaDPH_A As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaDPH_A
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaDPH_B As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaDPH_B
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaDPH_C As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaDPH_C
        End Get
    End Property

    ''' <summary>
    ''' Net amount of group A as total minus VAT; B and C below follow the same rule. Example: 12.00
    ''' total with 2.00 VAT gives 10.00.
    ''' </summary>
    Public ReadOnly Property Paragon_SumaBez_A As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_A - Paragon.SumaDPH_A
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaBez_B As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_B - Paragon.SumaDPH_B
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaBez_C As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_C - Paragon.SumaDPH_C
        End Get
    End Property

    Public ReadOnly Property Paragon_ID As String
        Get
            If Paragon Is Nothing Then
                Return ""
            End If

            Return Paragon.ID
        End Get
    End Property


    ''' <summary>
    ''' False in training mode, so ParagonUzatvorit saves no text copy of training receipts.
    ''' </summary>
    Public ReadOnly Property ParagonUlozitTextovuKopiu As Boolean
        Get
            If TreningovyRezimZapnuty Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' LCDText pads or cuts both display lines to this many characters.
    ''' </summary>
    Public ReadOnly Property LCDPocetZnakov As Integer = 16

#End Region

#Region " Platidlá - Ku koncovému paragónu je pripárovaný konkrétny typ platidla "

    ''' <summary>
    ''' The tender values below are 0 or False when the receipt or its tender object does not exist.
    ''' </summary>
    Public ReadOnly Property Paragon_PlatidlaZostava As Decimal
        Get
            If Paragon?.Platidla Is Nothing Then Return 0

            Return Paragon.Platidla.Zostava
        End Get
    End Property

    Public ReadOnly Property Paragon_PlatidlaVydat As Decimal
        Get
            If Paragon?.Platidla Is Nothing Then Return 0

            Return Paragon.Platidla.Vydavok
        End Get
    End Property

    Public ReadOnly Property Paragon_PlatidlaCelkom As Decimal
        Get
            If Paragon?.Platidla Is Nothing Then Return 0

            Return Paragon.Platidla.Celkom
        End Get
    End Property

    Public ReadOnly Property Paragon_PlatidlaZaokruhlenie As Decimal
        Get
            If Paragon?.Platidla Is Nothing Then Return 0

            Return Paragon.Platidla.Zaokruhlenie
        End Get
    End Property

    Public Sub Paragon_PlatidlaInicializacia(Celkom As Decimal)
        If Paragon?.Platidla Is Nothing Then Return

        Paragon.Platidla.Inicializacia(Celkom)
    End Sub

    Public Sub Paragon_PlatidlaReset()
        If Paragon?.Platidla Is Nothing Then Return

        Paragon.Platidla.Reset()
    End Sub

    Public ReadOnly Property Paragon_PlatidlaPouzite As Boolean
        Get
            If Paragon?.Platidla Is Nothing Then Return False

            Return Paragon.Platidla.Pouzite
        End Get
    End Property

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaZostava As Decimal
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return 0

            Return UhradaFaMulti.Platidla.Zostava
        End Get
    End Property

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaVydat As Decimal
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return 0

            Return UhradaFaMulti.Platidla.Vydavok
        End Get
    End Property

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaCelkom As Decimal
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return 0

            Return UhradaFaMulti.Platidla.Celkom
        End Get
    End Property

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaZaokruhlenie As Decimal
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return 0

            Return UhradaFaMulti.Platidla.Zaokruhlenie
        End Get
    End Property

    Public Sub ParagonUhradaFaMulti_PlatidlaInicializacia(Celkom As Decimal)
        If UhradaFaMulti?.Platidla Is Nothing Then Return

        UhradaFaMulti.Platidla.Inicializacia(Celkom)
    End Sub

    Public Sub ParagonUhradaFaMulti_PlatidlaReset()
        If Me.UhradaFaMulti?.Platidla Is Nothing Then Return

        Me.UhradaFaMulti.Platidla.Reset()
    End Sub

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaPouzite As Boolean
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return False

            Return UhradaFaMulti.Platidla.Pouzite
        End Get
    End Property

    ''' <summary>
    ''' The add methods show an error box and return False when the target document object does not
    ''' exist. Otherwise they return the tender object's own result.
    ''' </summary>
    Public Function ParagonUhradaFaMulti_PlatidlaPridatHotovost(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatHotovost)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatHotovost(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatKarta(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatKarta)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatKarta(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatGastroListok(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatGastroListok)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatGastroListok(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatPoukazka(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatPoukazka)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatPoukazka(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatKupon(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatKupon)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatKupon(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatVydavok(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatVydavok)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatVydavok(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatHotovost(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatHotovost)!")
            Return False
        End If

        Return Paragon.Platidla.PridatHotovost(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatKarta(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatKarta)!")
            Return False
        End If

        Return Paragon.Platidla.PridatKarta(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatGastroListok(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatGastroListok)!")
            Return False
        End If

        Return Paragon.Platidla.PridatGastroListok(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatPoukazka(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatPoukazka)!")
            Return False
        End If

        Return Paragon.Platidla.PridatPoukazka(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatKupon(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatKupon)!")
            Return False
        End If

        Return Paragon.Platidla.PridatKupon(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatVydavok(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (Paragon_PlatidlaPridatVydavok)!")
            Return False
        End If

        Return Paragon.Platidla.PridatVydavok(Ciastka)
    End Function

#End Region

#Region " Konštruktor a voľný objekt "

    ''' <summary>Konštruktor triedy modulu (FM) pre komunikáciu s fiškálnou tlačiarňou Elcom EFox eKasa.</summary>
    ''' <param name="pCestaHDD">Cesta k priečinku DATA.</param>
    ''' <param name="pPort">Číslo COM portu.</param>
    ''' <param name="pPortRychlost">Prenosová rýchlosť COM portu.</param>
    ''' <param name="pLanAdresa">LAN adresa, <c>Nothing</c> ak nepoužíva LAN.</param>
    ''' <param name="pLanPort">LAN port, <c>0</c> ak nepoužíva LAN.</param>
    Public Sub New(ByVal pCestaHDD As String, ByVal pPort As Integer, ByVal pPortRychlost As Integer, ByVal pLanAdresa As String, ByVal pLanPort As Integer)

        If String.IsNullOrEmpty(pCestaHDD) Then Throw New Exception("Cesta HDD nie je zadaná!")
        ' A port of 0 is accepted only together with a LAN address.
        If pPort = 0 AndAlso String.IsNullOrEmpty(pLanAdresa) Then Throw New Exception("COM port alebo LAN adresa nie sú zadané!")

        _CestaHDD = AddBs(pCestaHDD)

        ' LAN is used only when both an address and a port above 0 are given, and the address
        ' becomes "host:port". Otherwise speed 0 selects USB and any other speed selects RS232.
        ' Both use "COM" plus the number, e.g. port 3 gives "COM3".
        If String.IsNullOrEmpty(pLanAdresa) = False AndAlso pLanPort > 0 Then
            _TypSpojenia = eTypKomunikacie.LAN
            _ComPort = String.Empty
            _ComPortRychlost = 0
            _LanAdresa = String.Format("{0}:{1}", pLanAdresa, pLanPort)
        Else
            If pPortRychlost = 0 Then
                _TypSpojenia = eTypKomunikacie.USB
                _ComPort = String.Format("COM{0}", pPort)
                _ComPortRychlost = 0
                _LanAdresa = String.Empty
            Else
                _TypSpojenia = eTypKomunikacie.COM
                _ComPort = String.Format("COM{0}", pPort)
                _ComPortRychlost = pPortRychlost
                _LanAdresa = String.Empty
            End If
        End If
    End Sub

    ''' <summary>
    ''' Must run before the other public methods, which check OK. The steps run in a fixed order.
    ''' Only a failed connection or state read returns False; later problems just show messages.
    ''' </summary>
    Public Function Inicializacia() As Boolean
        Splash.Text($"Štart {Nazov}", 0)
        Dim FiberChDuState As Integer

        ' A failure to switch off power saving is ignored.
        Try
            Uspora.Vypnut()
            Splash.Text("Vypnutie úsporného režimu počítača", 0)
        Catch ex As Exception
        End Try

        Splash.Text("Prebieha spojenie s fiškálnou tlačiarňou", 0)

        If Spojenie() = False Then
            Return False
        End If

        ' OK is set before the state is read, and a later return of False does not clear it.
        _OK = True

        Splash.Text("Načítanie stavu tlačiarne", 0)
        If GetFiscalPrinterState(FiberChDuState) <> _NO_ERROR Then
            MBx($"Nepodarilo sa načítať stav fiškálnej tlačiarne")
            Splash.Schovat()
            Return False
        End If

        ' State 4 means a receipt is being finished, so it is ended. State 1 needs nothing. Every
        ' other state is reset.
        Select Case FiberChDuState
            Case 4 'FP_PS_FISCAL_RECEIPT_ENDING
                EndFiscalReceipt()
            Case 6 'FP_PS_REPORT
                ResetFiscalPrinter()
            Case 1 'FP_PS_MONITOR ok
            Case Else
                ResetFiscalPrinter()
        End Select

        Splash.Text("Načítanie vlastností tlačiarne", 0)

        _SirkaTlace = PocetZnakovNaRiadok()
        _Firmware = VratFirmware()
        _Protokol = VratProtokol()
        _SN = VratSN()

        _DKP = VratDKP()
        _IcDPH = VratIcDPH()
        _ICO = VratICO()
        _DIC = VratDIC()

        _GrafickeLogo = VratPouzitieGrafickehoLoga()
        _MaximalnyPocetPoloziek = VratMaximalnyPocetPoloziek()

        ' Must be set before NacitajDPH, which can only clear it.
        _JeMoznyPredaj = True

        Splash.Text("Načítanie DPH hladín tlačiarne", 0)
        NacitajDPH()

        Splash.Text("Nastavenie vlastností tlačiarne", 0)
        ' Puts the printer into a known configuration: training off, automatic drawer opening off,
        ' transaction ID printing off, and payment entries 1 to 5 as expected.
        EndTraining()
        AutomatickeOtvaranieZasuvky(False)
        TlacTransactionID(False)
        PaymentsRegistration()

        Splash.Text("Kontrola dátumov tlačiarne", 0)
        TestDatumJeRozdiel()

        Splash.Text("Kontrola aktualizácie firmware", 0)
        TestAktualizaciaFirmware()

        Splash.Text("Kontrola servisných zásahov tlačiarne", 0)
        ServisnyZasahKontrola()

        Splash.Text("Kontrola krytu a papiera tlačiarne", 0)

        If TestOtvorenyKryt() Then MBx(ChybaOtvorenyKryt)
        If TestPapierChyba() Then MBx(ChybaPapier)
        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)

        ' Next receipt and closing numbers are loaded last, after all checks.
        NacitajBuduce_ParagonCislo_CisloDU()

        Splash.Text("Inicializácia OK", 0)
        System.Threading.Thread.Sleep(250)
        Splash.Schovat()

        Return True
    End Function

    Private Sub Vypis__Data_Properties()
        Dim navrat As String
        Dim cely As String = String.Empty
        For i = 0 To 100
            navrat = String.Empty
            GetData(i, navrat)
            cely = $"{cely}{vbCrLf}GETDATA {i:000} = ""{navrat}"""
        Next

        For i = 0 To 100
            navrat = String.Empty
            SendCommand("getproperty", i.ToString(), navrat)
            cely = $"{cely}{vbCrLf}GETPROPERTY {i:000} = ""{navrat}"""
        Next

        StrToFile(cely, "d:\eK.txt", False)
    End Sub

    ''' <summary>
    ''' Restores the power settings, then disconnects. A failed disconnect returns False and keeps
    ''' the handle.
    ''' </summary>
    Public Function Destroy() As Boolean
        Try
            Uspora.ObnovitPovodne()
        Catch ex As Exception
        End Try

        If Handle <> 0 AndAlso _EFox_Disconnect(Handle) <> 0 Then Return False
        _Handle = 0

        Return True
    End Function

#End Region

End Class
End Namespace
