' Declares the contract for translating one XML reader into another reader.
Imports System.Xml

''' <summary>
''' Translates xml resources into other xml resources
''' </summary>
Public Interface IXMLFilter
    Function Translate(ByVal rdr As XmlReader) As XmlReader
End Interface
