' Defines plain property holders for daily-closing totals, journal entries, receipts and unsent
' receipts, none with logic of their own. UspornyRezim keeps the system from sleeping. Vypnut
' saves the previous execution state, and ObnovitPovodne later puts that saved state back.
Namespace ElcomEKasa

Public Class DennaUzavierkaItem

    Property Datum As Date
    Property DatumVytvorenia As Date
    Property BlokStart As Long
    Property BlokKoniec As Long
    Property ZostatokPociatocny As Decimal
    Property ZostatokKoncovy As Decimal
    Property PocetPD As Integer
    Property PocetUF As Integer
    Property PocetVK As Integer
    Property PocetVY As Integer
    Property SumaPD As Decimal
    Property SumaUF As Decimal
    Property SumaVK As Decimal
    Property SumaVY As Decimal
    Property DokladStart As Integer
    Property DokladKoniec As Integer

End Class

Public Class UspornyRezim
    ''' <summary>
    ''' As an Integer literal this is -2147483648, so adding ES_SYSTEM_REQUIRED gives -2147483647,
    ''' which is the bit pattern &amp;H80000001.
    ''' </summary>
    Private Const ES_CONTINUOUS As Integer = &H80000000
    Private Const ES_SYSTEM_REQUIRED As Integer = &H1
    ''' <summary>
    ''' Each Vypnut call overwrites this value.
    ''' </summary>
    Private PovodnyStav As Integer

    Private Declare Function SetThreadExecutionState Lib "kernel32" _
      (ByVal esFlags As Integer) As Integer

    Public Sub Vypnut()
        ' Win32 returns the thread's previous flags, or 0 on failure. The state applies per
        ' thread, so ObnovitPovodne must run on the same thread.
        PovodnyStav = SetThreadExecutionState(ES_CONTINUOUS + ES_SYSTEM_REQUIRED)
        If PovodnyStav = 0 Then
            Throw New Exception("Nie je možné zabrániť prechodu do úsporného režimu.")
        End If
    End Sub

    Public Sub ObnovitPovodne()
        'ES_CONTINUOUS vymaze predosle volanie, takze povodny stav sa vrati
        SetThreadExecutionState(PovodnyStav)
    End Sub

End Class

Public Class BinaryJournalItem
    Property DatumCas As DateTime
    Property Cislo As Integer
    Property CisloDU As Integer
    Property Sumar As Decimal
    Property SumarHruby As Decimal
    Property Dph1Spolu As Decimal
    Property Dph1Bez As Decimal
    Property Dph1 As Decimal
    Property Dph2Spolu As Decimal
    Property Dph2Bez As Decimal
    Property Dph2 As Decimal
    Property Dph3Spolu As Decimal
    Property Dph3Bez As Decimal
    Property Dph3 As Decimal
    Property Dph0Spolu As Decimal
    Property ID As String
End Class

Public Class DokladItem
    Property Cislo As Integer
    Property Suma As Decimal
    Property Typ As String
    Property Datum As DateTime
    Property ID As String
    Property Total As Decimal
End Class

''' <summary>
''' Cislo is a String here, unlike the Integer in DokladItem.
''' </summary>
Public Class NeodoslanyDokladItem
    Property Cislo As String
    Property Suma As Decimal
    Property Typ As String
    Property Datum As DateTime
End Class

End Namespace
