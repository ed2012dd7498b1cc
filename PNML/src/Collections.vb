' Collections of the PNML core: support points, role sets, nodes sorted on demand and firing
' sequences.
Imports System.Drawing

Namespace PNML.Collections

    ''' <summary>The support points of an arc, in order from its source to its target.</summary>
    Public Class Points
        Inherits List(Of Point)

        Public Function Reversed() As Points
            Dim result As New Points()
            result.AddRange(Me)
            result.Reverse()
            Return result
        End Function
    End Class

    Public Interface IPNMLRolesRO
        Inherits IEnumerable
        Function IsEmpty() As Boolean
    End Interface

    Public Interface IPNMLRoles
        Inherits IPNMLRolesRO
    End Interface

    Friend Class PNMLRoles
        Inherits List(Of PNMLRole)
        Implements IPNMLRoles

        Public Function IsEmpty() As Boolean Implements IPNMLRolesRO.IsEmpty
            Return Count = 0
        End Function
    End Class

    ''' <summary>Nodes that Sort puts in the order of the comparison given at construction.</summary>
    Public Class PNMLSortableNodes
        Inherits List(Of PNMLNode)

        Private _comparison As Comparison(Of PNMLNode)

        Public Sub New(ByVal comparison As Comparison(Of PNMLNode))
            _comparison = comparison
        End Sub

        Public Shadows Sub Sort()
            MyBase.Sort(_comparison)
        End Sub
    End Class

    ''' <summary>One firing: the transition, when it fired, and the places it took tokens from and gave tokens to.</summary>
    Public Class PNMLFiring
        Public ReadOnly transition As PNMLTransition
        Public ReadOnly time As Double
        Public ReadOnly loss As New List(Of PNMLPlace)
        Public ReadOnly gain As New List(Of PNMLPlace)

        Public Sub New(ByVal transition As PNMLTransition, ByVal time As Double)
            Me.transition = transition
            Me.time = time
        End Sub
    End Class

    Public Class PNMLFiringSequence
        Inherits List(Of PNMLFiring)
    End Class

End Namespace
