' Maps who held sovereignty over a system at one point in time to the SystemStatsSovereignty
' table, with faction, alliance and corporation ids, names and tickers. SystemId and DataTime form
' the composite key. Ordering, typed equality and the operators compare only those two values,
' never the holder details.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema


Namespace Models.TacticalMap
    <Serializable()>
    <Table("SystemStatsSovereignty")>
    Public Class TacticalSystemStatisticsSovereignty
        Implements ICloneable
        Implements IComparable(Of TacticalSystemStatisticsSovereignty)
        Implements IEquatable(Of TacticalSystemStatisticsSovereignty)


#Region "IComparable and IEquatable Interfaces"

        Public Function CompareTo(other As TacticalSystemStatisticsSovereignty) As Integer Implements IComparable(Of TacticalSystemStatisticsSovereignty).CompareTo
            ' This follows the same ordering as the other statistics records: SystemId decides,
            ' and DataTime breaks ties, so one system's history sorts oldest first.
            Dim idResult = SystemId.CompareTo(other.SystemId),
            dtResult = DataTime.CompareTo(other.DataTime)
            If idResult = 0 Then
                Return dtResult
            Else
                Return idResult
            End If
        End Function


        ''' <summary>
        ''' Two snapshots of the same system and time are equal even if the recorded alliance or
        ''' corporation differs.
        ''' </summary>
        Public Overloads Function Equals(other As TacticalSystemStatisticsSovereignty) As Boolean Implements IEquatable(Of TacticalSystemStatisticsSovereignty).Equals
            Return (SystemId = other.SystemId AndAlso DataTime = other.DataTime)
        End Function

#End Region


#Region "Fields and Properties"

        ' Keys
        <Key()>
        <Column(Order:=0)>
        <DatabaseGenerated(DatabaseGeneratedOption.None)>
        Public Property SystemId As Long

        ''' <summary>
        ''' Together with SystemId this forms the key. The database never generates these values, so
        ''' each insert must set both.
        ''' </summary>
        <Key()>
        <Column(Order:=1)>
        <DatabaseGenerated(DatabaseGeneratedOption.None)>
        Public Property DataTime As Date

        ' The rest of the Data
        Public Property FactionId As Long
        Public Property FactionName As String
        Public Property AllianceId As Long
        Public Property AllianceName As String
        Public Property AllianceTicker As String
        Public Property CorporationId As Long
        Public Property CorporationName As String
        Public Property CorporationTicker As String

#End Region


#Region "Method"

        ''' <summary>
        ''' Reads both operands' keys, so neither may be Nothing.
        ''' </summary>
        Public Shared Operator =(a As TacticalSystemStatisticsSovereignty, b As TacticalSystemStatisticsSovereignty) As Boolean
            Return (a.SystemId = b.SystemId AndAlso b.DataTime = a.DataTime)
        End Operator

        Public Shared Operator <>(a As TacticalSystemStatisticsSovereignty, b As TacticalSystemStatisticsSovereignty) As Boolean
            Return Not (a = b)
        End Operator

        ''' <summary>
        ''' String.Format turns a Nothing AllianceName into an empty string, leaving just the date
        ''' and the separator.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} - {1}", DataTime.ToShortDateString, AllianceName)
        End Function

#End Region


#Region "IClonable Interface Method"

        ''' <summary>
        ''' Copies every property. The strings are copied as references, and because .NET strings
        ''' cannot be changed, assigning a new name to the clone replaces its reference rather than
        ''' altering the original's text.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New TacticalSystemStatisticsSovereignty() With {
        .SystemId = SystemId,
        .DataTime = DataTime,
        .FactionId = FactionId,
        .FactionName = FactionName,
        .AllianceId = AllianceId,
        .AllianceName = AllianceName,
        .AllianceTicker = AllianceTicker,
        .CorporationId = CorporationId,
        .CorporationName = CorporationName,
        .CorporationTicker = CorporationTicker}
        End Function

#End Region

    End Class
End Namespace
