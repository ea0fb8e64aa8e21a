Imports System.Globalization
Imports System.Text

Namespace ElcomEKasa

    Public Class Paragon

#Region " Variables & Properties "

        Private _Hlavicka As String
        ''' <summary>
        ''' Text hlavičky paragonu
        ''' </summary>
        Public Property Hlavicka As String
            Get
                ' A header that was never set or is empty reads as an empty string. Otherwise only
                ' CR and LF are trimmed from both ends, and spaces are kept.
                If String.IsNullOrEmpty(Me._Hlavicka) Then Return String.Empty
                Return Me._Hlavicka.Trim(ControlChars.CrLf.ToCharArray)
            End Get
            Set(ByVal value As String)
                Me._Hlavicka = value
            End Set
        End Property

        Private _Pata As String
        ''' <summary>
        ''' Text päty paragonu
        ''' </summary>
        Public Property Pata As String
            Get
                If String.IsNullOrEmpty(Me._Pata) Then Return String.Empty
                Return Me._Pata.Trim(ControlChars.CrLf.ToCharArray)
            End Get
            Set(ByVal value As String)
                Me._Pata = value
            End Set
        End Property

        Private _Predavac As String
        ''' <summary>
        ''' Text predavaču paragonu
        ''' </summary>
        Public Property Predavac As String
            Get
                Return Me._Predavac
            End Get
            Set(ByVal value As String)
                Me._Predavac = value
            End Set
        End Property

        Private _Platidla As Platidla
        ''' <summary>
        ''' Pole pre platidlá, ktorými bolo zaplatené (prijaté) za tovar
        ''' </summary>
        Public ReadOnly Property Platidla As Platidla
            Get
                ' Created on first access, so this property never returns Nothing.
                If Me._Platidla Is Nothing Then Me._Platidla = New Platidla
                Return Me._Platidla
            End Get
        End Property

        ''' <summary>
        ''' Polozka is a Structure, so items read from this list are copies and must be replaced in
        ''' the list to change them. Totals are recalculated only by PolozkaPridat and ObnovZDisku,
        ''' so editing Obsah directly leaves the sums stale until the next add or load.
        ''' </summary>
        Private _Obsah As List(Of Paragon.Polozka) = Nothing
        ''' <summary>
        ''' Pole tovarov na fiskálnom doklade
        ''' </summary>
        Public ReadOnly Property Obsah As List(Of Paragon.Polozka)
            Get
                Return Me._Obsah
            End Get
        End Property

        ''' <summary>
        ''' Fiskálny modul
        ''' </summary>
        Private ReadOnly Property Fisc As FM
            Get
                Return Me._fisc
            End Get
        End Property
        Private _fisc As FM

        ''' <summary>
        ''' ID dokladu, ktoré priradí fiskál po jeho uzatvorení
        ''' </summary>
        Public ReadOnly Property ID As String
            Get
                Return Me._ID
            End Get
        End Property
        Private _ID As String = ""

        ''' <summary>
        ''' Výsledná suma dokladu
        ''' </summary>
        Public ReadOnly Property SumaCelkom As Decimal
            Get
                Return Me._SumaCelkom
            End Get
        End Property
        Private _SumaCelkom As Decimal = 0

        ''' <summary>
        ''' Čiastka za sadzbu DPH = A (vrátane prirážok a odpočítaných položiek)
        ''' </summary>
        ''' <remarks>
        ''' Táto hodnota obsahuje čiastku so sadzbou DPH v %A.
        ''' </remarks>
        Public ReadOnly Property SumaCelkom_A As Decimal
            Get
                Return Me._SumaCelkom_A
            End Get
        End Property
        Private _SumaCelkom_A As Decimal = 0

        ''' <summary>
        ''' Čiastka za sadzbu DPH = B (vrátane prirážok a odpočítaných položiek)
        ''' </summary>
        ''' <remarks>
        ''' Táto hodnota obsahuje čiastku so sadzbou DPH v %B.
        ''' </remarks>
        Public ReadOnly Property SumaCelkom_B As Decimal
            Get
                Return Me._SumaCelkom_B
            End Get
        End Property
        Private _SumaCelkom_B As Decimal = 0

        ''' <summary>
        ''' Čiastka za sadzbu DPH = C (vrátane prirážok a odpočítaných položiek)
        ''' </summary>
        ''' <remarks>
        ''' Táto hodnota obsahuje čiastku so sadzbou DPH v %C.
        ''' </remarks>
        Public ReadOnly Property SumaCelkom_C As Decimal
            Get
                Return Me._SumaCelkom_C
            End Get
        End Property
        Private _SumaCelkom_C As Decimal = 0

        ''' <summary>
        ''' Čiastka za sadzbu DPH = 0 (vrátane prirážok a odpočítaných položiek)
        ''' </summary>
        ''' <remarks>
        ''' Táto hodnota obsahuje čiastku bez DPH (konkrétne čiastka so sadzbou DPH v %0 a %4).
        ''' </remarks>
        Public ReadOnly Property SumaCelkom_0 As Decimal
            Get
                Return Me._SumaCelkom_0
            End Get
        End Property
        Private _SumaCelkom_0 As Decimal = 0

        ''' <summary>
        ''' Výsledná DPH k sadzbe %A
        ''' </summary>
        ''' <remarks>
        ''' Táto hodnota obsahuje už vypočítanú sumu DPH k čiastke so sadzbou %A.
        ''' </remarks>
        Public ReadOnly Property SumaDPH_A As Decimal
            Get
                Return Me._SumaDPH_A
            End Get
        End Property
        Private _SumaDPH_A As Decimal = 0

        ''' <summary>
        ''' Výsledná DPH k sadzbe %B
        ''' </summary>
        ''' <remarks>
        ''' Táto hodnota obsahuje už vypočítanú sumu DPH k čiastke so sadzbou %B.
        ''' </remarks>
        Public ReadOnly Property SumaDPH_B As Decimal
            Get
                Return Me._SumaDPH_B
            End Get
        End Property
        Private _SumaDPH_B As Decimal = 0

        ''' <summary>
        ''' Výsledná DPH k sadzbe %C
        ''' </summary>
        ''' <remarks>
        ''' Táto hodnota obsahuje už vypočítanú sumu DPH k čiastke so sadzbou %C.
        ''' </remarks>
        Public ReadOnly Property SumaDPH_C As Decimal
            Get
                Return Me._SumaDPH_C
            End Get
        End Property
        Private _SumaDPH_C As Decimal = 0

        ''' <summary>
        ''' Počet položiek v doklade.
        ''' </summary>
        ''' <remarks>
        ''' Táto hodnota obsahuje počet tých položiek, ktoré sú v doklade aktuálne prítomné.
        ''' Počet obsahuje aj stornované položky.
        ''' </remarks>
        Public ReadOnly Property PolozkyPocet As Integer
            Get
                Return Me.Obsah.Count
            End Get
        End Property

