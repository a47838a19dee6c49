' Lists camera and file makers, with Undefined as the zero default for an unset field. Values
' follow declaration order, so inserting a member renumbers every member after it.
Namespace properties
    Public Enum manufacterer_type
        Undefined
        Apple
        Canon
        Casio
        AdobeDNG
        FLIR
        FujiFilm
        GE
        HP
        JVC
        Kodak
        Microsoft
        Minolta
        Nikon
        Nintendo
        Olympus
        Leica
        Panasonic
        Pentax
        PhaseOne
        Qualcomm
        Reconyx
        Ricoh
        Samsung
        Sanyo
        Sigma
        Sony
    End Enum
End Namespace
