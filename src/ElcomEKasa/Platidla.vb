' Records the tenders paid against one receipt total and derives the payable total, rounding
' difference, change and amount still due. Inicializacia must run first, because Pridat rejects
' entries until it has. Each public Pridat wrapper appends a numbered Platidlo, and Prepocet then
' recomputes every derived value from the whole list. Reset empties the list but keeps the receipt
' total and the initialized flag.
Namespace ElcomEKasa
Public Class Platidla

    Public Enum eTypPlatidla
        Nedefinovane = 0
        Hotovost = 1
        Karta = 2
        GastroListok = 3
        Poukazka = 4
        Kupon = 5
    End Enum

    Public Enum eDruhPlatidla
        Normalna = 0
        Vydavok = 1
    End Enum

    Public Class Platidlo

        Public Poradie As Integer
        Public Typ As eTypPlatidla
        Public Druh As eDruhPlatidla
        Public Ciastka As Decimal
        ''' <summary>
        ''' Cash amounts pass through Ostatne.RoundNaPatCentov here; every other type copies Ciastka
        ''' unchanged.
        ''' </summary>
        Public CiastkaNaPatCentov As Decimal

        Public Sub New()

        End Sub

    End Class

    Private BolaInicializacia As Boolean

    Private _ParagonCelkom As Decimal
    Private ReadOnly Property ParagonCelkom As Decimal
        Get
            Return _ParagonCelkom
        End Get
    End Property
#Disable Warning IDE1006 ' Benennungsstile
    Private _Zoznam As List(Of Platidlo)
