' BPMN to PNML through the translator's chain of stylesheets, read back with PNMLIO.
Imports System.IO
Imports PNML
Imports PNMLUtilities

''' <summary>
''' Runs BPMN text through BPMN2PNML.Translator and imports the output with PNMLIO, then checks the
''' resulting net. In the translated net each sequence flow becomes a place with the flow's id, and
''' each task, event and gateway becomes a transition with its own id. arcBetween relies on this to
''' find the arc type between a flow and a node. A sub-process that forms a simple chain is merged
''' into the main net, while one with more than one path remains a page. The last test runs a single
''' stylesheet of the chain on its own through XsltXmlFilter.
''' </summary>
Public Class TranslatorTests
    ''' <summary>
    ''' Every BPMN input shares this root, so its elements are in the BPMN model namespace.
    ''' </summary>
    Private Const bpmnStart As String = "<definitions xmlns='http://www.omg.org/spec/BPMN/20100524/MODEL'>"

    ''' <summary>start, then an exclusive gateway to task A and a sub-process chain, or to task B; both reach end.</summary>
    Friend Const orderBpmn As String = bpmnStart & "<process id='order'>" &
        "<startEvent id='start'/><exclusiveGateway id='gw'/><task id='A' name='check'/><task id='B' name='refuse'/><endEvent id='end'/>" &
        "<subProcess id='sub'><startEvent id='s1'/><task id='inner'/><endEvent id='e1'/>" &
        "<sequenceFlow id='g1' sourceRef='s1' targetRef='inner'/><sequenceFlow id='g2' sourceRef='inner' targetRef='e1'/></subProcess>" &
        "<sequenceFlow id='f1' sourceRef='start' targetRef='gw'/><sequenceFlow id='f2' sourceRef='gw' targetRef='A'/>" &
        "<sequenceFlow id='f3' sourceRef='gw' targetRef='B'/><sequenceFlow id='f4' sourceRef='A' targetRef='sub'/>" &
        "<sequenceFlow id='f5' sourceRef='sub' targetRef='end'/><sequenceFlow id='f6' sourceRef='B' targetRef='end'/>" &
        "</process></definitions>"

    Private Shared Function translated(ByVal bpmn As String) As PNMLDocument
        Return PNMLIO.PNMLIO.Import(New BPMN2PNML.Translator().Translate(PNMLIO.PNMLIO.XmlStringReader(bpmn)))
    End Function

    Private Shared Function arcBetween(ByVal doc As PNMLDocument, ByVal p As String, ByVal t As String) As String
        ' SingleOrDefault throws if two arcs join the same place and transition. Each such pair
        ' must therefore have at most one arc, and "none" marks a pair with no arc.
        Dim a As PNMLTransPlaceArc = doc.arc().OfType(Of PNMLTransPlaceArc)().SingleOrDefault(Function(x) x.PlaceNode.id = p AndAlso x.ProcessNode.id = t)
        If a Is Nothing Then Return "none"
        Return a.FullType
    End Function

    <Fact>
    Public Sub ProcessBecomesANetWithSimpleSubProcessesJoinedInPlace()
        Dim doc As PNMLDocument = translated(orderBpmn)
        ' Eight transitions: start, gw, A, B and end, plus s1, inner and e1 merged from the
        ' sub-process.
        Assert.Equal(8, doc.Nodes.OfType(Of PNMLTransition)().Count())
        ' Eight places, one for each of the flows f1 to f6 and g1, g2.
        Assert.Equal(8, doc.Nodes.OfType(Of PNMLPlace)().Count())
        Assert.Empty(doc.page)
        ' Sixteen arcs: each of the eight flow places has one arc in and one arc out.
        Assert.Equal(16, doc.arc().Count())
        Assert.Equal("check", doc.NetElementByID("A").name)
        Assert.Equal(PNMLTransition.e_firingSemantics.xor, DirectCast(doc.NetElementByID("gw"), PNMLTransition).firingSemantics)
        Assert.Equal(PNMLTransition.e_firingSemantics.filtered, DirectCast(doc.NetElementByID("A"), PNMLTransition).firingSemantics)
        Assert.Equal("outflow", arcBetween(doc, "f1", "start"))
        Assert.Equal("inflow", arcBetween(doc, "f1", "gw"))
        ' The flows into and out of the sub-process now join its first and last nodes.
        Assert.Equal("inflow", arcBetween(doc, "f4", "s1"))
        Assert.Equal("outflow", arcBetween(doc, "f5", "e1"))
        Assert.True(DirectCast(doc.NetElementByID("start"), PNMLTransition).IsEmitter)
        Assert.True(DirectCast(doc.NetElementByID("end"), PNMLTransition).IsCollector)
        ' Start emits, end collects, and the merged chain completes a path between them.
        Assert.True(doc.MayTransportTokensFromEmitorToCollector)
    End Sub

    <Fact>
    Public Sub SubProcessThatIsNoChainStaysAPage()
        ' Inserting flow g3 from s1 straight to e1 gives the sub-process two paths, so it is not
        ' merged.
        Dim doc As PNMLDocument = translated(orderBpmn.Replace("<sequenceFlow id='g2'", "<sequenceFlow id='g3' sourceRef='s1' targetRef='e1'/><sequenceFlow id='g2'"))
        Assert.Equal("sub", doc.page.Single().id)
        ' The page's own net holds s1, inner and e1.
        Assert.Equal(3, doc.page.Single().net.Nodes.OfType(Of PNMLTransition)().Count())
    End Sub

    <Fact>
    Public Sub NoProcessGivesAnEmptyNet()
        ' A definitions element with only a message yields a net with no nodes and no arcs.
        Dim doc As PNMLDocument = translated(bpmnStart & "<message id='m'/></definitions>")
        Assert.Empty(doc.Nodes)
        Assert.Empty(doc.arc())
    End Sub

    <Fact>
    Public Sub BiflowArcBecomesAnInflowAndAnOutflowArc()
        Dim filter As New XsltXmlFilter("BPMN2PNML\FromBiflowToSingleFlow.xsl")
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.Import(filter.Translate(PNMLIO.PNMLIO.XmlStringReader(
            "<pnml><net id='n'><place id='p'/><transition id='t'/><arc id='a' source='t' target='p'><type><text>biflow</text></type></arc></net></pnml>")))
        ' The single biflow arc must come back as one inflow and one outflow arc. Sorting the
        ' types makes the check independent of the order they are written in.
        Assert.Equal({"inflow", "outflow"}, doc.arc().Cast(Of PNMLArc)().Select(Function(a) a.FullType).OrderBy(Function(s) s).ToArray())
    End Sub
End Class
