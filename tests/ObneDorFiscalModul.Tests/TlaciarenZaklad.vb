''' <summary>
''' Každý test dostane novú tlačiareň (zástupca v stubs/), vlastný priečinok DATA a vlastný papier.
''' Okná správ zatvára časovač a počíta ich v Hlasky.
''' </summary>
Public MustInherit Class TlaciarenZaklad
    Implements IDisposable

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll")>
    Private Shared Function ConnectUSB(pPort As String) As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll")>
    Private Shared Function Disconnect(pHandle As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll")>
    Private Shared Function SendCommand(pHandle As Integer, pNazov As String, pParametre As String) As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll")>
    Private Shared Function BeginNonFiscal(pHandle As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll")>
    Private Shared Function GetLastCommandResponse(pHandle As Integer, pOdpoved As Text.StringBuilder, pDlzka As Integer) As Integer
    End Function

    Protected ReadOnly Cesta As String
    Protected ReadOnly Fiskal As FM
    Protected Hlasky As Integer
    Private ReadOnly HandleTestu As Integer
    Private ReadOnly SuborPapier As String

    Protected Sub New()
        Cesta = IO.Path.Combine(IO.Path.GetTempPath(), "fmtest-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Cesta)
        SuborPapier = IO.Path.Combine(Cesta, "papier.txt")
        Environment.SetEnvironmentVariable("EKASA_PAPIER", SuborPapier)
        ' Prvé spojenie v procese spustí novú tlačiareň; test ju môže nastaviť ešte pred Start.
        HandleTestu = ConnectUSB("COM9")
        Fiskal = New FM(Cesta, 1, 0, Nothing, 0)
    End Sub

    ''' <summary>Pošle príkaz tlačiarni mimo modulu a vráti jej odpoveď.</summary>
    Protected Function Prikaz(pNazov As String, pParametre As String) As String
        Assert.Equal(0, SendCommand(HandleTestu, pNazov, pParametre))
        Dim odpoved As New Text.StringBuilder(2048)
        GetLastCommandResponse(HandleTestu, odpoved, odpoved.Capacity)
        Return odpoved.ToString()
    End Function

    ''' <summary>Otvorí na tlačiarni nefiškálny doklad mimo modulu, takže tlačiareň odmieta ďalšie príkazy.</summary>
    Protected Sub OtvorNefiskalnyDoklad()
        Assert.Equal(0, BeginNonFiscal(HandleTestu))
    End Sub

    ''' <summary>Spustí volanie; každé okno správy, ktoré sa počas neho zobrazí, zatvorí a započíta.</summary>
    Protected Function SOknom(Of T)(pVolanie As Func(Of T)) As T
        Dim casovac As New Timer With {.Interval = 100}
        AddHandler casovac.Tick,
            Sub()
                For Each okno As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If okno.GetType().Name.Contains("MessageBox") Then
                        Hlasky += 1
                        okno.Close()
                    End If
                Next
            End Sub
        casovac.Start()
        Try
            Return pVolanie()
        Finally
            casovac.Stop()
            casovac.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Okno Splash je zdieľané a Mono ho vie ukázať len z vlákna, ktoré ho vytvorilo; xunit však
    ''' spúšťa testy na rôznych vláknach. Inicializacia preto beží vždy na tomto jednom vlákne.
    ''' </summary>
    Private Shared ReadOnly PraceSplash As New Concurrent.BlockingCollection(Of Action)

    Shared Sub New()
        Dim vlakno As New Threading.Thread(
            Sub()
                For Each praca In PraceSplash.GetConsumingEnumerable()
                    praca()
                Next
            End Sub) With {.IsBackground = True}
        vlakno.Start()
    End Sub

    Protected Function Start() As Boolean
        Dim uloha As New Threading.Tasks.Task(Of Boolean)(Function() SOknom(Function() Fiskal.Inicializacia()))
        PraceSplash.Add(Sub() uloha.RunSynchronously())
        Return uloha.Result
    End Function

    ''' <summary>Text, ktorý tlačiareň vytlačila.</summary>
    Protected ReadOnly Property Papier As String
        Get
            Return If(IO.File.Exists(SuborPapier), IO.File.ReadAllText(SuborPapier), "")
        End Get
    End Property

    ''' <summary>Bloček s dvomi položkami (2 x 0,12 A a 1,19 B = 1,43), zaplatený v hotovosti.</summary>
    Protected Function PredajBlocek() As Boolean
        Return SOknom(
            Function()
                Fiskal.ParagonVytvorit()
                Fiskal.ParagonPolozkaPridat("1", "Rožok", 2, 0.12, "A", "ks", "")
                Fiskal.ParagonPolozkaPridat("2", "Mlieko", 1, 1.19, "B", "ks", "")
                Fiskal.Paragon_PlatidlaInicializacia(CDec(Fiskal.Paragon_SumaCelkom))
                Fiskal.Paragon_PlatidlaPridatHotovost(5D)
                Dim vysledok = Fiskal.ParagonUzatvorit("Hlavička", "Päta", "Predavač")
                Fiskal.ParagonZahodit()
                Return vysledok
            End Function)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Fiskal.Destroy()
        Disconnect(HandleTestu)
        Try
            IO.Directory.Delete(Cesta, True)
        Catch
        End Try
    End Sub

End Class
