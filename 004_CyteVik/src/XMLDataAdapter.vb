' Derives an adapter from BaseAdapter and passes the XML configuration node and file name to the
' base constructor; Load calls Clear first.
Imports System.Xml

Public Class XMLDataAdapter
    Inherits BaseAdapter

    Sub New()
        MyBase.New()
    End Sub

    Sub New(config As XmlNode, XMLFile As String)
        MyBase.New(config, XMLFile)
    End Sub

    Public Overrides Sub Load(strFile As String)
        Clear()
        Throw New NotImplementedException()
    End Sub

End Class
