' The core PNML model that every part names: documents, nets, pages, places, transitions, arcs
' and roles. A document is the top net; pages hold nets of their own, and every element finds
' its document through the net that holds it.
Imports System.Drawing
Imports PNML.Collections

Namespace PNML

    ''' <summary>
    ''' The base of every element: an id, a name and a description. ToString shows the name, or the
    ''' id when the name is empty.
    ''' </summary>
    Public MustInherit Class PNMLObject
        Public Property id As String
        Public Property name As String = ""
        Public Property description As String = ""

        Public Overrides Function ToString() As String
            Return PNMLImaging.Features.NameToDisplay(Me)
        End Function
    End Class

    Public MustInherit Class PNMLNetElement
        Inherits PNMLObject

        ''' <summary>
        ''' The net that holds the element; for a role it is the document. The document lookup and
        ''' the removals in copyFrom and Delete go through it, and copyFrom and PNMLRole.MoveTo
        ''' reassign it.
        ''' </summary>
        Friend _parentNet As PNMLNet

        Protected Sub New(ByVal parent As PNMLNet, ByVal id As String, ByVal idPrefix As String)
            _parentNet = parent
            ' An empty id is replaced by one from the document's NewId, which is unused at that
            ' moment. A given id is kept without any check for duplicates.
            If id Is Nothing OrElse id = "" Then id = parent.document.NewId(idPrefix)
            Me.id = id
        End Sub

        Public Overridable ReadOnly Property document As PNMLDocument
            Get
                ' Goes up through the holding net, then through its page, until it reaches the
                ' document, which returns itself.
                Return _parentNet.document
            End Get
        End Property

        Public MustOverride Sub accept(ByVal visitor As visitEPNML)
    End Class

    Public MustInherit Class PNMLNode
        Inherits PNMLNetElement

        Public Shared ReadOnly defaultSize As New Size(32, 32)

        Protected Sub New(ByVal pos As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String, ByVal idPrefix As String)
            MyBase.New(parent, id, idPrefix)
            Center = pos
            Dimension = size
            ' Constructing a node adds it to its parent's node list, so no separate add call
            ' exists. The id is chosen before the node joins the list.
            parent._nodes.Add(Me)
        End Sub

        Public Property Center As Point
        Public Property Dimension As Size

        Public ReadOnly Property cX As Integer
            Get
                Return Center.X
            End Get
        End Property
    End Class

    ''' <summary>A net: nodes and the arcs between them. A document is a net, and so is the content of a page.</summary>
    Public Class PNMLNet
        Inherits PNMLObject

        ''' <summary>
        ''' The node list is changed by the node constructors and copyFrom. The arc list is changed
        ''' by the arc constructors, copyFrom and PNMLTransPlaceArc.Delete.
        ''' </summary>
        Friend _nodes As New List(Of PNMLNode)
        Friend _arcs As New List(Of PNMLArc)
        ''' <summary>
        ''' Nothing for a document, which overrides document and never reads this field.
        ''' </summary>
        Private _page As PNMLPage

        Friend Sub New(ByVal page As PNMLPage, ByVal id As String)
            _page = page
            Me.id = id
        End Sub

        Public Property Dimension As Size
        Public Property Position As Point

        Public Overridable ReadOnly Property document As PNMLDocument
            Get
                Return _page.document
            End Get
        End Property

        Public ReadOnly Property Nodes As IEnumerable(Of PNMLNode)
            Get
                ' Returns an array snapshot, so a caller cannot change the net through it, and a
                ' loop over it survives nodes being added or moved.
                Return _nodes.ToArray()
            End Get
        End Property

        Public Function arc() As IEnumerable(Of PNMLArc)
            Return _arcs.ToArray()
        End Function

        Public Function nodesThenArcsRO() As IEnumerable(Of PNMLNetElement)
            ' Lists the nodes first and the arcs after them, as one snapshot.
            Return _nodes.Cast(Of PNMLNetElement)().Concat(_arcs).ToArray()
        End Function

        ''' <summary>Every node of this net and of the nets of its pages, at any depth.</summary>
        Friend Function AllNodes() As IEnumerable(Of PNMLNode)
            ' A page is itself a node, so the result lists the page and then, recursively, its
            ' net's nodes. For example, a document holding place p and page pg, whose net holds t,
            ' gives p, pg, t. The sequence is built only when it is enumerated.
            Return _nodes.Concat(_nodes.OfType(Of PNMLPage)().SelectMany(Function(p) p.net.AllNodes()))
        End Function

        Friend Function AllArcs() As IEnumerable(Of PNMLArc)
            ' Collects the arcs in the same way, through the nets of pages at any depth.
            Return _arcs.Concat(_nodes.OfType(Of PNMLPage)().SelectMany(Function(p) p.net.AllArcs()))
        End Function

        ''' <summary>
        ''' Takes the given nodes and arcs of another net into this one; the roles of its
        ''' transitions join this document's roles.
        ''' </summary>
        Public Sub copyFrom(ByVal elements As IEnumerable(Of PNMLNetElement))
            ' Each node or arc leaves the list of its old net and joins this net's list. An
            ' element of any other kind only has its parent reassigned.
            For Each el As PNMLNetElement In elements
                If TypeOf el Is PNMLNode Then
                    el._parentNet._nodes.Remove(DirectCast(el, PNMLNode))
                    _nodes.Add(DirectCast(el, PNMLNode))
                ElseIf TypeOf el Is PNMLArc Then
                    el._parentNet._arcs.Remove(DirectCast(el, PNMLArc))
                    _arcs.Add(DirectCast(el, PNMLArc))
                End If
                ' From here on the element's document is this net's document.
                el._parentNet = Me
            Next
            ' Walks the transitions of this net and of its pages. Roles still held by another
            ' document are moved, so this document's Roles lists them.
            For Each t As PNMLTransition In AllNodes().OfType(Of PNMLTransition)()
                For Each r As PNMLRole In t.PossibleRoles()
                    If r.document IsNot document Then r.MoveTo(document)
                Next
            Next
        End Sub
    End Class

    Public Class PNMLDocument
        Inherits PNMLNet

        ''' <summary>
        ''' One counter shared by all documents, used only to name a document made without an id.
        ''' </summary>
        Private Shared _documentIds As New PNMLUtilities.IdFactory()
        ''' <summary>
        ''' A counter for this document's element ids; NewId skips any number that is already taken.
        ''' </summary>
        Private _ids As New PNMLUtilities.IdFactory()
        Private _roles As New PNMLRoles()

        Public Sub New()
            Me.New("")
        End Sub

        Public Sub New(ByVal id As String)
            ' Passes no page; the override of document makes that field unnecessary.
            MyBase.New(Nothing, id)
            If id = "" Then Me.id = "net" & _documentIds.NextId.ToString()
        End Sub

        Public Overrides ReadOnly Property document As PNMLDocument
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property page As IEnumerable(Of PNMLPage)
            Get
                ' Only the pages held directly by the document. Pages nested inside page nets are
                ' not listed.
                Return _nodes.OfType(Of PNMLPage)().ToArray()
            End Get
        End Property

        Public ReadOnly Property Roles As IPNMLRoles
            Get
                ' Exposes the document's own role list, typed as the interface.
                Return _roles
            End Get
        End Property

        Friend Sub AddRole(ByVal role As PNMLRole)
            _roles.Add(role)
        End Sub

        Friend Sub RemoveRole(ByVal role As PNMLRole)
            _roles.Remove(role)
        End Sub

        ''' <summary>
        ''' Returns the first role with that name. Otherwise it creates one, and the PNMLRole
        ''' constructor adds the new role to this document.
        ''' </summary>
        Public Function ExistingOrNewRoleNamed(ByVal name As String) As PNMLRole
            For Each r As PNMLRole In _roles
                If r.name = name Then Return r
            Next
            Return New PNMLRole(name, Me)
        End Function

        ''' <summary>The node, arc or role with this id anywhere in the document, or Nothing.</summary>
        Public Function NetElementByID(ByVal id As String) As PNMLNetElement
            ' Searches roles, then nodes, then arcs, and returns the first match. Roles are
            ' included because their ids come from the same NewId.
            For Each el As PNMLNetElement In _roles.Cast(Of PNMLNetElement)().Concat(AllNodes()).Concat(AllArcs())
                If el.id = id Then Return el
            Next
            Return Nothing
        End Function

        ''' <summary>This document or the net of one of its pages with this id, or Nothing.</summary>
        Public Function NetByID(ByVal id As String) As PNMLNet
            ' A page's net takes the page's id unless another is given, so that id can be found
            ' both here and by NetElementByID.
            If Me.id = id Then Return Me
            For Each p As PNMLPage In AllNodes().OfType(Of PNMLPage)()
                If p.net.id = id Then Return p.net
            Next
            Return Nothing
        End Function

        ''' <summary>An id that no element of the document has yet.</summary>
        Friend Function NewId(ByVal prefix As String) As String
            Dim candidate As String
            Do
                ' Tries the prefix with the next number until no element has that id. For example,
                ' if an element was given "p3" explicitly and the counter next yields 3, that
                ' candidate is skipped.
                candidate = prefix & _ids.NextId.ToString()
            Loop While NetElementByID(candidate) IsNot Nothing
            Return candidate
        End Function

        ''' <summary>True when tokens can flow along the arcs from some emitter to some collector.</summary>
        Public ReadOnly Property MayTransportTokensFromEmitorToCollector As Boolean
            Get
                ' A breadth-first search over transitions, starting at every emitter. HashSet.Add
                ' returns False for a transition already reached, so each transition is queued at
                ' most once and cycles end.
                Dim reached As New HashSet(Of PNMLTransition)(AllNodes().OfType(Of PNMLTransition)().Where(Function(t) t.IsEmitter))
                Dim todo As New Queue(Of PNMLTransition)(reached)
                While todo.Count > 0
                    Dim t As PNMLTransition = todo.Dequeue()
                    ' An emitter has no input arcs and a collector needs one, so a start
                    ' transition never counts by itself.
                    If t.IsCollector Then Return True
                    ' MyPlace resolves reference places, so tokens travel through a reference to
                    ' the consumers of the place it stands for.
                    For Each p As PNMLRefOrPlace In t.Postset
                        For Each nxt As PNMLTransition In p.MyPlace.Consumers()
                            If reached.Add(nxt) Then todo.Enqueue(nxt)
                        Next
                    Next
                End While
                ' Also reached at once when the document has no emitter.
                Return False
            End Get
        End Property
    End Class

    ''' <summary>A node that does work: a transition, or a page whose net does it.</summary>
    Public MustInherit Class PNMLProcess
        Inherits PNMLNode

        Protected Sub New(ByVal pos As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String, ByVal idPrefix As String)
            MyBase.New(pos, size, parent, id, idPrefix)
        End Sub
    End Class

    Public Class PNMLPage
        Inherits PNMLProcess

        Public ReadOnly Property net As PNMLNet

        Public Sub New(ByVal pos As Point, ByVal size As Size, ByVal parent As PNMLNet, Optional ByVal id As String = "", Optional ByVal netId As String = "")
            MyBase.New(pos, size, parent, id, "pg")
            ' The net takes the page's id, possibly a generated one, when no net id is given.
            If netId = "" Then netId = Me.id
            ' Passing the page lets the net find its document through it.
            net = New PNMLNet(Me, netId)
        End Sub

        Public Overrides Sub accept(ByVal visitor As visitEPNML)
            visitor.visitPage(Me)
        End Sub
    End Class

    ''' <summary>A page drawn in line, with no net of its own.</summary>
    Public Class PNMLInPage
        Inherits PNMLNode

        Public Sub New(ByVal pos As Point, ByVal size As Size, ByVal parent As PNMLNet, Optional ByVal id As String = "")
            MyBase.New(pos, size, parent, id, "ip")
        End Sub

        Public Overrides Sub accept(ByVal visitor As visitEPNML)
            visitor.visitInPage(Me)
        End Sub
    End Class

    Public Class PNMLComment
        Inherits PNMLNode

        Public Sub New(ByVal pos As Point, ByVal size As Size, ByVal parent As PNMLNet, Optional ByVal id As String = "")
            MyBase.New(pos, size, parent, id, "c")
        End Sub

        Public Overrides Sub accept(ByVal visitor As visitEPNML)
            visitor.visitComment(Me)
        End Sub
    End Class

    ''' <summary>A place, or a reference to a place that stands elsewhere.</summary>
    Public MustInherit Class PNMLRefOrPlace
        Inherits PNMLNode

        Protected Sub New(ByVal pos As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String, ByVal idPrefix As String)
            MyBase.New(pos, size, parent, id, idPrefix)
        End Sub

        Public MustOverride ReadOnly Property MyPlace As PNMLPlace

        ''' <summary>Every place takes the flow types; a store also takes arcs of any other named type.</summary>
        Public Function CanBeConnectedToUsing(ByVal arcType As String) As Boolean
            ' The three flow types are accepted by any place. Any other non-empty type is accepted
            ' only when the resolved place is a store.
            If PNMLTransPlaceArc.isDirectedChannelType(arcType) Then Return True
            Return MyPlace.IsStore AndAlso arcType <> ""
        End Function
    End Class

    Public Class PNMLTokenContent
        Public Sub New()
        End Sub

        ''' <summary>The case the token belongs to in a simulation; Nothing for tokens of the initial marking.</summary>
        Public Property tokenCase As PNMLCase
    End Class

    Public Class PNMLPlace
        Inherits PNMLRefOrPlace

        Public ReadOnly Property IsStore As Boolean
        Public ReadOnly Property IsCaseSensitive As Boolean
        ''' <summary>
        ''' The initial tokens; PNMLGameState copies them into its marking when it starts.
        ''' </summary>
        Public ReadOnly Property Marking As New List(Of PNMLTokenContent)

        Public Sub New(ByVal store As Boolean, ByVal caseSensitive As Boolean, ByVal pos As Point, ByVal size As Size, ByVal parent As PNMLNet, Optional ByVal id As String = "")
            MyBase.New(pos, size, parent, id, "p")
            IsStore = store
            IsCaseSensitive = caseSensitive
        End Sub

        Public Overrides ReadOnly Property MyPlace As PNMLPlace
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The transitions that consume from this place or from a reference to it.</summary>
        Friend Function Consumers() As IEnumerable(Of PNMLTransition)
            ' Searches the arcs of the whole document, so arcs on any page, and arcs attached to a
            ' reference to this place, are counted. Only arcs that consume at least one token
            ' count.
            Return document.AllArcs().OfType(Of PNMLTransPlaceArc)() _
                .Where(Function(a) a.NrTokensConsumed > 0 AndAlso a.PlaceNode.MyPlace Is Me) _
                .Select(Function(a) a.Transition).ToArray()
        End Function

        Public Overrides Sub accept(ByVal visitor As visitEPNML)
            visitor.visitPlace(Me)
        End Sub
    End Class

    ''' <summary>The line drawn from a reference place to the place it refers to.</summary>
    Public Class PNMLReferenceArc
        Public Property SupportPoints As New Points()
    End Class

    Public Class PNMLReferencePlace
        Inherits PNMLRefOrPlace

        Public ReadOnly Property Ref As PNMLRefOrPlace
        Public ReadOnly Property Arc As New PNMLReferenceArc()

        Public Sub New(ByVal pos As Point, ByVal size As Size, ByVal ref As PNMLRefOrPlace, ByVal parent As PNMLNet, Optional ByVal id As String = "")
            MyBase.New(pos, size, parent, id, "rp")
            Me.Ref = ref
        End Sub

        Public Overrides ReadOnly Property MyPlace As PNMLPlace
            Get
                ' Follows the reference chain until it reaches a place.
                Return Ref.MyPlace
            End Get
        End Property

        Public Overrides Sub accept(ByVal visitor As visitEPNML)
            visitor.visitReferencePlace(Me)
        End Sub
    End Class

    Public Class PNMLTransition
        Inherits PNMLProcess

        Public Enum e_firingSemantics
            [xor]
            filtered
            discrete
        End Enum

        Private _roles As New PNMLRoles()
        ''' <summary>
        ''' Keyed by the node that the arc is drawn to, whether a place or a reference, not by the
        ''' resolved place.
        ''' </summary>
        Private _outputWeights As New Dictionary(Of PNMLRefOrPlace, Double)

        Public Sub New(ByVal semantics As e_firingSemantics, ByVal pos As Point, ByVal size As Size, ByVal parent As PNMLNet, Optional ByVal id As String = "")
            MyBase.New(pos, size, parent, id, "t")
            firingSemantics = semantics
        End Sub

        Public Property firingSemantics As e_firingSemantics
        Public Property PreQuery As String = ""
        Public Property PostQuery As String = ""
        Public Property ProcessingCostFixed As Double
        Public Property ProcessingCostPerTimeUnit As Double
        Public Property ProcessingTimeMean As Double
        Public Property ProcessingTimeDeviation As Double

        Public Sub AddRole(ByVal role As PNMLRole)
            If Not _roles.Contains(role) Then _roles.Add(role)
        End Sub

        Public Function PossibleRoles() As IPNMLRolesRO
            Return _roles
        End Function

        Private Function arcs() As IEnumerable(Of PNMLTransPlaceArc)
            ' Scans every arc of the document on each call. A biflow arc matches both InputArcs
            ' and OutputArcs.
            Return document.AllArcs().OfType(Of PNMLTransPlaceArc)().Where(Function(a) a.Transition Is Me)
        End Function

        Friend Function InputArcs() As IEnumerable(Of PNMLTransPlaceArc)
            Return arcs().Where(Function(a) a.NrTokensConsumed > 0).ToArray()
        End Function

        Friend Function OutputArcs() As IEnumerable(Of PNMLTransPlaceArc)
            Return arcs().Where(Function(a) a.NrTokensProduced > 0).ToArray()
        End Function

        Public ReadOnly Property Postset As IList(Of PNMLRefOrPlace)
            Get
                ' Distinct lists a node once even when several output arcs go to it.
                Return OutputArcs().Select(Function(a) a.PlaceNode).Distinct().ToList()
            End Get
        End Property

        ''' <summary>An emitter consumes nothing and starts cases; a collector produces nothing and ends them.</summary>
        Public ReadOnly Property IsEmitter As Boolean
            Get
                ' For example, a transition with only outflow arcs is an emitter. One with only
                ' biflow arcs has inputs and outputs, so it is neither an emitter nor a collector,
                ' and neither is a transition with no arcs.
                Return Not InputArcs().Any() AndAlso OutputArcs().Any()
            End Get
        End Property

        Public ReadOnly Property IsCollector As Boolean
            Get
                Return InputArcs().Any() AndAlso Not OutputArcs().Any()
            End Get
        End Property

        ''' <summary>Only an XOR transition chooses one output, so only it weighs its outputs.</summary>
        Public ReadOnly Property CanHaveOutputWeights As Boolean
            Get
                Return firingSemantics = e_firingSemantics.xor
            End Get
        End Property

        Public Property OutputWeight(ByVal destination As PNMLRefOrPlace) As Double
            Get
                Dim w As Double
                ' A destination without a set weight weighs 1. With two outputs, one set to 3, the
                ' XOR draw in the game state is over a total of 4, so that output is chosen with
                ' chance 3/4.
                If _outputWeights.TryGetValue(destination, w) Then Return w
                Return 1.0
            End Get
            Set(ByVal value As Double)
                _outputWeights(destination) = value
            End Set
        End Property

        Public Function ProcessingCost(ByVal job As PNMLJob, ByVal processingTime As Double) As Double
            ' The job is not used. For example, a fixed cost of 2, a cost of 0.5 per time unit and
            ' a processing time of 4 give 2 + 0.5 * 4 = 4.
            Return ProcessingCostFixed + ProcessingCostPerTimeUnit * processingTime
        End Function

        Public Overrides Sub accept(ByVal visitor As visitEPNML)
            visitor.visitTransition(Me)
        End Sub
    End Class

    Public Interface IPNMLActor
        ReadOnly Property Name As String
        ReadOnly Property Role As PNMLRole
    End Interface

    Public Class PNMLRole
        Inherits PNMLNetElement

        ''' <summary>
        ''' Actors are made only through AddActor and are seen outside only as IPNMLActor.
        ''' </summary>
        Private Class PNMLActor
            Implements IPNMLActor

            Public Sub New(ByVal name As String, ByVal role As PNMLRole)
                Me.Name = name
                Me.Role = role
            End Sub

            Public ReadOnly Property Name As String Implements IPNMLActor.Name
            Public ReadOnly Property Role As PNMLRole Implements IPNMLActor.Role
        End Class

        Private _actors As New List(Of IPNMLActor)

        Public Sub New(ByVal name As String, ByVal doc As PNMLDocument, Optional ByVal id As String = "")
            ' A role's parent net is the document itself, and its generated id takes the prefix
            ' "r".
            MyBase.New(doc, id, "r")
            Me.name = name
            doc.AddRole(Me)
        End Sub

        Friend Sub MoveTo(ByVal doc As PNMLDocument)
            ' The role leaves its current document before _parentNet changes, because document
            ' reads _parentNet.
            document.RemoveRole(Me)
            _parentNet = doc
            doc.AddRole(Me)
        End Sub

        Public Sub AddActor(ByVal name As String)
            ' Names are not checked, so two actors may share one.
            _actors.Add(New PNMLActor(name, Me))
        End Sub

        Public ReadOnly Property Actors As IEnumerable(Of IPNMLActor)
            Get
                Return _actors.ToArray()
            End Get
        End Property

        ''' <summary>The number of actors that can play this role at the same time.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return _actors.Count
            End Get
        End Property

        Public Overrides Sub accept(ByVal visitor As visitEPNML)
            visitor.visitRole(Me)
        End Sub
    End Class

    Public MustInherit Class PNMLArc
        Inherits PNMLNetElement

        Protected Sub New(ByVal parent As PNMLNet, ByVal id As String)
            MyBase.New(parent, id, "a")
            ' Constructing an arc adds it to its parent's arc list.
            parent._arcs.Add(Me)
        End Sub

        Public MustOverride ReadOnly Property NrTokensConsumed As Integer
        Public MustOverride ReadOnly Property NrTokensProduced As Integer
        Public MustOverride ReadOnly Property FullType As String

        Public Overrides Sub accept(ByVal visitor As visitEPNML)
            visitor.visitArc(Me)
        End Sub
    End Class

    Public MustInherit Class PNMLProcessPlaceArc
        Inherits PNMLArc

        Protected Sub New(ByVal process As PNMLProcess, ByVal place As PNMLRefOrPlace, ByVal id As String)
            ' The arc belongs to the process's net, not to the net of the place. A reference place
            ' lets an arc reach a place that stands elsewhere.
            MyBase.New(process._parentNet, id)
            ProcessNode = process
            PlaceNode = place
        End Sub

        Public ReadOnly Property ProcessNode As PNMLProcess
        Public ReadOnly Property PlaceNode As PNMLRefOrPlace
        Public Property SupportPoints As New Points()
    End Class

    ''' <summary>
    ''' An arc between a transition and a place. A flow arc (inflow, outflow, biflow) counts the
    ''' tokens it consumes and produces, and its type follows from those counts; an arc of any other
    ''' type keeps the type it was given.
    ''' </summary>
    Public Class PNMLTransPlaceArc
        Inherits PNMLProcessPlaceArc

        Private _type As String
        Private _consumed As Integer
        Private _produced As Integer

        Public Sub New(ByVal arcType As String, ByVal trans As PNMLTransition, ByVal place As PNMLRefOrPlace, Optional ByVal id As String = "")
            MyBase.New(trans, place, id)
            _type = arcType
            ' The counts start from the type: inflow consumes 1, outflow produces 1, biflow does
            ' both. Any other type starts at 0 and 0, so such an arc is in neither InputArcs nor
            ' OutputArcs.
            If arcType = "inflow" OrElse arcType = "biflow" Then _consumed = 1
            If arcType = "outflow" OrElse arcType = "biflow" Then _produced = 1
        End Sub

        Public Shared Function isDirectedChannelType(ByVal arcType As String) As Boolean
            Return arcType = "inflow" OrElse arcType = "outflow" OrElse arcType = "biflow"
        End Function

        Public ReadOnly Property Transition As PNMLTransition
            Get
                Return DirectCast(ProcessNode, PNMLTransition)
            End Get
        End Property

        Public Overrides ReadOnly Property NrTokensConsumed As Integer
            Get
                Return _consumed
            End Get
        End Property

        Public Overrides ReadOnly Property NrTokensProduced As Integer
            Get
                Return _produced
            End Get
        End Property

        Public Sub setNrTokensConsumed(ByVal n As Integer)
            _consumed = n
        End Sub

        Public Sub setNrTokensProduced(ByVal n As Integer)
            _produced = n
        End Sub

        Public Overrides ReadOnly Property FullType As String
            Get
                ' A flow arc's type follows its current counts. For example, an "inflow" arc given
                ' setNrTokensProduced(1) reports "biflow". With both counts at 0 it reports
                ' "inflow".
                If Not isDirectedChannelType(_type) Then Return _type
                If _consumed > 0 AndAlso _produced > 0 Then Return "biflow"
                If _produced > 0 Then Return "outflow"
                Return "inflow"
            End Get
        End Property

        Public Sub Delete()
            ' Removes the arc from its net's list only; output weights keyed on its place node
            ' stay.
            _parentNet._arcs.Remove(Me)
        End Sub
    End Class

    ''' <summary>Visits the elements of a document; each visit does nothing unless overridden.</summary>
    Public MustInherit Class visitEPNML
        ''' <summary>
        ''' An empty body, so a subclass overrides only the visits it needs.
        ''' </summary>
        Public Overridable Sub visitNet(ByVal net As PNMLNet)
        End Sub
        Public Overridable Sub visitPlace(ByVal place As PNMLPlace)
        End Sub
        Public Overridable Sub visitReferencePlace(ByVal refPlace As PNMLReferencePlace)
        End Sub
        Public Overridable Sub visitRole(ByVal role As PNMLRole)
        End Sub
        Public Overridable Sub visitTransition(ByVal trans As PNMLTransition)
        End Sub
        Public Overridable Sub visitPage(ByVal page As PNMLPage)
        End Sub
        Public Overridable Sub visitInPage(ByVal inPage As PNMLInPage)
        End Sub
        Public Overridable Sub visitComment(ByVal comment As PNMLComment)
        End Sub
        Public Overridable Sub visitArc(ByVal arc As PNMLArc)
        End Sub
        Public Overridable Sub visitFiringSequence(ByVal fseq As PNMLFiringSequence)
        End Sub
    End Class

End Namespace

Namespace PNMLImaging
    Public Module Features
        ''' <summary>The name of an element, or its id when it has no name.</summary>
        Public Function NameToDisplay(ByVal obj As PNML.PNMLObject) As String
            ' An empty name falls back to the id.
            If obj.name <> "" Then Return obj.name
            Return obj.id
        End Function
    End Module
End Namespace
