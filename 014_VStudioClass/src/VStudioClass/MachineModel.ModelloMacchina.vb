Namespace VStudioClass
Partial Public Class MachineModel

    ''' <summary>
    ''' Numeric model codes returned by CodNumericoModello; the values are the codes that
    ''' CodStringaModello turns back into the model names.
    ''' </summary>
    Public Enum ModelloMacchina
        ''' <summary>
        ''' Every member has an explicit value, so member order does not set the codes, and the
        ''' codes are neither ascending nor contiguous (the first four are 21, 20, 15, 16). A new
        ''' member without a value would take the previous member's value plus one.
        ''' </summary>
        MatProCmcIx80 = 21
        MatProCmcIx100 = 20
        MatProCmcIx120 = 15
        MatProCmcIx150 = 16
        SupremeiS120 = 13
        SupremeiS150 = 14
        PlusiS120 = 11
        PlusiS150 = 12
        Gtoi = 18
        PlusiS160DoubleStation = 17 ' "Plus-iS 160 Dual station": the only model with no code in CodStringaModello
        Libra = 26
        Geminus = 23
        MatProIxV = 24
        SupremeEvo120 = 28
        SupremeEvo150 = 29
        SupremeCbottoni = 27
        MatProUltra120 = 30
        MatProUltra150 = 31
        MatProUltra150V = 32
        MatProUltra120V = 33
        MatProUltra80 = 34
        MatProUltra80V = 35
        MatPro80S = 36
        Optima160V = 37
        MatProUltra150VBC = 38
        Optima80V = 39
        MatProUltra80VAP = 40
        MatProUltra120VAP = 41
        MatProUltra150VAP = 42
        GeminusI250 = 43
        Gladius265 = 44
        Gladius300V = 45
        ''' <summary>
        ''' The casing differs from MatProUltra150VBC. Enum.Parse is case-sensitive unless
        ''' ignoreCase is passed, so text must match each member's exact spelling.
        ''' </summary>
        MatProUltra120vbc = 46
        Maximus80 = 47
        Maximus160 = 48
        Gladius80V = 49
        Optima250V = 50
        Maximus250 = 51
        Maximus80V = 52
        Maximus160V = 53
        Maximus250V = 54
        Maximus265V = 55
        GeminusBC = 56
        RV5080 = 57
        Optima50V = 58
        Nexus150 = 59
        XOmnia75 = 60
        Omnia75 = 61
        Maximus50 = 62
        Invicta150V = 63
        Invicta120V = 64
        Invicta80V = 65
        Invicta150VAP = 66
        Omnia80 = 67
        Integra160 = 68
        Optima300V = 69
        Nexus120 = 70
        Integra200 = 71
        Integra250 = 72
        Integra300 = 73
        Omnia100 = 74
        Omnia80duo = 75
        Optima180V = 76
        ''' <summary>
        ''' No member has the value 77. Converting 77 to this enum gives a value with no name, and
        ''' its ToString returns "77".
        ''' </summary>
        GeminiS = 78
        NexusEdge120 = 79
        NexusEdge120V = 80
        NexusEdge150 = 81
        NexusEdge150V = 82
        NexusEdgeH150 = 83
        OmniaEvo100 = 84
        NexusEdgePlus150 = 85
        NexusEdgePlus150V = 86
        ''' <summary>
        ''' Values 87 to 89 have no member.
        ''' </summary>
        GeminusGen2V = 90
        OmniaArt100 = 91
        ''' <summary>
        ''' The codes jump from 91 to 101, so 92 to 100 have no member.
        ''' </summary>
        Invicta6 = 101
        Invicta8 = 102
        Invicta10 = 103
        Invicta16 = 104
        Optima12 = 105
        Optima12R = 106
        Optima16 = 107
        Optima16X = 108
        Integra12 = 109
        Integra16 = 110
        Integra16X = 111
        Integra24 = 112
        ''' <summary>
        ''' These three members start with a lower-case letter. Any text parsed case-sensitively
        ''' into this enum must use that spelling.
        ''' </summary>
        omnia8 = 113
        omnia10 = 114
        omnia10evo = 115
        Invicta10AP = 116
        Invicta16AP = 117
    End Enum

End Class
End Namespace
