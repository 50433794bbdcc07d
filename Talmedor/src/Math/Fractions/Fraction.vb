' Abstract generic base storing a fraction both as a numerator and denominator of type T and as a
' mixed number split into a Long integer part and a fractional numerator and denominator. Derived
' classes fill the protected fields and implement Clone; the properties only return the fields, so
' the two forms agree only if subclasses update both.
Imports System.ComponentModel

Imports Talmedor.Math.Fractions.Enums
Imports Talmedor.Util

Namespace Math.Fractions
  <Serializable>
  Public MustInherit Class Fraction(Of T)
    Inherits NotifyPropertyChangedExtObject
    Implements ICloneable

    ' ReSharper disable FieldCanBeMadeReadOnly.Global
    ' ReSharper disable InconsistentNaming
    Protected _NumeratorFracPart As T
    Protected _DenominatorFracPart As T

    Protected _IntegerPart As Long

    Protected _Numerator As T
    Protected _Denominator As T

    ' ReSharper restore InconsistentNaming
    ' ReSharper restore FieldCanBeMadeReadOnly.Global

    Protected _Format As FractionFormats = FractionFormats.SubScriptIntegerFraction

    #Region "Public Methods"

    Public MustOverride Function Clone() As Object Implements System.ICloneable.Clone

    #End Region

    #Region "Properties"

    Public Overridable ReadOnly Property NumeratorFracPart As T
      Get
        Return _NumeratorFracPart
      End Get
    End Property

    Public Overridable ReadOnly Property DenominatorFracPart As T
      Get
        Return _DenominatorFracPart
      End Get
    End Property

    Public Overridable ReadOnly Property IntegerPart As Long
      Get
        Return _IntegerPart
      End Get
    End Property

    Public Overridable ReadOnly Property Numerator As T
      Get
        Return _Numerator
      End Get
    End Property

    Public Overridable ReadOnly Property Denominator As T
      Get
        Return _Denominator
      End Get
    End Property

    Public Overridable Property Format As FractionFormats
      Get
        Return _Format
      End Get
      Set(ByVal value As FractionFormats)
        ' The setter only stores the value; it raises no PropertyChanged and ToString does not
        ' read it.
        If _Format = value Then Return

        _Format = value
      End Set
    End Property

    #End Region

    Public Overrides Function ToString() As String
      ' Ignores the mixed parts and Format: numerator 7 and denominator 2 print as 7/2.
      Return String.Format("{0}/{1}", _Numerator, _Denominator)
    End Function

  End Class
End Namespace
