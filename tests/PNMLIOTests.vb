' Reading a PNML file into the core model and writing it back, through PNMLIO and its serializer.
Imports System.IO
Imports System.Text
Imports PNML

''' <summary>
''' Builds a small PNML net, writes it to a temporary file and reads it into the core model through
''' PNMLIO, then writes the model back out as text and reads that text in again. The net covers
''' roles with an actor, a marked place, a store place, and an XOR transition with cost, processing
''' time and a connection weight. It also has a page, a comment and arcs of several types.
''' checkDocument holds every expected value and runs on both imports, so anything the export drops
''' or changes fails the second pass. flow totals tokens per transition and place across the main
''' net and the page.
''' </summary>
Public Class PNMLIOTests
    ''' <summary>
    ''' Arc a5 targets an id no node has, and a6 is a reset arc into p1, which has no store type;
    ''' the test expects neither in the model. Arc a3 is a biflow from t2, which sits on the page,
    ''' to p2 on the main net.
    ''' </summary>
    Private Const sample As String =
        "<pnml><net id='n1'><name><text>Orders</text></name>" &
        "<roles><role id='r1'><name><text>clerk</text></name><actor><name><text>Ann</text></name></actor></role></roles>" &
        "<place id='p1'><name><text>in</text></name><graphics><position x='10' y='20'/></graphics><initialMarking><text>2</text></initialMarking></place>" &
        "<place id='p2'><name><text>out</text></name></place>" &
        "<place id='p3'><type><text>store</text></type></place>" &
        "<transition id='t1'><name><text>check</text></name><type><text>XOR</text></type>" &
        "<graphics><position x='50' y='20'/><dimension x='20' y='40'/></graphics><roles><role ref='r1'/></roles>" &
        "<cost><fixed><text>1.5</text></fixed><variable><text>2</text></variable></cost>" &
        "<processingTime><mean><text>3</text></mean><deviation><text>0.5</text></deviation></processingTime>" &
        "<connectionWeights><connectionWeight connection='p2'><weight><text>0.25</text></weight></connectionWeight></connectionWeights></transition>" &
        "<page id='pg1'><name><text>sub</text></name><graphics><position x='90' y='90'/></graphics>" &
        "<transition id='t2'><roles><role><name><text>boss</text></name></role></roles></transition></page>" &
        "<comment id='c1'><name><text>note</text></name><graphics><position x='5' y='5'/></graphics></comment>" &
        "<arc id='a1' source='p1' target='t1'><inscription><text>2</text></inscription><graphics><position x='30' y='25'/></graphics></arc>" &
        "<arc id='a2' source='t1' target='p2'/>" &
        "<arc id='a3' source='t2' target='p2'><type><text>biflow</text></type></arc>" &
        "<arc id='a4' source='t1' target='p3'><type><text>reset</text></type></arc>" &
        "<arc id='a5' source='t1' target='nowhere'/>" &
        "<arc id='a6' source='t2' target='p1'><type><text>reset</text></type></arc>" &
        "</net></pnml>"

    ''' <summary>Consumed and produced tokens and the types of all arcs between a transition and a place.</summary>
    Private Shared Function flow(ByVal doc As PNMLDocument, ByVal t As String, ByVal p As String) As String
        ' Arcs are collected from every net before summing, so one pair joined by several arcs is
        ' reported once as a total.
        Dim arcs As New List(Of PNMLTransPlaceArc)
        ' The document itself is a PNMLNet, so its own arcs come first, followed by the net of
        ' each page; a3 is found whichever of them holds it.
        For Each net As PNMLNet In New PNMLNet() {doc}.Concat(doc.page.Select(Function(pg) pg.net))
            arcs.AddRange(net.arc().OfType(Of PNMLTransPlaceArc)().Where(Function(a) a.ProcessNode.id = t AndAlso a.PlaceNode.id = p))
        Next
        ' Types that isDirectedChannelType accepts are left out. In the expected results only the
        ' reset arc shows its type, as in "0/0reset" for t1 and p3.
        Dim types As String = String.Join(",", arcs.Where(Function(a) Not PNMLTransPlaceArc.isDirectedChannelType(a.FullType)).Select(Function(a) a.FullType))
        ' For example, a1 has inscription 2 and runs from p1 into t1, giving "2/0". The biflow a3
        ' both consumes and produces one token, giving "1/1".
        Return arcs.Sum(Function(a) a.NrTokensConsumed) & "/" & arcs.Sum(Function(a) a.NrTokensProduced) & types
    End Function

    ''' <summary>
    ''' Used for the file import and again for the re-import of the exported text, so every
    ''' assertion here must hold after a round trip.
    ''' </summary>
    Private Shared Sub checkDocument(ByVal doc As PNMLDocument)
        Assert.Equal("Orders", doc.name)
        Dim p1 As PNMLPlace = DirectCast(doc.NetElementByID("p1"), PNMLPlace)
        Assert.Equal("in", p1.name)
        Assert.Equal(New Point(10, 20), p1.Center)
        Assert.Equal(2, p1.Marking.Count)
        Assert.True(DirectCast(doc.NetElementByID("p3"), PNMLPlace).IsStore)
        Dim t1 As PNMLTransition = DirectCast(doc.NetElementByID("t1"), PNMLTransition)
        Assert.Equal(PNMLTransition.e_firingSemantics.xor, t1.firingSemantics)
        Assert.Equal(New Size(20, 40), t1.Dimension)
        Assert.Equal(1.5, t1.ProcessingCostFixed)
        Assert.Equal(2.0, t1.ProcessingCostPerTimeUnit)
        Assert.Equal(3.0, t1.ProcessingTimeMean)
        Assert.Equal(0.5, t1.ProcessingTimeDeviation)
        ' The weight comes from connectionWeight's connection attribute, which names p2, and is
        ' looked up by that place node.
        Assert.Equal(0.25, t1.OutputWeight(DirectCast(doc.NetElementByID("p2"), PNMLRefOrPlace)))
        ' The role reference r1 on t1 must resolve to the role defined in the net's roles list,
        ' together with its actor.
        Dim clerk As PNMLRole = t1.PossibleRoles().Cast(Of PNMLRole)().Single()
        Assert.Equal("clerk", clerk.name)
        Assert.Equal("Ann", clerk.Actors.Single().Name)
        Dim page As PNMLPage = doc.page.Single()
        Assert.Equal("sub", page.name)
        Dim t2 As PNMLTransition = DirectCast(doc.NetElementByID("t2"), PNMLTransition)
        ' t2's role has no id and is defined inline inside the transition on the page, yet it is
        ' still found as its possible role.
        Assert.Equal("boss", t2.PossibleRoles().Cast(Of PNMLRole)().Single().name)
        Assert.Equal("note", doc.NetElementByID("c1").name)
        Assert.Equal("2/0", flow(doc, "t1", "p1"))
        Assert.Equal("0/1", flow(doc, "t1", "p2"))
        Assert.Equal("1/1", flow(doc, "t2", "p2"))
        Assert.Equal("0/0reset", flow(doc, "t1", "p3"))
        ' The arc to an unknown node and the typed arc to a place that is no store are refused.
        Assert.Equal("0/0", flow(doc, "t2", "p1"))
    End Sub

    <Fact>
    Public Sub FileReadsIntoTheModelAndWritesBackTheSameNet()
        ' A real file is used so XmlFileReader is exercised; the reader is closed before the file
        ' is deleted.
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, sample)
        Dim rdr As XmlTextReader = PNMLIO.PNMLIO.XmlFileReader(path)
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.Import(rdr)
        rdr.Close()
        File.Delete(path)
        checkDocument(doc)
        ' The refused arcs must be absent from the model entirely, not just unconnected.
        Assert.Null(doc.NetElementByID("a5"))
        Assert.Null(doc.NetElementByID("a6"))
        Dim written As New StringBuilder()
        PNMLIO.PNMLIO.Export(doc, PNMLIO.PNMLIO.XmlStringWriter(written))
        ' The arc position must survive export, written by the XML writer as a self-closing
        ' element with a space before "/>".
        Assert.Contains("<position x=""30"" y=""25"" />", written.ToString())
        ' The written text is read back through the string reader and must pass every check of the
        ' first import.
        checkDocument(PNMLIO.PNMLIO.Import(PNMLIO.PNMLIO.XmlStringReader(written.ToString())))
    End Sub
End Class
