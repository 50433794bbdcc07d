' Fraction output styles as powers of two; 32 is skipped, so MultiLineIntegerFraction is 64.
Namespace Math.Fractions.Enums
    Public Enum FractionFormats
        Fraction = 1
        SubScriptFraction = 2
        IntegerFraction = 4
        SubScriptIntegerFraction = 8
        MultiLineFraction = 16
        MultiLineIntegerFraction = 64
    End Enum
End Namespace