#End Region

#Region " Structures "

        ''' <summary>
        ''' One receipt line. Cena holds the already rounded line price, and SadzbaDPH holds the
        ''' rate code as text: A, B, C, 0 or 4.
        ''' </summary>
        Structure Polozka
            ' Číslo konkrétnej položky aktuálne otvoreného dokladu, ktoré určuje jej pozíciu v doklade.
            Public IDPolozky As String
            ' Názov položky (sortimentu).
            Public Nazov As String
            ' Množstvo sortimentu, ktorého cena je uvedená v políčku JednotkovaCena, m.j. sa uvádza v políčku NazovMnozstva.
            Public Mnozstvo As Decimal
            ' Jednotková cena sortimentu v danej položke.
            Public JednotkovaCena As Decimal
            ' Výsledná cena položky, ktorá už obsahuje mnozstvo (Mnozstvo * JednotkovaCena).
            Public Cena As Decimal
            ' Sadzba DPH ku uvedenej položke.
            Public SadzbaDPH As String
            ' Názov pre množstvo v danej položke.
            Public NazovMnozstva As String
            ' Poznámka pripadne nazov ADS zlavy.
            Public Poznamka As String
            ' Idecko helperu pri vratke, alebo zrusene polozky. Podla toho sa vyhlada a zrusi konkretna polozka.
            Public ReferenciaVratenie As String
            ' Typ položky
            Public Typ As ePolozkaTyp
        End Structure

