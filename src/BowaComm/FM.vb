' Declares a Friend FM class holding only two private constant strings.
Namespace BowaComm
Friend Class FM

    Private Const VerziaFM = "1.01.030"
    Private Const VerziaFMDatum = "28.04.2020"

End Class
End Namespace
