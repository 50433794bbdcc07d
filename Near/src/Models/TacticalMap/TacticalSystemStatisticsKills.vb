' Maps kill counts for a system at one point in time to the SystemStatsKills table, keyed by
' SystemId and DataTime together. Sorting, typed Equals and the = and <> operators read only that
' key. Two rows with different NpcKills, PodKills or ShipKills but the same system and time
' therefore count as equal.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema


Namespace Models.TacticalMap
    <Serializable()>
    <Table("SystemStatsKills")>
    Public Class TacticalSystemStatisticsKills
        Implements ICloneable
        Implements IComparable(Of TacticalSystemStatisticsKills)
        Implements IEquatable(Of TacticalSystemStatisticsKills)


#Region "IEquatable and IComparable Interfaces"

        Public Function CompareTo(other As TacticalSystemStatisticsKills) As Integer Implements IComparable(Of TacticalSystemStatisticsKills).CompareTo
            ' Both comparisons run up front, but the time result only decides when the systems
            ' match.
            Dim idResult = SystemId.CompareTo(other.SystemId),
            dtResult = DataTime.CompareTo(other.DataTime)
            If idResult = 0 Then
                Return dtResult
            Else
                Return idResult
            End If
        End Function


        Public Overloads Function Equals(other As TacticalSystemStatisticsKills) As Boolean Implements IEquatable(Of TacticalSystemStatisticsKills).Equals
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
        ''' Column order 1 makes DataTime the second part of the key after SystemId. The database
        ''' generates neither part.
        ''' </summary>
        <Key()>
        <Column(Order:=1)>
        <DatabaseGenerated(DatabaseGeneratedOption.None)>
        Public Property DataTime As Date


        ' The rest of the Data
        Public Property NpcKills As Long
        Public Property PodKills As Long
        Public Property ShipKills As Long

#End Region


#Region "Method"

        ''' <summary>
        ''' Neither operand may be Nothing, since both are read directly.
        ''' </summary>
        Public Shared Operator =(a As TacticalSystemStatisticsKills, b As TacticalSystemStatisticsKills) As Boolean
            Return (a.SystemId = b.SystemId AndAlso b.DataTime = a.DataTime)
        End Operator

        Public Shared Operator <>(a As TacticalSystemStatisticsKills, b As TacticalSystemStatisticsKills) As Boolean
            Return Not (a = b)
        End Operator

        ''' <summary>
        ''' Prints the short date and the three counts separated by slashes. For example, 12 NPC
        ''' kills, 3 pod kills and no ship kills appear as 12/3/0 after the date.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} - {1}/{2}/{3}", DataTime.ToShortDateString, NpcKills, PodKills, ShipKills)
        End Function

#End Region


#Region "IClonable Interface Method"

        ''' <summary>
        ''' Copies the key and all three counts. Every property is a value type, so later edits to
        ''' the clone do not reach the original.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New TacticalSystemStatisticsKills() With {
        .SystemId = SystemId,
        .DataTime = DataTime,
        .NpcKills = NpcKills,
        .PodKills = PodKills,
        .ShipKills = ShipKills
      }
        End Function

#End Region

    End Class
End Namespace
