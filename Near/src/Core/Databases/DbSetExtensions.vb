' Extension that adds an entity to a DbSet only when no stored row matches the predicate, or,
' without a predicate, only when the set is empty; it returns Nothing when the add is skipped.
Imports System.Data.Entity
Imports System.Linq.Expressions

Namespace Core.Databases

    Public Module DbSetExtensions
        <System.Runtime.CompilerServices.Extension()>
        Public Function AddIfNotExists(Of T As {Class, New})(ByVal dbSet As DbSet(Of T), entity As T, Optional predicate As Expression(Of Func(Of T, Boolean)) = Nothing) As T
            Dim exists As Boolean = If(predicate IsNot Nothing, dbSet.Any(predicate), dbSet.Any())
            Return If(exists, Nothing, dbSet.Add(entity))
        End Function
    End Module
End Namespace
