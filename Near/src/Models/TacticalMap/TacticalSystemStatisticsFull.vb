' Groups one system's kill and jump records with a sovereignty text under a single SystemId. The
' constructor starts both lists empty, so callers can add records straight away and ToString can
' count them. Ordering and typed equality both look only at SystemId.
Namespace Models.TacticalMap
    Public Class TacticalSystemStatisticsFull
        Implements IComparable(Of TacticalSystemStatisticsFull)
        Implements IEquatable(Of TacticalSystemStatisticsFull)


#Region "IEquatable and IComparable Interfaces"

        Public Function CompareTo(other As TacticalSystemStatisticsFull) As Integer Implements IComparable(Of TacticalSystemStatisticsFull).CompareTo
            Return SystemId.CompareTo(other.SystemId)
        End Function


        ''' <summary>
        ''' Two instances with the same SystemId are equal even when their Kills, Jumps or
        ''' Sovereignty differ.
        ''' </summary>
        Public Overloads Function Equals(other As TacticalSystemStatisticsFull) As Boolean Implements IEquatable(Of TacticalSystemStatisticsFull).Equals
            Return SystemId = other.SystemId
        End Function

#End Region


#Region "Fields and Properties"


        Public Property SystemId As Long


        Public Property Kills As List(Of TacticalSystemStatisticsKills)

        Public Property Jumps As List(Of TacticalSystemStatisticsJumps)

        ''' <summary>
        ''' A plain string here, not a TacticalSystemStatisticsSovereignty record.
        ''' </summary>
        Public Property Sovereignty As String


#End Region


#Region "Constructors"

        Public Sub New(sId As Long)

            Kills = New List(Of TacticalSystemStatisticsKills)
            Jumps = New List(Of TacticalSystemStatisticsJumps)

            SystemId = sId

        End Sub

#End Region


#Region "Methods"

        Public Overrides Function ToString() As String
            Return String.Format("{0} - Jumps: {1} - Kills: {2}", SystemId, Jumps.Count, Kills.Count)
        End Function

#End Region

    End Class
End Namespace
