Namespace NineDigit
''' <summary>
''' Declares a Friend FM class holding only two private constant strings.
''' </summary>
Friend Class FM

    Private Const VerziaFM = "1.00.001"
    Private Const VerziaFMDatum = "23.04.2019"

End Class
End Namespace
