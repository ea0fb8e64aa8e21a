' Collects invoice-payment lines and keeps their rounded total in step with the FM object given at
' construction. Each PolozkaPridat appends a line, then SumaPocitaj re-totals all lines and writes
' the total to Fisc._ParagonPosledny_SumaCelkom. A Platidla tender list is created on demand.
' UhradaFaUzatvorit sets XML to the ID and returns it.
Namespace ElcomEKasa
Public Class UhradaFaMulti

    Public Structure PolozkaUFA
        Dim Text As String
        Dim Cena As Decimal
        Dim JednotkovaCena As Decimal
        Dim Poznamka As String
    End Structure


    Private _Hlavicka As String
    Public Property Hlavicka() As String
        Get
            ' Null or empty reads as an empty string; otherwise leading and trailing CR and LF
            ' characters are removed, while the stored value keeps them.
            If String.IsNullOrEmpty(_Hlavicka) Then
                Return String.Empty
            Else
                Return _Hlavicka.Trim(vbNewLine.ToCharArray)
            End If
        End Get
        Set(ByVal value As String)
            _Hlavicka = value
        End Set
    End Property

    Private _Pata As String
    Public Property Pata() As String
        Get
            ' Same trimming rule as Hlavicka.
            If String.IsNullOrEmpty(_Pata) Then
                Return String.Empty
            Else
                Return _Pata.Trim(vbNewLine.ToCharArray)
            End If
        End Get
        Set(ByVal value As String)
            _Pata = value
        End Set
    End Property

    Private _Predavac As String
    Public Property Predavac() As String
        Get
            Return _Predavac
        End Get
        Set(ByVal value As String)
            _Predavac = value
        End Set
    End Property

    Private _ID As String = ""
    Public ReadOnly Property ID() As String
        Get
            Return _ID
        End Get
    End Property

    Private _Obsah As List(Of PolozkaUFA) = Nothing
    Public ReadOnly Property Obsah() As List(Of PolozkaUFA)
        Get
            Return _Obsah
        End Get
    End Property

    Private _fisc As FM
    Private ReadOnly Property Fisc() As FM
        Get
            Return _fisc
        End Get
    End Property

    Private _XML As String = ""
    Public ReadOnly Property XML() As String
        Get
            Return _XML
        End Get
    End Property

    Private _SumaCelkom As Decimal = Nothing
    Public ReadOnly Property SumaCelkom() As Decimal
        Get
            Return _SumaCelkom
        End Get
    End Property

    Public ReadOnly Property PolozkyPocet() As Integer
        Get
            Return Obsah.Count
        End Get
    End Property

    Private Sub SumaPocitaj()
        _SumaCelkom = Nothing
        ' Totals the rounded Cena of every line, not JednotkovaCena.
        For Each Polozka In Obsah
            _SumaCelkom += Polozka.Cena
        Next
        ' A Nothing Fiscal passed to the constructor makes this line throw, and every line added
        ' pushes the new total here.
        Fisc._ParagonPosledny_SumaCelkom = SumaCelkom
    End Sub

    Private _Platidla As Platidla

    Public ReadOnly Property Platidla() As Platidla
        Get
            ' Created on first read, so callers never get Nothing.
            If _Platidla Is Nothing Then
                _Platidla = New Platidla
            End If
            Return _Platidla
        End Get
    End Property

    Public Sub New(ID As String, Fiscal As FM)

        _ID = ID
        _fisc = Fiscal

        _Obsah = New List(Of PolozkaUFA)()

    End Sub

    Public Sub PolozkaPridat(Text As String, Cena As Decimal, Poznamka As String)

        Dim _PolozkaUFA As PolozkaUFA = Nothing
        _PolozkaUFA.Text = Text
        ' JednotkovaCena keeps the price exactly as passed, while Cena stores the Ostatne.Round
        ' result with 2.
        _PolozkaUFA.JednotkovaCena = Cena
        _PolozkaUFA.Cena = Ostatne.Round(Cena, 2)
        _PolozkaUFA.Poznamka = Poznamka

        Obsah.Add(_PolozkaUFA)

        SumaPocitaj()

    End Sub

    Public Function UhradaFaUzatvorit(Hlavicka As String, Pata As String, Predavac As String) As String

        ' The result is the ID string given to the constructor.
        _XML = ID

        Return XML

    End Function

End Class
End Namespace