#Enable Warning IDE1006 ' Benennungsstile
    Public ReadOnly Property Zoznam As List(Of Platidlo)
        Get
            Return _Zoznam
        End Get
    End Property

    Private _Celkom As Decimal
    Private _Zostava As Decimal
    Private _Vydavok As Decimal
    Private _Zaokruhlenie As Decimal

    Public ReadOnly Property Celkom As Decimal
        Get
            Return _Celkom
        End Get
    End Property

    Public ReadOnly Property Zostava As Decimal
        Get
            Return _Zostava
        End Get
    End Property

    Public ReadOnly Property Vydavok As Decimal
        Get
            Return _Vydavok
        End Get
    End Property

    Public ReadOnly Property Zaokruhlenie As Decimal
        Get
            Return _Zaokruhlenie
        End Get
    End Property

    Public ReadOnly Property Pouzite As Boolean
        Get
            Return Zoznam.Count > 0
        End Get
    End Property

    Public ReadOnly Property JeZaokruhlenie As Boolean
        Get
            Return (Zaokruhlenie <> 0)
        End Get
    End Property

    ''' <summary>
    ''' Sums CiastkaNaPatCentov over all entries, including Vydavok entries, so it can disagree with
    ''' the sums Prepocet uses.
    ''' </summary>
    Public ReadOnly Property JeSucetOK As Boolean
        Get
            Return Zoznam.Sum(Function(x) x.CiastkaNaPatCentov) >= Celkom
        End Get
    End Property

    Private ReadOnly Property Zaporny As Boolean
        Get
            Return (ParagonCelkom < 0)
        End Get
    End Property

    Public Sub New()
        Reset()
    End Sub

    Private Sub Prepocet()

        _Celkom = Nothing
        _Zaokruhlenie = Nothing
        _Vydavok = Nothing
        _Zostava = Nothing

        Dim _SumaHotovostNormalnaNaPatCentov = (Zoznam.Where(Function(pl) (pl.Typ = eTypPlatidla.Hotovost AndAlso pl.Druh = eDruhPlatidla.Normalna)).Select(Function(pl) pl.CiastkaNaPatCentov).Sum())
        ' Non-cash tenders count with their raw Ciastka whatever their Druh. Cash entries of Druh
        ' Vydavok fall into neither sum, so they never affect the results.
        Dim _SumaIneNormalny = (Zoznam.Where(Function(pl) (pl.Typ <> eTypPlatidla.Hotovost)).Select(Function(pl) pl.Ciastka).Sum())

        ' True when the first normal cash entry holds the highest Poradie, meaning cash was added
        ' last. On an empty list FirstOrDefault gives 0, which equals Count 0, so after a Reset on
        ' an initialized instance this is also true.
        Dim _JePoslednyVklad = (Zoznam.Where(Function(pl) (pl.Typ = eTypPlatidla.Hotovost AndAlso pl.Druh = eDruhPlatidla.Normalna)).Select(Function(pl) pl.Poradie).FirstOrDefault() = Zoznam.Count) And BolaInicializacia

        ' Only the part not covered by other tenders is rounded. For example, with ParagonCelkom
        ' 10.02 and a 5.00 card entry, 5.02 goes through RoundNaPatCentov and 5.00 is added back
        ' unchanged.
        Me._Celkom = If(_JePoslednyVklad, Ostatne.RoundNaPatCentov(ParagonCelkom - _SumaIneNormalny) + _SumaIneNormalny, ParagonCelkom)
        Me._Zaokruhlenie = Me.Celkom - ParagonCelkom

        ' For a positive total, overpayment becomes Vydavok and underpayment becomes Zostava,
        ' measured from the unrounded ParagonCelkom. For example, total 10.00 with one 12.00 card
        ' entry gives Celkom 10.00 and Vydavok 2.00.
        If Not (Zaporny) Then

            If _SumaHotovostNormalnaNaPatCentov + _SumaIneNormalny > Celkom Then Me._Vydavok = _SumaHotovostNormalnaNaPatCentov + _SumaIneNormalny - Celkom
            If _SumaHotovostNormalnaNaPatCentov + _SumaIneNormalny < Celkom Then Me._Zostava = ParagonCelkom - (_SumaHotovostNormalnaNaPatCentov + _SumaIneNormalny)

        Else

            ' For a negative total the comparisons flip. Total -10.00 with a -12.00 card entry
            ' gives Vydavok -2.00; with a -8.00 entry it gives Zostava -2.00.
            If _SumaHotovostNormalnaNaPatCentov + _SumaIneNormalny < Celkom Then Me._Vydavok = _SumaHotovostNormalnaNaPatCentov + _SumaIneNormalny - Celkom
            If _SumaHotovostNormalnaNaPatCentov + _SumaIneNormalny > Celkom Then Me._Zostava = ParagonCelkom - (_SumaHotovostNormalnaNaPatCentov + _SumaIneNormalny)

        End If

    End Sub

    Private Function Pridat(pTyp As eTypPlatidla, pDruh As eDruhPlatidla, pCiastka As Decimal) As Boolean

        ' Returns False before Inicializacia, on a zero amount, and for a second cash entry;
        ' negative amounts are accepted.
        If Not (BolaInicializacia) Then Return False
        If pCiastka = 0 Then Return False

        If pTyp = eTypPlatidla.Hotovost Then
            ' Any existing cash entry blocks this, including one of Druh Vydavok, so after
            ' PridatVydavok no normal cash can be added.
            If Zoznam.Where(Function(pl) (pl.Typ = eTypPlatidla.Hotovost)).Any() Then Return False
        End If

        Dim _platidlo As New Platidlo
        _platidlo.Poradie = Zoznam.Count + 1
        _platidlo.Typ = pTyp
        _platidlo.Druh = pDruh
        _platidlo.Ciastka = pCiastka
        _platidlo.CiastkaNaPatCentov = If(pTyp = eTypPlatidla.Hotovost, Ostatne.RoundNaPatCentov(pCiastka), pCiastka)
        Zoznam.Add(_platidlo)
        Prepocet()

        Return True

    End Function

    Public Function PridatHotovost(pCiastka As Decimal) As Boolean
        Return Pridat(eTypPlatidla.Hotovost, eDruhPlatidla.Normalna, pCiastka)
    End Function

    Public Function PridatKarta(pCiastka As Decimal) As Boolean
        Return Pridat(eTypPlatidla.Karta, eDruhPlatidla.Normalna, pCiastka)
    End Function

    Public Function PridatGastroListok(pCiastka As Decimal) As Boolean
        Return Pridat(eTypPlatidla.GastroListok, eDruhPlatidla.Normalna, pCiastka)
    End Function

    Public Function PridatPoukazka(pCiastka As Decimal) As Boolean
        Return Pridat(eTypPlatidla.Poukazka, eDruhPlatidla.Normalna, pCiastka)
    End Function

    Public Function PridatKupon(pCiastka As Decimal) As Boolean
        Return Pridat(eTypPlatidla.Kupon, eDruhPlatidla.Normalna, pCiastka)
    End Function

    Public Function PridatVydavok(pCiastka As Decimal) As Boolean
        Return Pridat(eTypPlatidla.Hotovost, eDruhPlatidla.Vydavok, pCiastka)
    End Function

    ''' <summary>
    ''' Prepocet runs before the flag is set, so this first recompute never applies cash rounding.
    ''' </summary>
    Public Sub Inicializacia(Celkom As Decimal)
        Me._ParagonCelkom = Celkom
        Prepocet()
        BolaInicializacia = True
    End Sub

    Public Sub Reset()
        _Zoznam = New List(Of Platidlo)
        Prepocet()
    End Sub

    Public Function Vypis() As String
        Dim retval = String.Empty
        For Each platidlo In Zoznam.OrderBy(Function(x) x.Poradie)
            ' Each line holds the two-digit position, the CiastkaNaPatCentov amount as
            ' culture-formatted currency right-aligned in eight characters, and the type name.
            ' Poradie 1 prints as "01.", and the final Trim drops the trailing line break.
            retval += String.Format("{0:00}. {1,8:C2} {2}{3}", platidlo.Poradie, platidlo.CiastkaNaPatCentov, platidlo.Typ, vbNewLine)
        Next
        Return retval.Trim(vbNewLine.ToCharArray)
    End Function

End Class
End Namespace
