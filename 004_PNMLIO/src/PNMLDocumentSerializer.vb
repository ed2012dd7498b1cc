' Reads and writes Petri-net documents in an extended PNML XML dialect through the
' IXmlSerializable contract. Reading wraps the incoming reader in a validating reader, which uses
' the schema compiled in the constructor when one is available. It loads the input into an
' XmlDocument and walks each net with shared helpers that accept values either as plain PNML
' children or inside tool-specific sections; several top-level nets are merged into one document
' as side-by-side pages. Writing hands the document to a nested visitor that emits one net, or one
' net per page when the document holds nothing but pages, and closes the writer when done. Within
' a net, nodes are parsed before arcs and arcs before output weights, because later steps look
' earlier elements up by id through the document.
Imports System.Xml
Imports System.Drawing
Public Class PNMLDocumentSerializer
    Implements System.Xml.Serialization.IXmlSerializable

    ''' <summary>
    ''' The document that reading replaces and writing emits; it starts empty, so writing before any
    ''' read produces a single empty net element.
    ''' </summary>
    Private _doc As PNML.PNMLDocument = New PNML.PNMLDocument()
    Public Property Document() As PNML.PNMLDocument
        Get
            Return _doc
        End Get
        Set(ByVal value As PNML.PNMLDocument)
            _doc = value
        End Set
    End Property

    ''' <summary>
    ''' Default validation handler: it discards every warning and error, so a document that fails
    ''' validation is still parsed.
    ''' </summary>
    Private Sub ignoreSchemaValidationEvents(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
    End Sub
    Private _validationEventHandler As Xml.Schema.ValidationEventHandler = AddressOf Me.ignoreSchemaValidationEvents
    Public Property SchemaValidationEventHandler() As Xml.Schema.ValidationEventHandler
        Get
            Return _validationEventHandler
        End Get
        Set(ByVal value As Xml.Schema.ValidationEventHandler)
            ' Nothing is ignored, so the reader always has a handler to attach; a validating
            ' reader with no handler throws on the first validation error instead of reporting it.
            If value IsNot Nothing Then _validationEventHandler = value
        End Set
    End Property

    Private _schema As Xml.Schema.XmlSchema
    Private Function getSchema() As System.Xml.Schema.XmlSchema Implements Xml.Serialization.IXmlSerializable.GetSchema
        Return _schema
    End Function

    ''' <summary>
    ''' Counts schema errors reported while the schema itself is read and compiled in the
    ''' constructor; warnings are not counted.
    ''' </summary>
    Private _nrErrorsInLastSchema As Integer = 0
    Private Sub recordSchemaValidityEvent(ByVal sender As Object, ByVal e As Xml.Schema.ValidationEventArgs)
        If e.Severity = Xml.Schema.XmlSeverityType.Error Then _nrErrorsInLastSchema += 1
    End Sub

    Public Sub New()
        Dim validationEventHandler As Xml.Schema.ValidationEventHandler = AddressOf Me.recordSchemaValidityEvent
        Try
            ' The schema file is located relative to the installation folder; if reading or
            ' compiling it throws, the schema stays Nothing and reading falls back to automatic
            ' validation.
            Dim xmlReader = New XmlTextReader(PNMLUtilities.Installation.FullPathToFile("XMLSchema\Yasper_EPNML_1_1_4.xsd"))
            _schema = Xml.Schema.XmlSchema.Read(xmlReader, validationEventHandler)
            _schema.Compile(validationEventHandler)
        Catch ex As Exception
            _schema = Nothing
        End Try
    End Sub

    Private Sub IReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        Dim validatingReader As XmlValidatingReader
        ' XmlValidatingReader only works over an XmlTextReader, so any other reader is first
        ' converted through the utility helper.
        If TypeOf reader Is XmlTextReader Then
            validatingReader = New XmlValidatingReader(reader)
        Else
            validatingReader = New XmlValidatingReader(PNMLUtilities.XML.TextReaderFromReader(reader))
        End If

        ' The handler is attached before loading, because loading the document is what drives the
        ' reader and raises the validation events.
        AddHandler validatingReader.ValidationEventHandler, _validationEventHandler
        If getSchema() IsNot Nothing Then
            validatingReader.Schemas.Add(getSchema())
            validatingReader.ValidationType = ValidationType.Schema
        Else
            validatingReader.ValidationType = ValidationType.Auto
        End If
        ' With no resolver, external resources named in the document, such as DTDs or schema
        ' locations, are not fetched.
        validatingReader.XmlResolver = Nothing
        _doc = parseAndStorePNML(validatingReader)
    End Sub

    Private Sub IWriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        ' The visitor writes the whole document and closes the writer, so nothing can be written
        ' to it after this call.
        Dim toFile As New visitCreateEPNMLFile(writer)
        toFile.visitDocument(_doc)
    End Sub

    ''' <summary>
    ''' Message and exception pair; both values are fixed by the constructor and only readable
    ''' afterwards.
    ''' </summary>
    Public Class XmlValidationEventArgs
        Private _message As String
        Private _exception As Exception

        Public Sub New(ByVal msg As String, ByVal ex As Exception)
            _message = msg
            _exception = ex
        End Sub
        Public ReadOnly Property Message() As String
            Get
                Return _message
            End Get
        End Property
        Public ReadOnly Property InnerException() As Exception
            Get
                Return _exception
            End Get
        End Property

    End Class

#Region "Parsing"

    Private Const toolName As String = "Yasper"
    ''' <summary>
    ''' Version of the running assembly, written together with the tool name on every tool-specific
    ''' wrapper element.
    ''' </summary>
    Private Shared toolVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

    Protected Shared yasperNsManager As XmlNamespaceManager
    Private Const EpnmlNamespace As String = "http://www.yasper.org/specs/epnml-1.1"
    Private Const YasperNamespace As String = "http://www.yasper.org/specs/epnml-1.1/toolspec"
    ''' <summary>
    ''' Prefix table for every XPath query in this class: pnml selects the EPNML namespace, while
    ''' yasper and the empty prefix select the tool namespace.
    ''' </summary>
    Shared Sub New()
        yasperNsManager = New XmlNamespaceManager(New NameTable())
        yasperNsManager.AddNamespace("pnml", EpnmlNamespace)
        yasperNsManager.AddNamespace("yasper", YasperNamespace)
        yasperNsManager.AddNamespace(String.Empty, YasperNamespace)
    End Sub
    ''' <summary>
    ''' A missing attribute, or a node without attributes, makes the lookup throw; that is caught
    ''' and turned into an empty string, which the numeric helpers read as 0.
    ''' </summary>
    Private Shared Function getAttributeString(ByVal node As System.Xml.XmlNode, ByVal attribute As String) As String

        Dim v As String
        Try
            v = node.Attributes.GetNamedItem(attribute).Value
        Catch ex As Exception
            v = ""
        End Try
        Return v
    End Function

    Private Shared Function getAttributeInt(ByVal node As System.Xml.XmlNode, ByVal attribute As String) As Integer
        Return toInteger(getAttributeString(node, attribute))
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match: 'true' and '1' give True, while 'false', '0', a missing
    ''' attribute and anything else, such as 'True', give False.
    ''' </summary>
    Private Shared Function getAttributeBool(ByVal node As System.Xml.XmlNode, ByVal attribute As String) As Boolean
        Dim v As String = ""
        Try
            v = node.Attributes.GetNamedItem(attribute).Value
        Catch ex As Exception
        End Try
        Select Case v
            Case "true", "1"
                Return True
            Case "false", "0"
                Return False
        End Select
        Return False
    End Function

    Private Shared Function whitespaceNormalized(ByVal s As String) As String
        ' Split with no arguments splits on whitespace and Concat joins the pieces with nothing
        ' between them, so all whitespace is removed rather than collapsed: ' 1 2 ' becomes '12'.
        Return String.Concat(s.Trim().Split())
    End Function

    ''' <summary>
    ''' Returns the node's full inner text, or an empty string when the node is absent or reading it
    ''' fails; the optional whitespace removal and dot-to-comma swap come before the unescaping.
    ''' </summary>
    Private Shared Function getElementValue(ByVal node As XmlNode, ByVal normalizeWhitespace As Boolean, ByVal replaceDot As Boolean) As String
        If node Is Nothing Then Return ""
        Dim v As String
        Try
            v = node.InnerText()
        Catch ex As Exception
            Return ""
        End Try

        If normalizeWhitespace Then
            v = whitespaceNormalized(v)
        End If
        If replaceDot Then v = v.Replace(".", ",")
        ' InnerText has already been unescaped once by the parser, so these replacements undo a
        ' second level: '&amp;lt;' stored in the file reads as '&lt;' and ends as '<'. Handling
        ' the ampersand first lets its output feed the two replacements after it.
        v = v.Replace("&amp;", "&")
        v = v.Replace("&lt;", "<")
        v = v.Replace("&gt;", ">")
        Return v
    End Function

    ''' <summary>
    ''' The whole input is loaded through the validating reader, so validation events fire during
    ''' Load, before any net is examined.
    ''' </summary>
    Private Shared Function parseAndStorePNML(ByVal rdr As XmlValidatingReader) As PNML.PNMLDocument
        Dim doc As New XmlDocument()
        doc.Load(rdr)

        If doc IsNot Nothing Then
            ' An absolute path without prefixes matches only pnml and net elements that are in no
            ' namespace.
            Dim netnodes As XmlNodeList = doc.SelectNodes("/pnml/net")

            Select Case netnodes.Count
                ' When there is no net element at all, an empty document is returned rather than
                ' Nothing.
                Case 0
                    Return New PNML.PNMLDocument()
                Case 1
                    Return parseAndStoreDocument(netnodes.Item(0)) ' only the first net
                ' With several nets, each one is parsed into its own temporary document and then
                ' copied into one new document as a page.
                Case Else
                    Dim pages As New ArrayList()
                    Dim nt As XmlNode
                    For Each nt In netnodes
                        pages.Add(parseAndStoreDocument(nt))
                    Next

                    Dim bigNet As New PNML.PNMLDocument()
                    Dim i As Integer = 0
                    For Each pg As PNML.PNMLDocument In pages
                        ' Pages are placed in a row by index: page i goes to x = i * 2 * default
                        ' width and y = 2 * default height. For example, with a default width of
                        ' 40 the third net (i = 2) lands at x = 160.
                        Dim page As New PNML.PNMLPage(New Point(i * PNML.PNMLNode.defaultSize.Width * 2, _
                                PNML.PNMLNode.defaultSize.Height * 2), _
                                PNML.PNMLNode.defaultSize, bigNet)
                        ' Copies the nodes and arcs of the temporary document into the page's
                        ' inner net; the temporary document itself is not returned.
                        page.net.copyFrom(pg.nodesThenArcsRO())
                        i += 1
                    Next
                    Return bigNet

            End Select
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates the document under the net's id, reads its role list, then reads the net's content.
    ''' </summary>
    Private Shared Function parseAndStoreDocument(ByVal docNode As XmlNode) As PNML.PNMLDocument
        If docNode Is Nothing Then Return Nothing
        Dim newDoc As New PNML.PNMLDocument(getAttributeString(docNode, "id"))

        Dim subNodes As XmlNodeList = Nothing
        Try
            ' Roles may sit directly under the net or inside a tool-specific section; any failure
            ' while locating them leaves the document without roles.
            Dim rolesnode As XmlNode = yasperSpecificElement(docNode, "roles")
            If rolesnode IsNot Nothing Then
                subNodes = yasperSpecificSubElements(rolesnode, "role")
            End If
        Catch ex As Exception

        End Try

        If subNodes IsNot Nothing Then
            For Each roleNode As XmlNode In subNodes
                Dim nm As String = pnmlAttributeValue(roleNode, "name", False)
                Dim newRole As PNML.PNMLRole = Nothing
                Dim id As String = getAttributeString(roleNode, "id")
                ' A role with an id is created under that id, so transitions can later reference
                ' it. Without an id, a role of the same name is reused or created, which merges
                ' duplicate names.
                If id <> "" Then
                    newRole = New PNML.PNMLRole(nm, newDoc, id)
                Else
                    newRole = newDoc.ExistingOrNewRoleNamed(nm)
                End If
                ' Each actor's name comes from its name/text child; an actor without one is added
                ' with an empty name.
                Dim actorsNode As XmlNodeList = yasperSpecificSubElements(roleNode, "actor")
                Dim n As String
                If actorsNode IsNot Nothing Then
                    For Each actnode As XmlNode In actorsNode
                        n = pnmlAttributeValue(actnode, "name", False)
                        newRole.AddActor(n)
                    Next
                End If
            Next
        End If

        processNetContent(docNode, newDoc)
        Return newDoc
    End Function

    ''' <summary>
    ''' Shared by the top-level net and by every non-inline page, which recurses into it for its
    ''' inner net.
    ''' </summary>
    Private Shared Sub processNetContent(ByVal netNode As XmlNode, ByVal net As PNML.PNMLNet)
        net.name = pnmlAttributeValue(netNode, "name", False)
        net.description = pnmlAttributeValue(netNode, "description", False)

        processAllReferencePlaces(netNode, net)  ' before places in the order so that reference places precede other places
        processAllPlaces(netNode, net)
        processAllTransitions(netNode, net)
        processAllPages(netNode, net)
        processAllComments(netNode, net)
        ' Arcs come after every node kind, including pages and their content, because each arc
        ' resolves its source and target ids through the document.
        processAllArcs(netNode, net)
        processAllTransitionConnectionWeights(netNode, net)  ' has to be done after arcs are processed

        ' Clamps a negative width or height to zero; non-negative dimensions pass through
        ' unchanged.
        Dim minsize As New System.Drawing.Size(0, 0)
        If net.Dimension.Height < minsize.Height Then net.Dimension = New Size(net.Dimension.Width, minsize.Height)
        If net.Dimension.Width < minsize.Width Then net.Dimension = New Size(minsize.Width, net.Dimension.Height)

    End Sub

    ''' <summary>
    ''' PNML-style attribute: a child element of that name whose text child holds the value, as in
    ''' name/text; a missing element gives an empty string.
    ''' </summary>
    Private Shared Function pnmlAttributeValue(ByVal node As XmlNode, ByVal attrName As String, ByVal normalizeWhitespace As Boolean) As String
        Dim n As XmlNode = node(attrName)
        If n Is Nothing Then Return ""
        Return getElementValue(n("text"), normalizeWhitespace, False)
    End Function

    ''' <summary>
    ''' Whitespace is removed and case ignored, so ' TRUE ' counts as true; 'false', a missing value
    ''' and unknown text are all false.
    ''' </summary>
    Private Shared Function pnmlBooleanAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Boolean
        'xs:boolean facets are “true”, “false”, “0” and “1”.
        Dim v As String = pnmlAttributeValue(node, attrname, True).ToLower()

        Select Case v
            Case "true", "1"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Accepts either a dot or a comma as the decimal separator through toHackedDouble; a missing
    ''' or unparsable value gives 0.0.
    ''' </summary>
    Private Shared Function pnmlDoubleAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Double
        'uses a dot as a decimal seperator. 
        Dim v As String = pnmlAttributeValue(node, attrname, True)
        Try
            Return toHackedDouble(v)
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Returns the first match only, or Nothing when no element is found.
    ''' </summary>
    Private Shared Function yasperSpecificElement(ByVal node As XmlNode, ByVal eltName As String) As XmlNode
        Dim xml As XmlNodeList = yasperSpecificElements(node, eltName)
        For Each n As XmlNode In xml
            Return n
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an XPath union that finds the element either directly under the node or inside a
    ''' tool-specific child whose tool attribute equals the tool name; the same name is used on both
    ''' sides of the union.
    ''' </summary>
    Private Shared Function possiblyToolspecSubNodePath(ByVal eltname As String) As String
        Dim xmlPath As String = eltname
        xmlPath += "|toolspecific[@tool='Yasper']/" + eltname
        Return xmlPath
    End Function

    Private Shared Function yasperSpecificElements(ByVal node As XmlNode, ByVal eltName As String) As XmlNodeList
        ' Prefixed tool-namespace names are tried first, and only when nothing matches are the
        ' unprefixed, no-namespace names searched, so files with and without the tool namespace
        ' both load.
        Dim xml As XmlNodeList = node.SelectNodes(possiblyToolspecSubNodePath("yasper:" + eltName), yasperNsManager)
        If xml.Count = 0 Then xml = node.SelectNodes(possiblyToolspecSubNodePath(eltName), yasperNsManager)
        Return xml
    End Function

    ''' <summary>
    ''' Scans every tool-specific section of this tool under the node and returns the first
    ''' non-empty PNML-style value; the result is empty when no section has one.
    ''' </summary>
    Private Shared Function yasperSpecificAttributeValue(ByVal node As XmlNode, ByVal attrName As String, ByVal normalizeWhitespace As Boolean) As String
        For Each n As XmlNode In node.SelectNodes("toolspecific[@tool='Yasper']", yasperNsManager)
            Dim res As String = pnmlAttributeValue(n, attrName, normalizeWhitespace)
            If res <> "" Then Return res
        Next
        Return ""
    End Function

    Private Shared Function yasperSpecificBooleanAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Boolean
        'xs:boolean facets are “true”, “false”, “0” and “1”.
        Dim v As String = yasperSpecificAttributeValue(node, attrname, True).ToLower()

        Select Case v
            Case "true", "1"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function yasperSpecificDoubleAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Double
        'uses a dot as a decimal seperator. 
        Try
            ' Parses with the current culture's number format; an InvalidCastException yields 0.0.
            Return Convert.ToDouble(yasperSpecificAttributeValue(node, attrname, True))
        Catch ex As InvalidCastException
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Tries the tool namespace, then the EPNML namespace, then no namespace, and returns the first
    ''' non-empty result; the last attempt's list is returned even when it is empty.
    ''' </summary>
    Private Shared Function yasperSpecificSubElements(ByVal node As XmlNode, ByVal eltName As String) As XmlNodeList
        If node Is Nothing Then Return Nothing
        Dim elements As XmlNodeList = node.SelectNodes("yasper:" + eltName, yasperNsManager)
        If elements Is Nothing OrElse elements.Count = 0 Then elements = node.SelectNodes("pnml:" + eltName, yasperNsManager)
        If elements Is Nothing OrElse elements.Count = 0 Then elements = node.SelectNodes(eltName, yasperNsManager)
        Return elements
    End Function

    Private Shared Function toHackedDouble(ByVal v As String) As Double
        ' Commas become dots before parsing, so '3,5' and '3.5' both give 3.5.
        Return toDouble(v.Replace(",", "."))
    End Function

    ''' <summary>
    ''' Parses with the en-US format, so the dot is the decimal separator whatever the machine's
    ''' culture; empty or unparsable text gives 0.
    ''' </summary>
    Private Shared Function toDouble(ByVal v As String) As Double
        If v = "" Then Return 0

        ' Static local: the culture object is built on the first call and reused by later calls.
        Static ycultureinfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
        Try
            Return Convert.ToDouble(v, ycultureinfo)
        Catch
            Return 0.0
        End Try
    End Function

    Private Shared Function toInteger(ByVal v As String) As Integer
        If v = "" Then Return 0
        Try
            ' The text is parsed as a double first, so '2.0' is accepted. The conversion rounds to
            ' the nearest integer with halves going to even, so '3.7' gives 4 and '2.5' gives 2.
            ' Values outside the Int32 range give 0.
            Return Convert.ToInt32(toDouble(v))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Token count taken from the initialMarking text; missing text gives 0.
    ''' </summary>
    Private Shared Function getInitialMarking(ByVal node As XmlNode) As Integer
        Return toInteger(pnmlAttributeValue(node, "initialMarking", True))
    End Function

    Private Shared Function parseAndStorePlace(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet) As PNML.PNMLPlace
        Dim id As String = getAttributeString(node, "id")

        Dim storeType As Boolean = False
        ' Only the type 'store', with case ignored after whitespace removal, makes a store place.
        If "store" = pnmlAttributeValue(node, "type", True).ToLower() Then storeType = True

        Dim caseSensitive As Boolean = parseTokenCaseSensitivity(node)
        Dim pos As Point = parsePosition(node)
        ' A missing or zero dimension falls back to the place default size.
        Dim size As Size = parseDimension(node, PNML.PNMLRefOrPlace.defaultSize)

        Dim newPlace As PNML.PNMLPlace = New PNML.PNMLPlace(storeType, caseSensitive, pos, size, parent, id)
        newPlace.name = pnmlAttributeValue(node, "name", False)
        newPlace.description = pnmlAttributeValue(node, "description", False)

        Dim initMarking As Integer = getInitialMarking(node)
        ' One empty token per unit of marking: '3' adds three tokens, while 0 or a negative value
        ' adds none because the loop does not run.
        For tknNr As Integer = 1 To initMarking
            newPlace.Marking.Add(New PNML.PNMLTokenContent())
        Next
        Return newPlace
    End Function

    ''' <summary>
    ''' Reads a reference place, which points by id at an existing place or reference place and may
    ''' carry a drawn path.
    ''' </summary>
    Private Shared Function parseAndStoreReferencePlace(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet) As PNML.PNMLReferencePlace
        Dim id As String = getAttributeString(node, "id")
        Dim refid As String = getAttributeString(node, "ref")
        Dim nm As String = pnmlAttributeValue(node, "name", False)
        Dim descr As String = pnmlAttributeValue(node, "description", False)
        Dim pos As Point = parsePosition(node)
        Dim size As Size = parseDimension(node, New Size(New Point(PNML.PNMLRefOrPlace.defaultSize.Width, PNML.PNMLRefOrPlace.defaultSize.Height)))

        Dim points As New PNML.Collections.points()
        Try
            ' Each child of pathGraphics adds one support point from its x and y attributes; a
            ' missing coordinate reads as 0.
            Dim pathNode As XmlNode = yasperSpecificElement(node, "pathGraphics")
            If pathNode IsNot Nothing Then
                Dim px As Integer
                Dim py As Integer
                For Each pnt As XmlNode In pathNode.ChildNodes
                    px = getAttributeInt(pnt, "x")
                    py = getAttributeInt(pnt, "y")
                    points.Add(New Point(px, py))
                Next
            End If
        Catch ex As Exception
        End Try

        ' The referenced element is looked up through the document; an id that is not found gives
        ' Nothing, and then no reference place is created.
        Dim refPlace As PNML.PNMLRefOrPlace = DirectCast(parent.document.NetElementByID(refid), PNML.PNMLRefOrPlace)
        If refPlace Is Nothing Then Return Nothing

        Dim newReferencePlace As New PNML.PNMLReferencePlace(pos, size, refPlace, parent, id)
        newReferencePlace.name = nm
        newReferencePlace.description = descr
        ' The parsed points become the support points of the reference place's own arc.
        newReferencePlace.Arc.SupportPoints = points
        Return newReferencePlace
    End Function

    ''' <summary>
    ''' Only the first position of the first graphics element is used; without one the node sits at
    ''' (0,0).
    ''' </summary>
    Private Shared Function parsePosition(ByVal node As XmlNode) As Point
        Dim graphNode As XmlNode
        For Each graphNode In yasperSpecificSubElements(node, "graphics")
            Dim posnode As XmlNode
            For Each posnode In yasperSpecificSubElements(graphNode, "position")
                Dim pos As Point
                pos.X = getAttributeInt(posnode, "x")
                pos.Y = getAttributeInt(posnode, "y")
                Return pos
            Next
        Next
        Return New Point(0, 0)
    End Function

    ''' <summary>
    ''' Each axis falls back on its own: x=0 with y=40 gives (default width, 40). Without any
    ''' dimension element, the whole default size is returned.
    ''' </summary>
    Private Shared Function parseDimension(ByVal node As XmlNode, ByVal defaultSize As Size) As Size
        Dim graphNode As XmlNode
        For Each graphNode In yasperSpecificSubElements(node, "graphics")
            Dim dimNode As XmlNode
            For Each dimNode In yasperSpecificSubElements(graphNode, "dimension")
                Dim size As Size
                size.Width = getAttributeInt(dimNode, "x")
                If size.Width = 0 Then size.Width = defaultSize.Width
                size.Height = getAttributeInt(dimNode, "y")
                If size.Height = 0 Then size.Height = defaultSize.Height
                Return size
            Next
        Next
        Return defaultSize
    End Function

    Private Shared Function parseTokenCaseSensitivity(ByVal node As XmlNode) As Boolean
        Return yasperSpecificBooleanAttributeValue(node, "tokenCaseSensitive")
    End Function


    ''' <summary>
    ''' Builds a transition with its type, geometry, queries, cost, timing and roles; its output
    ''' weights are read in a later pass.
    ''' </summary>
    Private Shared Function parseAndStoreTransition(ByVal transNode As XmlNode, ByVal parent As PNML.PNMLNet) As PNML.PNMLTransition
        Dim id As String = getAttributeString(transNode, "id")
        ' The type text is compared without case after whitespace removal, so 'xor' or ' X O R '
        ' selects xor semantics and anything else selects filtered semantics.
        Dim xorType As Boolean = (pnmlAttributeValue(transNode, "type", True).ToUpper() = "XOR")
        Dim pos As Point = parsePosition(transNode)
        Dim size As Size = parseDimension(transNode, PNML.PNMLNode.defaultSize)
        Dim newTrans As PNML.PNMLTransition
        If xorType Then
            newTrans = New PNML.PNMLTransition(PNML.PNMLTransition.e_firingSemantics.xor, pos, size, parent, id)
        Else
            newTrans = New PNML.PNMLTransition(PNML.PNMLTransition.e_firingSemantics.filtered, pos, size, parent, id)
        End If

        newTrans.name = pnmlAttributeValue(transNode, "name", False)
        newTrans.description = pnmlAttributeValue(transNode, "description", False)
        newTrans.PreQuery = yasperSpecificAttributeValue(transNode, "prequery", False)
        newTrans.PostQuery = yasperSpecificAttributeValue(transNode, "postquery", False)

        ' Cost and processing time are optional. A missing or unreadable value becomes 0.0 through
        ' pnmlDoubleAttributeValue, and other failures are swallowed.
        Try
            Dim costNode As XmlNode = yasperSpecificElement(transNode, "cost")
            If costNode IsNot Nothing Then
                newTrans.ProcessingCostFixed = pnmlDoubleAttributeValue(costNode, "fixed")
                newTrans.ProcessingCostPerTimeUnit = pnmlDoubleAttributeValue(costNode, "variable")
            End If
        Catch ex As Exception
        End Try

        Try
            Dim procTimeNode As XmlNode = yasperSpecificElement(transNode, "processingTime")
            If procTimeNode Is Nothing Then
                newTrans.ProcessingTimeMean = 0.0
                newTrans.ProcessingTimeDeviation = 0.0
            Else
                newTrans.ProcessingTimeMean = pnmlDoubleAttributeValue(procTimeNode, "mean")
                newTrans.ProcessingTimeDeviation = pnmlDoubleAttributeValue(procTimeNode, "deviation")
            End If
        Catch ex As Exception
        End Try

        Dim rolesNodes As XmlNodeList = Nothing
        Try
            Dim possRolesNode As XmlNode = yasperSpecificElement(transNode, "roles")
            If possRolesNode IsNot Nothing Then
                rolesNodes = yasperSpecificSubElements(possRolesNode, "role")
            End If
        Catch ex As Exception

        End Try
        If rolesNodes IsNot Nothing Then
            For Each rl As XmlNode In rolesNodes
                Dim newRole As PNML.PNMLRole = Nothing
                Try
                    Dim reference As String = getAttributeString(rl, "ref")
                    ' A ref that names no element gives Nothing, and one that names something
                    ' other than a role throws InvalidCastException, which is caught; both cases
                    ' fall through to lookup by name.
                    newRole = DirectCast(newTrans.document.NetElementByID(reference), PNML.PNMLRole)
                Catch ex As Exception

                End Try

                If newRole Is Nothing Then
                    Dim nm As String = pnmlAttributeValue(rl, "name", False)
                    ' The name may also be given as a direct text child of the role element.
                    If nm = "" Then nm = getElementValue(rl("text"), False, False)
                    newRole = newTrans.document.ExistingOrNewRoleNamed(nm)
                    ' A role found or made by name that has no actors gets one actor with an empty
                    ' name, so it is not left without actors.
                    If Not newRole.Actors.GetEnumerator.MoveNext() Then newRole.AddActor("")
                End If
                newTrans.AddRole(newRole)
            Next
        End If

        Return newTrans
    End Function

    ''' <summary>
    ''' Non-inline page: builds the page, then fills its inner net recursively with the same steps
    ''' used for the top-level net.
    ''' </summary>
    Private Shared Function parseAndStorePage(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet) As PNML.PNMLPage
        Dim id As String = getAttributeString(node, "id")
        Dim pos As Point = parsePosition(node)
        Dim size As Size = parseDimension(node, New Size(New Point(PNML.PNMLNode.defaultSize.Width, PNML.PNMLNode.defaultSize.Height)))
        Dim newPage As New PNML.PNMLPage(pos, size, parent, id, "")
        newPage.name = pnmlAttributeValue(node, "name", False)
        newPage.description = pnmlAttributeValue(node, "description", False)
        processNetContent(node, newPage.net)
        Return newPage
    End Function

    ''' <summary>
    ''' Inline page: only the id, geometry, name and description are read; no inner content is
    ''' parsed.
    ''' </summary>
    Private Shared Function parseAndStoreInPage(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet) As PNML.PNMLInPage
        Dim id As String = getAttributeString(node, "id")
        Dim pos As Point = parsePosition(node)
        Dim size As Size = parseDimension(node, New Size(New Point(PNML.PNMLNode.defaultSize.Width, PNML.PNMLNode.defaultSize.Height)))
        Dim newPage As New PNML.PNMLInPage(pos, size, parent, id)
        newPage.name = pnmlAttributeValue(node, "name", False)
        newPage.description = pnmlAttributeValue(node, "description", False)
        Return newPage
    End Function

    ''' <summary>
    ''' Comments carry only id, geometry, name and description, read the same way as for the other
    ''' nodes.
    ''' </summary>
    Private Shared Function parseAndStoreComment(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet) As PNML.PNMLComment
        Dim id As String = getAttributeString(node, "id")
        Dim pos As Point = parsePosition(node)
        Dim size As Size = parseDimension(node, New Size(New Point(PNML.PNMLNode.defaultSize.Width, PNML.PNMLNode.defaultSize.Height)))
        Dim newComment As New PNML.PNMLComment(pos, size, parent, id)
        newComment.name = pnmlAttributeValue(node, "name", False)
        newComment.description = pnmlAttributeValue(node, "description", False)
        Return newComment
    End Function

    ''' <summary>
    ''' Reads one transition–place arc. The source and target ids decide which end is the transition
    ''' and which is the place, and the direction sets the default type.
    ''' </summary>
    Private Shared Function parseAndStoreArc(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet) As PNML.PNMLTransPlaceArc
        Dim id As String = getAttributeString(node, "id")

        Dim src As String = getAttributeString(node, "source")
        Dim tgt As String = getAttributeString(node, "target")

        Dim declaredType As String = pnmlAttributeValue(node, "type", True)

        Dim points As New PNML.Collections.points()
        Try                                              'graphics of the arc: support points in <arc><graphics><position>
            For Each graphicsNode As XmlNode In yasperSpecificSubElements(node, "graphics")
                ' Every child of every graphics element counts as a point, in document order.
                For Each pnt As XmlNode In graphicsNode.ChildNodes
                    Dim px As Integer = getAttributeInt(pnt, "x")
                    Dim py As Integer = getAttributeInt(pnt, "y")
                    points.Add(New Point(px, py))
                Next
            Next
        Catch ex As Exception
        End Try

        Dim trans As PNML.PNMLTransition = Nothing
        Dim netel As PNML.PNMLRefOrPlace = Nothing
        Try
            ' If either id is unknown to the document, the arc is dropped.
            Dim sourceNetElement As PNML.PNMLNetElement = parent.document.NetElementByID(src)
            Dim targetNetElement As PNML.PNMLNetElement = parent.document.NetElementByID(tgt)
            If sourceNetElement Is Nothing OrElse targetNetElement Is Nothing Then Return Nothing
            ' This works in either direction: the end that is a transition and the end that is a
            ' place or reference place are picked out. Two transitions, or two places, leave one
            ' of the variables Nothing, and the arc is dropped.
            If TypeOf sourceNetElement Is PNML.PNMLTransition Then trans = DirectCast(sourceNetElement, PNML.PNMLTransition)
            If TypeOf targetNetElement Is PNML.PNMLTransition Then trans = DirectCast(targetNetElement, PNML.PNMLTransition)
            If TypeOf sourceNetElement Is PNML.PNMLRefOrPlace Then netel = DirectCast(sourceNetElement, PNML.PNMLRefOrPlace)
            If TypeOf targetNetElement Is PNML.PNMLRefOrPlace Then netel = DirectCast(targetNetElement, PNML.PNMLRefOrPlace)
        Catch ex As Exception
            Return Nothing
        End Try

        If trans Is Nothing OrElse netel Is Nothing Then Return Nothing

        Dim arc As PNML.PNMLTransPlaceArc
        Try
            ' Without a declared type on a non-store place, the direction sets it: place to
            ' transition is inflow, transition to place is outflow. Arcs to store places keep the
            ' empty type.
            If declaredType = "" AndAlso Not netel.MyPlace.IsStore Then
                If src = netel.id Then
                    declaredType = "inflow"
                Else
                    declaredType = "outflow"
                End If
            End If

            ' The connection check runs before the arc is built; when the connection is refused,
            ' the newly made arc is deleted again and Nothing is returned.
            Dim allowsConnection As Boolean = netel.CanBeConnectedToUsing(declaredType)
            arc = New PNML.PNMLTransPlaceArc(declaredType, trans, netel, id)

            Dim exists As PNML.PNMLTransPlaceArc = Nothing
            If Not allowsConnection AndAlso exists Is Nothing Then
                arc.Delete()
                Return Nothing
            End If

            arc.name = pnmlAttributeValue(node, "name", False)
            arc.description = pnmlAttributeValue(node, "description", False)

            ' The inscription gives a token count for the arc's actual type: 3 on an inflow arc
            ' consumes three tokens, and 3 on an outflow arc produces three. A value of 0, a
            ' missing value or any other type keeps the constructor's count.
            Dim multiplicity As Integer = toInteger(pnmlAttributeValue(node, "inscription", True))
            If multiplicity > 0 Then
                Select Case arc.fullType
                    Case "inflow"
                        arc.setNrTokensConsumed(multiplicity)
                    Case "outflow"
                        arc.setNrTokensProduced(multiplicity)
                End Select
            End If

            arc.SupportPoints = points

            If TypeOf netel Is PNML.PNMLReferencePlace AndAlso exists IsNot Nothing Then
                exists.setNrTokensConsumed(exists.NrTokensConsumed + arc.NrTokensConsumed)
                exists.setNrTokensProduced(exists.NrTokensProduced + arc.NrTokensProduced)
                arc.Delete() ' remove the old fake arc between the transition and the produce/consume places
                arc = exists
            End If

            Return arc

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Second pass over the transitions, run after the arcs so each transition's postset is
    ''' complete. Only no-namespace transition elements are selected, and a failure for one
    ''' transition does not stop the others.
    ''' </summary>
    Private Shared Sub processAllTransitionConnectionWeights(ByVal netNode As XmlNode, ByVal parent As PNML.PNMLNet)
        Dim transitions As XmlNodeList = netNode.SelectNodes("transition")
        Dim transNode As XmlNode
        For Each transNode In transitions
            Dim trans As PNML.PNMLTransition

            Try
                trans = DirectCast(parent.document.NetElementByID(getAttributeString(transNode, "id")), PNML.PNMLTransition)
                parseAndStoreTransitionConnectionWeight(transNode, trans)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Private Shared Sub parseAndStoreTransitionConnectionWeight(ByVal transNode As XmlNode, ByVal trans As PNML.PNMLTransition)
        ' A transition that cannot carry output weights skips its weight list entirely.
        If Not trans.CanHaveOutputWeights Then Return
        Dim weightNodes As XmlNodeList = Nothing
        Try
            Dim possWeightsNode As XmlNode = yasperSpecificElement(transNode, "connectionWeights")
            If possWeightsNode IsNot Nothing Then
                weightNodes = yasperSpecificSubElements(possWeightsNode, "connectionWeight")
            End If
        Catch ex As Exception
            Return
        End Try
        If weightNodes Is Nothing Then Return
        For Each wn As XmlNode In weightNodes
            Dim dest As PNML.PNMLRefOrPlace
            Dim weight As Double
            Try
                dest = DirectCast(trans.document.NetElementByID(getAttributeString(wn, "connection")), PNML.PNMLRefOrPlace)
                weight = pnmlDoubleAttributeValue(wn, "weight")
                ' Weights of 0 and 1 are not stored, and a missing or unparsable weight reads as
                ' 0, so it is skipped too; targets outside the postset are also skipped. For
                ' example, weight '0,25' on a postset place is stored as 0.25.
                If (weight <> 0.0 AndAlso weight <> 1.0) AndAlso trans.Postset.Contains(dest) Then trans.OutputWeight(dest) = weight
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Selects only the no-namespace place children of this net node, not places nested in pages.
    ''' </summary>
    Private Shared Sub processAllPlaces(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet)
        Dim places As XmlNodeList
        Try
            places = node.SelectNodes("place")
            Dim placeNode As XmlNode
            For Each placeNode In places
                parseAndStorePlace(placeNode, parent)
            Next
        Finally
        End Try
    End Sub

    Private Shared Sub processAllReferencePlaces(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet)
        Dim places As XmlNodeList
        Try
            places = node.SelectNodes("referencePlace")
            Dim placeNode As XmlNode
            For Each placeNode In places
                parseAndStoreReferencePlace(placeNode, parent)
            Next
        Finally
        End Try
    End Sub

    Private Shared Sub processAllTransitions(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet)
        Dim transitions As XmlNodeList
        Try
            transitions = node.SelectNodes("transition")
            Dim transitionNode As XmlNode
            For Each transitionNode In transitions
                parseAndStoreTransition(transitionNode, parent)
            Next
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The tool-specific inline flag chooses between a bare inline page and a full page whose
    ''' content is parsed recursively.
    ''' </summary>
    Private Shared Sub processAllPages(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet)
        Dim pages As XmlNodeList
        Try
            pages = node.SelectNodes("page")
            Dim pageNode As XmlNode
            For Each pageNode In pages
                Dim inline As Boolean = yasperSpecificBooleanAttributeValue(pageNode, "inline")
                If inline Then
                    parseAndStoreInPage(pageNode, parent)
                Else
                    parseAndStorePage(pageNode, parent)
                End If
            Next
        Finally
        End Try
    End Sub

    Private Shared Sub processAllComments(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet)
        Dim comments As XmlNodeList
        Try
            ' Comments are tool-specific elements, found either directly under the net or inside a
            ' tool-specific section.
            comments = yasperSpecificElements(node, "comment")
            Dim commentNode As XmlNode
            For Each commentNode In comments
                parseAndStoreComment(commentNode, parent)
            Next
        Finally
        End Try
    End Sub

    Private Shared Sub processAllArcs(ByVal node As XmlNode, ByVal parent As PNML.PNMLNet)
        Dim arcs As XmlNodeList
        Try
            arcs = node.SelectNodes("arc")
            Dim arcNode As XmlNode
            For Each arcNode In arcs
                parseAndStoreArc(arcNode, parent)
            Next
        Finally
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Visitor that turns a document into EPNML XML through the given writer. The open or closed
    ''' state of the tool-specific wrapper makes call order matter, because PNML attributes written
    ''' while the wrapper is open end up inside it.
    ''' </summary>
    Private Class visitCreateEPNMLFile
        Inherits PNML.visitEPNML

        Private _xmlTextWriter As System.Xml.XmlWriter
        ''' <summary>
        ''' Numbers generated arc ids; each writer run has its own factory.
        ''' </summary>
        Private arcIdGenerator As New PNMLUtilities.IdFactory()
        ''' <summary>
        ''' True while a toolspecific element is open, which lets consecutive tool attributes share
        ''' one wrapper.
        ''' </summary>
        Private _withinToolSpecific As Boolean = False
        ''' <summary>
        ''' The en-US format writes numbers with a dot, the separator the reader parses.
        ''' </summary>
        Private Shared ycultureinfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")

        Public Sub New(ByVal output As System.Xml.XmlWriter)
            _xmlTextWriter = output
        End Sub

        ''' <summary>
        ''' Writes the PNML form name/text that pnmlAttributeValue reads back.
        ''' </summary>
        Private Sub writePNMLAttribute(ByVal name As String, ByVal value As String)
            _xmlTextWriter.WriteStartElement(name)
            _xmlTextWriter.WriteElementString("text", value)
            _xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Opens the tool-specific wrapper if needed but leaves it open; the caller must close it
        ''' with beOutsideToolSpecific before writing standard PNML content.
        ''' </summary>
        Private Sub writeYasperAttribute(ByVal name As String, ByVal value As String)
            beInSideToolSpecific()
            _xmlTextWriter.WriteStartElement(name, YasperNamespace)
            _xmlTextWriter.WriteElementString("text", value)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalPNMLAttribute(ByVal name As String, ByVal value As String)
            If value <> "" Then writePNMLAttribute(name, value)
        End Sub

        Private Sub writeOptionalYasperAttribute(ByVal name As String, ByVal value As String)
            If value <> "" Then writeYasperAttribute(name, value)
        End Sub

        ''' <summary>
        ''' False is not written at all, and the reader treats absence as False.
        ''' </summary>
        Private Sub writeBooleanYasperAttribute(ByVal name As String, ByVal value As Boolean)
            If value Then writeYasperAttribute(name, "true")
        End Sub

        Private Sub writeObjectProperties(ByVal obj As PNML.PNMLObject)
            ' The id has to come first after the start tag, because XML attributes cannot be
            ' written after child elements.
            _xmlTextWriter.WriteAttributeString("id", obj.id.ToString())
            writeOptionalPNMLAttribute("name", obj.name)
            writeOptionalPNMLAttribute("description", obj.description)
        End Sub

        Private Sub writePosition(ByVal pos As Point)
            _xmlTextWriter.WriteStartElement("position")
            _xmlTextWriter.WriteAttributeString("x", pos.X.ToString())
            _xmlTextWriter.WriteAttributeString("y", pos.Y.ToString())
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeDimension(ByVal size As Size)
            _xmlTextWriter.WriteStartElement("dimension")
            _xmlTextWriter.WriteAttributeString("x", size.Width.ToString())
            _xmlTextWriter.WriteAttributeString("y", size.Height.ToString())
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalNetGraphics(ByVal net As PNML.PNMLNet)
            ' Point.IsEmpty and Size.IsEmpty mean all zeros, so a net at (0,0) with zero size
            ' writes no graphics and reads back with the same zeros.
            If net.Position.IsEmpty AndAlso net.Dimension.IsEmpty Then Return
            _xmlTextWriter.WriteStartElement("graphics")
            If Not net.Position.IsEmpty Then writePosition(net.Position)
            If Not net.Dimension.IsEmpty Then writeDimension(net.Dimension)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalNodeGraphics(ByVal node As PNML.PNMLNode)
            ' A node centred at (0,0) writes no graphics; parsePosition gives (0,0) for it anyway,
            ' and its size then reads back as the default.
            If node.Center.IsEmpty Then Return
            _xmlTextWriter.WriteStartElement("graphics")
            writePosition(node.Center)
            If Not node.Dimension.IsEmpty Then writeDimension(node.Dimension)
            _xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Writes bare position elements without a wrapper; callers supply the enclosing graphics
        ''' or pathGraphics element.
        ''' </summary>
        Private Sub writeOptionalArcGraphics(ByVal supPts As PNML.Collections.Points)
            For Each pnt As Point In supPts
                _xmlTextWriter.WriteStartElement("position")
                _xmlTextWriter.WriteAttributeString("x", pnt.X.ToString())
                _xmlTextWriter.WriteAttributeString("y", pnt.Y.ToString())
                _xmlTextWriter.WriteEndElement()
            Next
        End Sub

        ''' <summary>
        ''' Wraps the roles in a tool-namespace roles element inside the tool-specific section and
        ''' closes the section afterwards; nothing is written for an empty list.
        ''' </summary>
        Private Sub writeRoles(ByVal roles As PNML.Collections.IPNMLRoles)
            If roles.IsEmpty() Then Return
            beInSideToolSpecific()
            _xmlTextWriter.WriteStartElement("roles", YasperNamespace)

            For Each Role As PNML.PNMLRole In roles
                Role.accept(Me)
            Next
            _xmlTextWriter.WriteEndElement()
            beOutsideToolSpecific()
        End Sub

        Private Sub writeDocumentProperties(ByVal net As PNML.PNMLNet)
            ' The type attribute carries the EPNML namespace string, and it has to precede the
            ' child elements written next.
            _xmlTextWriter.WriteAttributeString("type", EpnmlNamespace)
            writeObjectProperties(net)
            writeOptionalNetGraphics(net)
            writeRoles(net.document.Roles)
        End Sub

        Private Sub writeProcessProperties(ByVal transOrPage As PNML.PNMLProcess)
            writeNodeProperties(transOrPage)
        End Sub

        Private Sub writePageProperties(ByVal page As PNML.PNMLPage)
            writeProcessProperties(page)
        End Sub

        ''' <summary>
        ''' Nodes are written before arcs; roles among the nodes are skipped because the net header
        ''' already writes them.
        ''' </summary>
        Private Sub writeNetMembers(ByVal net As PNML.PNMLNet)
            Dim n As PNML.PNMLNetElement
            For Each n In net.Nodes
                If Not TypeOf n Is PNML.PNMLRole Then n.accept(Me)
            Next

            Dim a As PNML.PNMLArc
            For Each a In net.arc()
                a.accept(Me)
            Next
        End Sub

        Private Sub writeNodeProperties(ByVal node As PNML.PNMLNode)
            writeObjectProperties(node)
            writeOptionalNodeGraphics(node)
        End Sub

        ''' <summary>
        ''' Closes the wrapper opened by the case-sensitivity flag, so the PNML attributes that
        ''' follow are written outside it.
        ''' </summary>
        Private Sub writeRefOrPlaceProperties(ByVal refOrP As PNML.PNMLRefOrPlace)
            writeNodeProperties(refOrP)
            writeBooleanYasperAttribute("tokenCaseSensitive", refOrP.MyPlace.IsCaseSensitive)
            beOutsideToolSpecific()
        End Sub

        ''' <summary>
        ''' Writes a firing sequence as a document of its own and closes the writer.
        ''' </summary>
        Public Overrides Sub visitFiringSequence(ByVal fseq As PNML.Collections.PNMLFiringSequence)
            _xmlTextWriter.WriteStartDocument()
            _xmlTextWriter.WriteStartElement("firingSequence")

            For Each f As PNML.Collections.PNMLFiring In fseq
                visitFiring(f)
            Next
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndDocument()
            _xmlTextWriter.Close()
        End Sub

        Private Sub visitFiring(ByVal f As PNML.Collections.PNMLFiring)
            _xmlTextWriter.WriteStartElement("firing")
            ' The role attribute holds the id of the transition that fired. Consumed places are
            ' listed under consume and produced ones under produce, with one token element per
            ' place entry.
            _xmlTextWriter.WriteAttributeString("role", f.transition.id)

            _xmlTextWriter.WriteAttributeString("time", f.time.ToString())
            _xmlTextWriter.WriteStartElement("consume")
            For Each place As PNML.PNMLPlace In f.loss
                _xmlTextWriter.WriteStartElement("token")
                _xmlTextWriter.WriteAttributeString("place", place.id)
                _xmlTextWriter.WriteEndElement()
            Next
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteStartElement("produce")
            For Each place As PNML.PNMLPlace In f.gain
                _xmlTextWriter.WriteStartElement("token")
                _xmlTextWriter.WriteAttributeString("place", place.id)
                _xmlTextWriter.WriteEndElement()
            Next
            _xmlTextWriter.WriteEndElement()

            _xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Orders nodes by centre x, which gives left-to-right order.
        ''' </summary>
        Private Function byCx(ByVal n1 As PNML.PNMLNode, ByVal n2 As PNML.PNMLNode) As Integer
            Return n1.cX.CompareTo(n2.cX)
        End Function

        ''' <summary>
        ''' True as soon as one node or arc is not a page; False for a document that holds only
        ''' pages or nothing at all.
        ''' </summary>
        Private Shared ReadOnly Property containsNonPage(ByVal net As PNML.PNMLNet) As Boolean
            Get
                For Each n As PNML.PNMLNetElement In net.NodesThenArcsRO()
                    If Not TypeOf n Is PNML.PNMLPage Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Splits a document made only of pages into one net per page, the inverse of the reader
        ''' merging several nets into side-by-side pages.
        ''' </summary>
        Private Sub visitPossiblyMultiNet(ByVal doc As PNML.PNMLDocument)
            If containsNonPage(doc) Then ' or only pages that are in page- not EPNML1.1 preferred format
                visitNet(doc)
                Exit Sub
            End If
            Dim sorted As New PNML.Collections.PNMLSortableNodes(AddressOf byCx)

            Dim p As PNML.PNMLPage
            For Each p In doc.page
                sorted.Add(p)
            Next

            ' With zero or one page, the document is written as a single net.
            If sorted.Count() <= 1 Then
                visitNet(doc)
            Else
                ' Sorting left to right matches the order in which the reader lays out merged
                ' nets, so an unmoved document writes its nets back in the order they were read.
                sorted.Sort()
                Dim pg As PNML.PNMLPage
                For Each pg In sorted
                    visitNet(pg.net)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Entry point: wraps everything in a pnml root and closes the writer at the end.
        ''' </summary>
        Friend Sub visitDocument(ByVal doc As PNML.PNMLDocument)
            _xmlTextWriter.WriteStartDocument()
            _xmlTextWriter.WriteStartElement("pnml")
            visitPossiblyMultiNet(doc)
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndDocument()
            _xmlTextWriter.Close()
        End Sub

        Public Overrides Sub visitNet(ByVal net As PNML.PNMLNet)
            _xmlTextWriter.WriteStartElement("net")
            writeDocumentProperties(net)

            writeNetMembers(net)

            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitPlace(ByVal place As PNML.PNMLPlace)
            _xmlTextWriter.WriteStartElement("place")
            writeRefOrPlaceProperties(place)

            ' These are written after writeRefOrPlaceProperties has closed the tool wrapper, so
            ' they stay standard PNML children.
            If place.IsStore Then
                writePNMLAttribute("type", "store")
            End If
            ' Only the number of tokens is written; the reader recreates that many empty tokens.
            If place.Marking.Count <> 0 Then
                writePNMLAttribute("initialMarking", place.Marking.Count.ToString())
            End If
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitReferencePlace(ByVal refPlace As PNML.PNMLReferencePlace)
            _xmlTextWriter.WriteStartElement("referencePlace")
            ' The ref attribute must be written before the property elements, since attributes
            ' cannot follow child content.
            _xmlTextWriter.WriteAttributeString("ref", refPlace.Ref.id.ToString())
            writeRefOrPlaceProperties(refPlace)

            ' Path points go inside the tool wrapper under pathGraphics, the element
            ' parseAndStoreReferencePlace reads them from.
            If refPlace.Arc.SupportPoints.Count() > 0 Then
                beInSideToolSpecific()
                _xmlTextWriter.WriteStartElement("pathGraphics", YasperNamespace)
                writeOptionalArcGraphics(refPlace.Arc.SupportPoints)
                _xmlTextWriter.WriteEndElement()
                beOutsideToolSpecific()
            End If

            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitRole(ByVal role As PNML.PNMLRole)
            _xmlTextWriter.WriteStartElement("role")
            writeObjectProperties(role)

            ' One actor element per actor, with a name child only when the name is non-empty; the
            ' reader adds a nameless actor with an empty name.
            For Each ac As PNML.IPNMLActor In role.Actors
                _xmlTextWriter.WriteStartElement("actor")
                writeOptionalPNMLAttribute("name", ac.Name)
                _xmlTextWriter.WriteEndElement()
            Next
            _xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' A second call while the wrapper is open writes nothing.
        ''' </summary>
        Private Sub beInSideToolSpecific()
            If _withinToolSpecific Then Exit Sub
            _xmlTextWriter.WriteStartElement("toolspecific")
            _xmlTextWriter.WriteAttributeString("tool", toolName)
            _xmlTextWriter.WriteAttributeString("version", toolVersion)
            _withinToolSpecific = True
        End Sub


        ''' <summary>
        ''' Does nothing when no wrapper is open, so callers can call it without checking.
        ''' </summary>
        Private Sub beOutsideToolSpecific()
            If Not _withinToolSpecific Then Exit Sub
            _xmlTextWriter.WriteEndElement()
            _withinToolSpecific = False
        End Sub

        Public Overrides Sub visitTransition(ByVal trans As PNML.PNMLTransition)
            _xmlTextWriter.WriteStartElement("transition")
            writeProcessProperties(trans)
            ' The XOR type is written before any tool attribute opens the wrapper, which keeps it
            ' a standard PNML child.
            If trans.firingSemantics = PNML.PNMLTransition.e_firingSemantics.xor Then
                writeOptionalPNMLAttribute("type", "XOR")
            End If

            writeOptionalYasperAttribute("prequery", trans.PreQuery)
            writeOptionalYasperAttribute("postquery", trans.PostQuery)
            If trans.IsEmitter Then writeYasperAttribute("emitter", "true")
            If trans.IsCollector Then writeYasperAttribute("collector", "true")

            ' Transition roles are written as references by id, which the reader tries first
            ' before falling back to role names.
            If Not trans.PossibleRoles.IsEmpty() Then
                beInSideToolSpecific()
                _xmlTextWriter.WriteStartElement("roles", YasperNamespace)
                For Each r As PNML.PNMLRole In trans.PossibleRoles()
                    _xmlTextWriter.WriteStartElement("role")
                    _xmlTextWriter.WriteAttributeString("ref", r.id)
                    _xmlTextWriter.WriteEndElement()
                Next
                _xmlTextWriter.WriteEndElement()
            End If

            ' Both cost values are written when either is non-zero; the reader gives 0.0 to any
            ' part that is missing.
            If trans.ProcessingCostFixed <> 0.0 OrElse trans.ProcessingCostPerTimeUnit <> 0.0 Then
                beInSideToolSpecific()
                _xmlTextWriter.WriteStartElement("cost", YasperNamespace)
                _xmlTextWriter.WriteStartElement("fixed")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingCostFixed.ToString(ycultureinfo))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteStartElement("variable")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingCostPerTimeUnit.ToString(ycultureinfo))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteEndElement()
            End If

            If trans.ProcessingTimeMean <> 0.0 OrElse trans.ProcessingTimeDeviation <> 0.0 Then
                beInSideToolSpecific()
                _xmlTextWriter.WriteStartElement("processingTime", YasperNamespace)
                _xmlTextWriter.WriteStartElement("mean")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingTimeMean.ToString(ycultureinfo))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteStartElement("deviation")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingTimeDeviation.ToString(ycultureinfo))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteEndElement()
            End If
            ' Only postset weights other than 1 are listed, in dot-decimal form, inside a
            ' connectionWeights element.
            If trans.canHaveOutputWeights Then
                beInSideToolSpecific()
                _xmlTextWriter.WriteStartElement("connectionWeights", YasperNamespace) ' requires wrapping
                For Each n As PNML.PNMLRefOrPlace In trans.Postset
                    If trans.OutputWeight(n) <> 1 Then
                        _xmlTextWriter.WriteStartElement("connectionWeight")
                        _xmlTextWriter.WriteAttributeString("connection", n.id.ToString)
                        writePNMLAttribute("weight", trans.OutputWeight(n).ToString(ycultureinfo))
                        _xmlTextWriter.WriteEndElement()
                    End If
                Next
                _xmlTextWriter.WriteEndElement()
            End If

            ' Closes whatever tool wrapper the attributes above opened before the transition
            ' element ends.
            beOutsideToolSpecific()
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitPage(ByVal page As PNML.PNMLPage)
            _xmlTextWriter.WriteStartElement("page")
            writePageProperties(page)
            writeNetMembers(page.net)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitInPage(ByVal inPage As PNML.PNMLInPage)
            _xmlTextWriter.WriteStartElement("page")
            writeNodeProperties(inPage)
            ' The inline flag tells the reader to build an inline page; no inner content is
            ' written for it.
            writeYasperAttribute("inline", "true")
            beOutsideToolSpecific()
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitComment(ByVal comment As PNML.PNMLComment)
            ' Comments live entirely inside the tool section, in the tool namespace.
            beInSideToolSpecific()
            _xmlTextWriter.WriteStartElement("comment", YasperNamespace)
            writeNodeProperties(comment)
            _xmlTextWriter.WriteEndElement()
            beOutsideToolSpecific()
        End Sub

        ''' <summary>
        ''' Writes one arc element in a fixed direction; a new id is generated for every element, so
        ''' the arc's own id is not written.
        ''' </summary>
        Private Sub writeSingularArc(ByVal arc As PNML.PNMLProcessPlaceArc, ByVal arcFullType As String)
            _xmlTextWriter.WriteStartElement("arc")
            Dim newId As String = "a" + arcIdGenerator.NextId.ToString()
            ' Skips candidate ids already used by any element or net in the document: if 'aN' is
            ' taken, the factory's next number is tried until a free one is found.
            While arc.document.NetElementByID(newId) IsNot Nothing OrElse arc.document.NetByID(newId) IsNot Nothing
                newId = "a" + arcIdGenerator.NextId.ToString()
            End While
            _xmlTextWriter.WriteAttributeString("id", newId)
            Select Case arcFullType
                Case "biflow"
                    'at this level only writes are singular
                Case "inflow"
                    _xmlTextWriter.WriteAttributeString("source", arc.PlaceNode.id)
                    _xmlTextWriter.WriteAttributeString("target", arc.ProcessNode.id)
                Case "outflow"
                    _xmlTextWriter.WriteAttributeString("source", arc.ProcessNode.id)
                    _xmlTextWriter.WriteAttributeString("target", arc.PlaceNode.id)
                Case Else
                    _xmlTextWriter.WriteAttributeString("source", arc.ProcessNode.id)
                    _xmlTextWriter.WriteAttributeString("target", arc.PlaceNode.id)
                    writeOptionalPNMLAttribute("type", arcFullType)
            End Select
            writeOptionalPNMLAttribute("name", arc.name)
            writeOptionalPNMLAttribute("description", arc.description)

            If arc.SupportPoints.Count() > 0 Then
                _xmlTextWriter.WriteStartElement("graphics")
                ' Support points are stored in one order; when a biflow arc is written as its
                ' inflow half, which runs from place to transition, they are reversed to follow
                ' that direction.
                If arc.fullType = "biflow" AndAlso arcFullType = "inflow" Then
                    writeOptionalArcGraphics(arc.SupportPoints.Reversed())
                Else
                    writeOptionalArcGraphics(arc.SupportPoints)
                End If
                _xmlTextWriter.WriteEndElement()
            End If
            _xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Only transition–place arcs are written; other arc kinds produce no output.
        ''' </summary>
        Public Overrides Sub visitArc(ByVal arc As PNML.PNMLArc)
            If Not TypeOf arc Is PNML.PNMLTransPlaceArc Then Return
            Dim tparc As PNML.PNMLTransPlaceArc = DirectCast(arc, PNML.PNMLTransPlaceArc)
            ' Directed channel types are expanded into single-token arcs: with 2 tokens consumed
            ' and 1 produced, this writes two place-to-transition arcs and one transition-to-place
            ' arc, none of them with an inscription.
            If PNML.PNMLTransPlaceArc.isDirectedChannelType(tparc.fullType) Then
                Dim i As Integer
                For i = 1 To arc.NrTokensConsumed
                    writeSingularArc(tparc, "inflow")
                Next
                For i = 1 To arc.NrTokensProduced
                    writeSingularArc(tparc, "outflow")
                Next
            Else
                ' Any other type is written as one arc that carries its type name.
                writeSingularArc(tparc, arc.FullType)
            End If
        End Sub

    End Class


End Class
