Namespace KasoTaxIS
''' <summary>
''' Declares a Friend FM class holding only two private constant strings.
''' </summary>
Friend Class FM

    Private Const VerziaFM = "1.12.51"
    Private Const VerziaFMDatum = "28.06.2022"

End Class
End Namespace
