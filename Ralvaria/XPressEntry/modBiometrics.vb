Namespace Global.XPressEntry

    Public Module modBiometrics
        ' The kind of fingerprint scanner found on this machine.
        Public Enum FINGERPRINT_TYPE
            FPT_UNKNOWN = 0
            FPT_MORPHO = 1
            FPT_SUPREMA = 2
            FPT_ACCURATE = 3
        End Enum

        ' The template format fingerprints are enrolled in.
        Public Enum BIO_TEMPLATE_TYPE_INDEX
            BIO_TEMPLATE_TYPE_ISO_MINEX = 0
        End Enum
    End Module

End Namespace
