' Declares three enumerations; only ePolozkaTyp fixes its member values explicitly, as hexadecimal
' 0 through 7, and eDatumTyp is Friend, so it is visible only inside its assembly.
Namespace ElcomEKasa

    Public Enum eKontrolaDatumov

        Ostatne
        JePotrebnaDU
        JePosunutyDatum

    End Enum

    Public Enum ePolozkaTyp
        Normalna = &H0
        Storno = &H1
        Zaporna = &H2
        Zlava = &H3
        Prirazka = &H4
        VratnyObal = &H5
        OpravaPriBlokovani = &H6
        Poznamka = &H7
    End Enum

    Friend Enum eDatumTyp

        Aktualny
        ZaciatokObchodnehoDna

        Fiskalizacia
        PoslednaDU
        PoslednyMasterReset

    End Enum

End Namespace
