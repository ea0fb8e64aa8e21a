''' <summary>
''' Úsporný režim počítača, ako ho FM vypína v Inicializacia a vracia v Destroy (zástupca kernel32
''' v stubs/). Príznaky patria vláknu, preto ich test číta na tom istom vlákne.
''' </summary>
Public Class UspornyRezimTest

    Private Declare Function SetThreadExecutionState Lib "kernel32" (ByVal esFlags As Integer) As Integer

    ''' <summary>Príznaky vlákna; volanie bez ES_CONTINUOUS ich nemení.</summary>
    Private Shared Function Priznaky() As Integer
        Return SetThreadExecutionState(0)
    End Function

    <Fact>
    Public Sub VypnutAObnovitPovodne()
        Dim povodne = Priznaky()
        Dim uspora As New UspornyRezim

        uspora.Vypnut()
        Assert.Equal(&H80000001, Priznaky())

        uspora.ObnovitPovodne()
        Assert.Equal(povodne, Priznaky())
    End Sub

End Class
