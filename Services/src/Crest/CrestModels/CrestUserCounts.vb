Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    ''' <summary>
    ''' Player counts per service. A missing key leaves 0.
    ''' </summary>
    <DataContract()>
    <Serializable()>
    Public Class CrestUserCounts
        ''' <summary>
        ''' Writes to both counts go through Friend setters, so only code in this assembly can
        ''' change them; other callers can only read.
        ''' </summary>
        Private _dust As Integer
        <DataMember(Name:="dust")>
        Public Property Dust() As Integer
            Get
                Return _dust
            End Get
            Friend Set(ByVal value As Integer)
                _dust = value
            End Set
        End Property

        Private _eve As Integer
        ''' <summary>
        ''' The key must match "eve" exactly, since data-contract member names are case-sensitive;
        ''' any other spelling leaves the count at 0.
        ''' </summary>
        <DataMember(Name:="eve")>
        Public Property Eve() As Integer
            Get
                Return _eve
            End Get
            Friend Set(ByVal value As Integer)
                _eve = value
            End Set
        End Property

        ''' <summary>
        ''' Example: eve 25000 and dust 300 give "Eve: 25000 - Dust: 300".
        ''' </summary>
        Public Overrides Function ToString() As String
            ' A plain {0} prints the integer without thousands separators, so 25000 stays "25000".
            Return String.Format("Eve: {0} - Dust: {1}", _eve, _dust)
        End Function
    End Class
End Namespace
