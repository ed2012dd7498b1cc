' Reads the PNML file named on the command line, lists its nets with their nodes and arcs, and
' writes the document back as PNML to standard output.
Imports PNML

Module Program
    Sub Main(ByVal args() As String)
        Dim rdr As XmlTextReader = PNMLIO.PNMLIO.XmlFileReader(args(0))
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.Import(rdr)
        rdr.Close()
        list(doc, "net " & doc.id)
        For Each pg As PNMLPage In doc.page
            list(pg.net, "page " & pg.id)
        Next
        Dim writer As New XmlTextWriter(Console.Out)
        writer.Formatting = Formatting.Indented
        PNMLIO.PNMLIO.Export(doc, writer)
        writer.Flush()
        Console.WriteLine()
    End Sub

    Private Sub list(ByVal net As PNMLNet, ByVal title As String)
        Console.WriteLine(title & ": " & net.Nodes.Count() & " nodes, " & net.arc().Count() & " arcs")
        For Each node As PNMLNode In net.Nodes
            Console.WriteLine("  " & node.GetType().Name.Substring(4).ToLower() & " " & node.id & " " & node.name)
        Next
        For Each a As PNMLProcessPlaceArc In net.arc().OfType(Of PNMLProcessPlaceArc)()
            Console.WriteLine("  arc " & a.id & " " & a.FullType & " " & a.ProcessNode.id & " - " & a.PlaceNode.id)
        Next
    End Sub
End Module