#End Region

#Region " Methods "

        ''' <summary>
        ''' Zaokrúhľovací algoritmus pre kontrolu sumy dane s zaokrúhlením daňovej povinnosti.
        ''' </summary>
        ''' <param name="Hodnota">Kladná alebo záporná suma pre výpočet zaokrúhlenia.</param>
        ''' <remarks>
        ''' Zaokrúhlovací algoritmus funguje nasledovne (dôležité pri vratkách a vratných obaloch):
        ''' <list type="bullet">
        ''' <item>Ak je suma kladná, tak funkcia vráti 2 desatinné miesta toho čísla.</item>
        ''' <item>Ak je suma záporná, tak funkcia vráti 2 desatinné miesta toho čísla znegované (+ > -).</item>
        ''' </list>
        ''' </remarks>
        Private Function DPHZaokruhli(ByVal Hodnota As Decimal) As Decimal
            ' Rounds the magnitude and then restores the sign. A return therefore gets exactly the
            ' negated VAT of the matching sale, whatever midpoint rule Ostatne.Round uses.
            Dim Vysledok As Decimal = Ostatne.Round(Math.Abs(Hodnota), 2)
            If Hodnota < 0 Then
                Vysledok *= -1
            End If
            Return Vysledok
        End Function

        ''' <summary>
        ''' Vypočíta čiastku s DPH v znení z hora (DPH je v sume už obsiahnuté).
        ''' </summary>
        ''' <param name="Hodnota">Hodnota pre ktorú sa počíta DPH (môže byť aj záporná suma).</param>
        ''' <param name="DPH">Hodnota sadzby DPH.</param>
        Private Function DPHZHoraPocitaj(ByVal Hodnota As Decimal, ByVal DPH As Decimal) As Decimal
            If DPH = 0 Then Return 0
            ' Extracts VAT already contained in a gross amount. For example, 12.00 at rate 20
            ' gives 12 × 20 / 120 = 2.00.
            Return DPHZaokruhli(Hodnota * (DPH / (100 + DPH)))
        End Function

        ''' <summary>
        ''' Vypočíta čiastku s DPH v znení z dola (DPH sa k hodnote pridáva nakoľko tam nie je zarátaná).
        ''' </summary>
        ''' <param name="Hodnota">Hodnota bez DPH pre ktorú sa počíta DPH (môže byť aj záporná suma).</param>
        ''' <param name="DPH">Hodnota sadzby DPH.</param>
        Private Function DPHZDolaPocitaj(ByVal Hodnota As Decimal, ByVal DPH As Decimal) As Decimal
            If DPH = 0 Then Return 0
            ' Adds VAT on top of a net amount. For example, 10.00 at rate 20 gives 10 × 20 / 100 =
            ' 2.00.
            Return DPHZaokruhli(Hodnota * (DPH / 100))
        End Function

        ''' <summary>
        ''' Slúži na prepočítavanie súm a výpočet DPH.
        ''' </summary>
        Private Sub SumaPocitaj()
            ' Vynulovanie všetkých súm pre finálny prepočet.
            Me._SumaCelkom = 0
            ' All totals are reset first because this runs after every added item and after
            ' loading. Without the reset, each call would add the whole receipt again.
            Me._SumaCelkom_A = 0
            Me._SumaCelkom_B = 0
            Me._SumaCelkom_C = 0
            Me._SumaCelkom_0 = 0
            Me._SumaDPH_A = 0
            Me._SumaDPH_B = 0
            Me._SumaDPH_C = 0

            ' Prechod jednotlivými položkami paragonu pre výpočet súm.
            For Each Polozka As Paragon.Polozka In Me.Obsah
                ' Súčet hodnôt pre sadzby A, B, C a 0
                Select Case Polozka.SadzbaDPH
                    ' Normalna and Prirazka add their Cena, and every other type subtracts it.
                    ' Cena is therefore expected to be a positive amount for storno, discount and
                    ' return items too.
                    Case "A"
                        Select Case Polozka.Typ
                            Case ePolozkaTyp.Normalna, ePolozkaTyp.Prirazka
                                Me._SumaCelkom_A += Polozka.Cena
                            Case Else
                                Me._SumaCelkom_A -= Polozka.Cena
                        End Select

                    Case "B"
                        Select Case Polozka.Typ
                            Case ePolozkaTyp.Normalna, ePolozkaTyp.Prirazka
                                Me._SumaCelkom_B += Polozka.Cena
                            Case Else
                                Me._SumaCelkom_B -= Polozka.Cena
                        End Select

                    Case "C"
                        Select Case Polozka.Typ
                            Case ePolozkaTyp.Normalna, ePolozkaTyp.Prirazka
                                Me._SumaCelkom_C += Polozka.Cena
                            Case Else
                                Me._SumaCelkom_C -= Polozka.Cena
                        End Select

                    ' Rate code "4" (returnable packaging) counts in the zero-rate total by the
                    ' same rule as "0". Codes other than A, B, C, 0 and 4 contribute to no total.
                    Case "0", "4"
                        Select Case Polozka.Typ
                            Case ePolozkaTyp.Normalna, ePolozkaTyp.Prirazka
                                Me._SumaCelkom_0 += Polozka.Cena
                            Case Else
                                Me._SumaCelkom_0 -= Polozka.Cena
                        End Select
                End Select
            Next

            ' Zaokrúhľovací algoritmus pre sumy :-)
            Me._SumaCelkom_A = Math.Round(Me._SumaCelkom_A, 6, MidpointRounding.AwayFromZero)
            ' Rate totals are kept to 6 places. VAT is then computed from these values, so the
            ' order of rounding and VAT calculation matters.
            Me._SumaCelkom_B = Math.Round(Me._SumaCelkom_B, 6, MidpointRounding.AwayFromZero)
            Me._SumaCelkom_C = Math.Round(Me._SumaCelkom_C, 6, MidpointRounding.AwayFromZero)
            Me._SumaCelkom_0 = Math.Round(Me._SumaCelkom_0, 6, MidpointRounding.AwayFromZero)


            ' DPH - výpočet DPH pre jednotlivé sadzby.
            ' *** Ak je nastavené DPH z hora, tak sa DPH vypočíta z ceny, ktorá ho už obsahuje.
            ' *** Ak je nastavené DPH z dola, tak sa DPH vypočíta ako percento z ceny.
            If Me.Fisc.DPH_ZHora Then
                ' Only rates A, B and C get VAT. The zero-rate total enters SumaCelkom without
                ' any.
                Me._SumaDPH_A = DPHZHoraPocitaj(Me._SumaCelkom_A, Me.Fisc.DPH_A)
                Me._SumaDPH_B = DPHZHoraPocitaj(Me._SumaCelkom_B, Me.Fisc.DPH_B)
                Me._SumaDPH_C = DPHZHoraPocitaj(Me._SumaCelkom_C, Me.Fisc.DPH_C)
            Else
                Me._SumaDPH_A = DPHZDolaPocitaj(Me._SumaCelkom_A, Me.Fisc.DPH_A)
                Me._SumaDPH_B = DPHZDolaPocitaj(Me._SumaCelkom_B, Me.Fisc.DPH_B)
                Me._SumaDPH_C = DPHZDolaPocitaj(Me._SumaCelkom_C, Me.Fisc.DPH_C)
            End If
            ' Zaokrúhľovací algoritmus pre sumy :-)
            Me._SumaDPH_A = Math.Round(Me._SumaDPH_A, 6, MidpointRounding.AwayFromZero)
            Me._SumaDPH_B = Math.Round(Me._SumaDPH_B, 6, MidpointRounding.AwayFromZero)
            Me._SumaDPH_C = Math.Round(Me._SumaDPH_C, 6, MidpointRounding.AwayFromZero)

            ' Súčet všetkých súm na konci.
            Me._SumaCelkom = Me._SumaCelkom_A + Me._SumaCelkom_B + Me._SumaCelkom_C + Me._SumaCelkom_0
            Me._SumaCelkom = Math.Round(Me._SumaCelkom, 6, MidpointRounding.AwayFromZero)


            ' Copies the rounded total into the fiscal module after every recalculation, so it
            ' always matches the latest state of this receipt.
            Me.Fisc._ParagonPosledny_SumaCelkom = Me.SumaCelkom
        End Sub

        ''' <summary>
        ''' Slúži na kódovanie editačného čísla dokladovej položky do konkrétneho radu čísiel kompatibilnom s ELCOM.
        ''' </summary>
        ''' <param name="Idecko">Retazec, ktory treba prekodovat.</param>
        ''' <remarks>
        ''' Formát Idecka: 111|111|111|111
        ''' </remarks>
        Private Function EncodeID(ByVal Idecko As String) As String
            Dim Vysledok As String = ""
            For Each Znak As Char In Idecko
                ' Each character becomes its three-digit Asc code, so "1|2" is stored as
                ' 049124050. This keeps the '|' separators of a return reference out of the CSV
                ' text.
                Vysledok += Asc(Znak).ToString("D3")
            Next
            Return Vysledok
        End Function

        ''' <summary>
        ''' Slúži na dekódovanie editačného čísla dokladovej položky z kompatibilného radu čísiel kompatibilného s ELCOM.
        ''' </summary>
        ''' <param name="Idecko">Retazec, ktory treba prekodovat.</param>
        ''' <remarks>
        ''' Formát Idecka: 111|111|111|111
        ''' </remarks>
        Private Function DecodeID(ByVal Idecko As String) As String
            Dim Vysledok As String = ""
            ' * 3 pocet znakov
            For Znak As Integer = 0 To Idecko.Length - 1 Step 3
                ' Reads fixed three-digit groups, so the stored value must have a length divisible
                ' by 3. Otherwise Substring throws on the last group.
                Vysledok += Chr(Idecko.Substring(Znak, 3))
            Next
            Return Vysledok
        End Function


        ''' <summary>
        ''' Z daneho riadku vráti pole na danej pozícii (ošetrené aj orezanie úvodzoviek z poľa).
        ''' </summary>
        ''' <remarks>
        ''' Podporuje iba jeden Riadok zapísanej položky "14|15657878...";a.
        ''' </remarks>
        Private Function VratPole(ByVal Riadok As String, ByVal Poradie As Integer) As String
            Dim Vysledok As String = ""
            ' ošetrenie na rušenie úvodzoviek okolo poľa.
            ' Fields are split only at a semicolon between two quotes, so a semicolon inside a
            ' name or note stays in its field.
            Vysledok = RegularExpressions.Regex.Split(Riadok, "(?<="");(?="")")(Poradie)
            ' Drops the first and last character, which are the quotes written by UlozNaDisk. For
            ' example, "5" (three characters) gives 5. A field of two characters or fewer, such as
            ' the empty "", gives an empty string.
            If Vysledok.Length > 2 Then
                Vysledok = Vysledok.Substring(1, Vysledok.Length - 2)
            Else
                Vysledok = ""
            End If
            Return Vysledok
        End Function

        ''' <summary>
        ''' Konštruktor pre novú inštanciu triedy.
        ''' </summary>
        Public Sub New(ByVal ID As String, ByVal Fiscal As FM)
            Me._ID = ID
            Me._fisc = Fiscal
            Me._Obsah = New List(Of Paragon.Polozka)
        End Sub

        ''' <summary>
        ''' Pridá novú položku (tovar) do paragonu.
        ''' </summary>
        ''' <param name="ID">Pozičné číslo položky v registračnej pokladni (odpovedá jej vnútornému ID).</param>
        ''' <param name="Nazov">Text, ktorý sa zobrazí na doklade v položke.</param>
        ''' <param name="Mnozstvo">Kladné množstvo tovaru (môže byť číselná alebo desatinná hodnota).</param>
        ''' <param name="JednotkovaCena">Jednotková cena tovaru (v €) na fiskálnom doklade.</param>
        ''' <param name="DPH">Kód označujúci typ DPH pre položky paragonu (A=1. Sadzba, 0=Oslobodené).</param>
        ''' <param name="MJ">Voľný text, ktorý vypisuje pred množstvom na doklade (najčastejšie "ks, kg, balenie, servis,...").</param>
        ''' <param name="Poznamka">Vypisuje ako doplnkový text k tovaru (napr.: SN, čiarový kód, ...) v texte položky.</param>
        ''' <param name="Referencia">Helper info. Pri vratke format: 999|999|999|999 v ELCOM. Pri storne vypisuje aká položka sa stornovala.</param>
        ''' <param name="Typ">Definuje typ položky v paragone.</param>
        Public Sub PolozkaPridat(ByVal ID As String, ByVal Nazov As String, ByVal Mnozstvo As Decimal, ByVal JednotkovaCena As Decimal,
                                 ByVal DPH As String, ByVal MJ As String, ByVal Poznamka As String, ByVal Referencia As String, ByVal Typ As ePolozkaTyp)
            Dim Polozka = New Paragon.Polozka
            Polozka.IDPolozky = ID
            Polozka.Nazov = Nazov
            Polozka.Mnozstvo = Mnozstvo
            ' Cena stores JednotkovaCena × Mnozstvo rounded to 2 places. For example, 1.5 × 2.99 =
            ' 4.485 is rounded before storing, so totals and the CSV use the rounded price, not
            ' the raw product.
            Polozka.Cena = Ostatne.Round((JednotkovaCena * Mnozstvo), 2)
            Polozka.JednotkovaCena = JednotkovaCena
            Polozka.SadzbaDPH = DPH
            Polozka.NazovMnozstva = MJ
            Polozka.Poznamka = Poznamka
            Polozka.ReferenciaVratenie = Referencia
            Polozka.Typ = Typ
            Me.Obsah.Add(Polozka)

            ' Totals are recalculated after each addition, so the Suma properties are current as
            ' soon as an item is added.
            Me.SumaPocitaj()
        End Sub

        ''' <summary>
        ''' Uzatvorí doklad.
        ''' </summary>
        ''' <param name="Hlavicka">Definuje text hlavičky na doklade (môže byť v tvare Multiline textu).</param>
        ''' <param name="Pata">Definuje text päty na doklade (môže byť v tvare Multiline textu).</param>
        ''' <param name="Predavac">Definuje text predajcu ohľadom tohto dokladu (oddelené čiarkou, bodkočiarkou).</param>
        ''' <param name="SumaPlatby">Definuje sumu ktorou sa bude uzatvárať doklad.</param>
        ''' <param name="SposobPlatby">Definuje spôsob platby pri uzatváraní dokladu.</param>
        Public Function ParagonUzatvorit(ByVal Hlavicka As String, ByVal Pata As String, ByVal Predavac As String, ByVal SumaPlatby As Decimal, ByVal SposobPlatby As String) As String
            Me.Hlavicka = Hlavicka
            Me.Pata = Pata
            Me.Predavac = Predavac
            Return Me.ID
        End Function


        ''' <summary>
        ''' Uloží zoznam položiek paragonu do *.csv na základe aktuálneho obsahu (rovnaký formát ako ELCOM kópie).
        ''' </summary>
        ''' <param name="CisloDU">Vyplní do záhlavia CSV číslo daňového úseku.</param>
        ''' <param name="CisloParagon">Vyplní do záhlavia CSV číslo dokladu.</param>
        Public Sub UlozNaDisk(ByVal CisloDU As Integer, ByVal CisloParagon As Integer)
            Dim Vysledok As String = ""

            ' CestaHDD is concatenated directly and must end with a backslash. For example, DU 7
            ' and receipt 42 give Journal\0007\0042.csv.
            Dim FileInfo As New IO.FileInfo($"{Me.Fisc.CestaHDD}Journal\{CisloDU:0000}\{CisloParagon:0000}.csv")

            ' Prejdenie všetkými položkami paragonu.
            For Each Polozka As Paragon.Polozka In Me.Obsah
                ' Every row repeats the receipt ID. On load, the ID taken from the last row is the
                ' one kept.
                Vysledok &= $"""{Me.ID}"";" ' Reťazec ID Paragonu
                Vysledok &= $"""{EncodeID(Polozka.IDPolozky)}"";" ' Reťazec pozičného ID položky v pokladni
                ' Typ is written as the enum member name, and ObnovZDisku matches these names.
                ' Renaming an enum member makes older files load that item with the enum's default
                ' value.
                Vysledok &= $"""{Polozka.Typ}"";" ' Reťazec typu položky v doklade
                Vysledok &= $"""{Polozka.Nazov}"";" ' Reťazec definujúci názov položky zobrazovaný v doklade.
                ' Numbers use the invariant culture and fixed decimals: 3 for quantity, 4 for unit
                ' price, 2 for price. ObnovZDisku parses them back with the same culture, so a
                ' change here must be mirrored there.
                Vysledok &= $"""{Polozka.Mnozstvo.ToString("F3", CultureInfo.InvariantCulture)}"";" ' Decimalna Hodnota predavaneho mnozstva.
                Vysledok &= $"""{Polozka.NazovMnozstva}"";" ' Reťazec definujúci názov MJ zobrazovaný v doklade.
                Vysledok &= $"""{Polozka.JednotkovaCena.ToString("F4", CultureInfo.InvariantCulture)}"";" ' Decimalna Hodnota jednotkovej ceny.
                Vysledok &= $"""{Polozka.SadzbaDPH}"";" ' Reťazec zadanej sadzby DPH ku položke.
                Vysledok &= $"""{Polozka.Cena.ToString("F2", CultureInfo.InvariantCulture)}"";" ' Decimalna Hodnota celkovej ceny položky.
                Vysledok &= $"""{Polozka.Poznamka}"""
                Vysledok &= ControlChars.CrLf
            Next

            ' Vyskúšam či existuje adresár pre uloženie JOURNAL dát
            Dim ErrAdr As Boolean = False
            ' If the directory cannot be created, a message says so and nothing is written.
            If My.Computer.FileSystem.DirectoryExists(FileInfo.DirectoryName) = False Then
                Try
                    My.Computer.FileSystem.CreateDirectory(FileInfo.DirectoryName)
                Catch exx As Exception
                    ErrAdr = True
                    MessageBox.Show("Nie je možné vytvoriť adresár: """ & FileInfo.DirectoryName & """!" &
                                    vbNewLine & vbNewLine & exx.Message, "Pozor", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End Try
            End If
            If ErrAdr = False Then Ostatne.StrToFile(Vysledok, FileInfo.FullName, False)
        End Sub


        ''' <summary>
        ''' Prečíta z disku požadovaný paragón.
        ''' </summary>
        Public Function ObnovZDisku(ByVal CisloDU As Integer, ByVal CisloParagon As Integer) As Boolean
            Dim Vysledok As Boolean = True
            Dim FileInfo As New IO.FileInfo($"{Me.Fisc.CestaHDD}Journal\{CisloDU:0000}\{CisloParagon:0000}.csv")
            ' kontrola či existuje dokument ktorý má byť prečítaný
            If FileInfo.Exists = False Then Return False
            ' Only a missing file or a read failure returns False. Until then, the current
            ' contents are left untouched.
            Dim Polozka As Paragon.Polozka
            Dim ErrCitaj As Boolean = False
            Dim PrecitajCSV As String = ""
            Dim ID_Paragon As String = ""
            ' prečítanie súboru do reťazca
            Try
                PrecitajCSV = My.Computer.FileSystem.ReadAllText(FileInfo.FullName, System.Text.Encoding.GetEncoding(1250))
            Catch ex As Exception
                ErrCitaj = True
            End Try
            If ErrCitaj Then Return False
            ' príprava naplnenia objektov
            ' The old list is replaced by a new one, not cleared. References to the previous Obsah
            ' list held elsewhere do not see the loaded items.
            Me._Obsah = New List(Of Paragon.Polozka)
            ' Rows are written ending in CrLf, so splitting on CR leaves a leading LF on every row
            ' after the first. The next line strips it, and the empty piece after the last CrLf is
            ' skipped.
            For Each Line As String In PrecitajCSV.Split(vbCr)
                Line = Line.Replace(vbCr, "").Replace(vbLf, "")
                If String.IsNullOrEmpty(Line) = False Then
                    ID_Paragon = Me.VratPole(Line, 0)
                    ' Resets every field of the reused structure so that no value from the
                    ' previous row carries over. This also covers a Typ name that matches no case.
                    Polozka = Nothing
                    Polozka.IDPolozky = DecodeID(Me.VratPole(Line, 1))

                    Select Case Me.VratPole(Line, 2)
                        Case ePolozkaTyp.Normalna.ToString : Polozka.Typ = ePolozkaTyp.Normalna
                        Case ePolozkaTyp.Storno.ToString : Polozka.Typ = ePolozkaTyp.Storno
                        Case ePolozkaTyp.Zaporna.ToString : Polozka.Typ = ePolozkaTyp.Zaporna
                        Case ePolozkaTyp.Zlava.ToString : Polozka.Typ = ePolozkaTyp.Zlava
                        Case ePolozkaTyp.Prirazka.ToString : Polozka.Typ = ePolozkaTyp.Prirazka
                        Case ePolozkaTyp.VratnyObal.ToString : Polozka.Typ = ePolozkaTyp.VratnyObal
                        Case ePolozkaTyp.OpravaPriBlokovani.ToString : Polozka.Typ = ePolozkaTyp.OpravaPriBlokovani
                    End Select

                    Polozka.Nazov = Me.VratPole(Line, 3)
                    ' Convert.ToDecimal is not inside the Try above, so a malformed number in the
                    ' file propagates out of this method as an exception.
                    Polozka.Mnozstvo = Convert.ToDecimal(Me.VratPole(Line, 4), System.Globalization.CultureInfo.InvariantCulture)
                    Polozka.NazovMnozstva = Me.VratPole(Line, 5)
                    Polozka.JednotkovaCena = Convert.ToDecimal(Me.VratPole(Line, 6), System.Globalization.CultureInfo.InvariantCulture)
                    Polozka.SadzbaDPH = Me.VratPole(Line, 7)
                    Polozka.Cena = Convert.ToDecimal(Me.VratPole(Line, 8), System.Globalization.CultureInfo.InvariantCulture)
                    Polozka.Poznamka = Me.VratPole(Line, 9)


                    Me.Obsah.Add(Polozka)
                End If
            Next
            ' An empty file leaves the ID as "" and Obsah empty, with all totals recalculated to
            ' 0.
            Me._ID = ID_Paragon
            ' Totals are rebuilt from the loaded items rather than read from the file. Each item's
            ' Cena is taken as stored, not recomputed from quantity and unit price.
            Me.SumaPocitaj()

            Return Vysledok
        End Function
#End Region

    End Class

End Namespace
