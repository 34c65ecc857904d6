''' <summary>
''' Groups enums for document type, frame, registration type and footer buttons; each enum starts at
''' 1, so 0 matches no member.
''' </summary>
Public Class sisEnum

    Enum TipDoc
        RUC = 1
        DNI
    End Enum

    Enum Frame
        Left = 1
        Main
    End Enum

    Enum TipReg
        PROVEEDOR = 1
        CLIENTE
        AMBOS
    End Enum

    Enum BtnFooter
        Histcond = 1
        DeuCuti
        OmiTribu
        CantTrab
        ActProb
        ReprLeg
    End Enum

End Class
