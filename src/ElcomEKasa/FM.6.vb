Namespace ElcomEKasa
Partial Public Class FM

    ''' <summary>Dátum, od ktorého sa suma platby v hotovosti zaokrúhľuje na 5 centov.</summary>
    Private Const constDatumPlatnostiZaokruhlovaniaNaPatCentov As Date = #7/1/2022#

End Class
End Namespace
