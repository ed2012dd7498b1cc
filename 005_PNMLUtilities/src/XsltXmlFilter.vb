' Loads an XSLT stylesheet when constructed, finding it through the installation search, and
' applies it to each reader given to Translate. The transformed output comes back as a new reader.
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl

''' <summary>
''' Translates Xml using an Xslt Transform
''' </summary>
Public Class XsltXmlFilter
    Implements IXMLFilter
    Private _xsltProc As XslTransform

    ''' <summary>
    ''' Passed to every Transform call to resolve any external resources the stylesheet refers to;
    ''' one resolver serves all instances.
    ''' </summary>
    Private Shared urlResolver As New XmlUrlResolver

    ''' <summary>
    ''' Initializes a transformer from the Xslt transform located at @param xsltUrl in this installation.
    ''' </summary>
    ''' <param name="xsltUrl">Relative path, within the installation, to the XSLT file location.</param>
    Public Sub New(ByVal xsltUrl As String)
        _xsltProc = New XslTransform()
        _xsltProc.Load(Installation.FullPathToFile(xsltUrl))
    End Sub

    ''' <summary>
    ''' Transforms an XML resource
    ''' </summary>
    ''' <param name="rdr">An XmlReader at the XML to translate</param>
    ''' <returns>A reader to the transformed XML</returns>
    Public Function Translate(ByVal rdr As XmlReader) As XmlReader Implements IXMLFilter.Translate
        ' The whole input is read into an XPathDocument first, because the transform works on a
        ' navigator rather than on the forward-only reader.
        Dim xpd As New XPathDocument(rdr)
        Dim xpnav As XPathNavigator = xpd.CreateNavigator()
        Return _xsltProc.Transform(xpnav, New XsltArgumentList, urlResolver)
    End Function
End Class
