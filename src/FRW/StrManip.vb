Imports System.IO

Namespace Global.WELNONOFRW.FRW.TTDeveloper
''' <summary>
''' Conversions between DataSets and XML text, and the message texts by code.
''' </summary>
Public Class StrManip
    Private Shared xdMessages As XmlDocument

    ''' <summary>
    ''' Reads DataSet XML into a new DataSet, with strSchema (XSD) first when one is given. Empty
    ''' text gives an empty DataSet.
    ''' </summary>
    Public Function FnXMLToDS(ByVal strXML As String, Optional ByVal strSchema As String = "") As DataSet
        Dim dsOut As New DataSet
        If Not String.IsNullOrEmpty(strSchema) Then dsOut.ReadXmlSchema(New StringReader(strSchema))
        If Not String.IsNullOrEmpty(strXML) Then dsOut.ReadXml(New StringReader(strXML))
        Return dsOut
    End Function

    ''' <summary>
    ''' The DataSet as XML with its schema inline, so that a table without rows reads back too.
    ''' </summary>
    Public Function FnDSToXML(ByVal dsIn As DataSet) As String
        Dim swOut As New StringWriter
        dsIn.WriteXml(swOut, XmlWriteMode.WriteSchema)
        Return swOut.ToString()
    End Function

    ''' <summary>
    ''' The DataSet as XML with each column an attribute of its row element, as grids read it.
    ''' </summary>
    Public Function FnXMLInAttrFrmt(ByVal dsIn As DataSet) As String
        Return FnXMLMapped(dsIn, MappingType.Attribute)
    End Function

    ''' <summary>
    ''' The DataSet as XML with each column a child element of its row element.
    ''' </summary>
    Public Function FnXMLInEltFrmt(ByVal dsIn As DataSet) As String
        Return FnXMLMapped(dsIn, MappingType.Element)
    End Function

    Private Function FnXMLMapped(ByVal dsIn As DataSet, ByVal mtCol As MappingType) As String
        Dim dsOut As DataSet = dsIn.Copy()
        For Each dtTbl As DataTable In dsOut.Tables
            For Each dcCol As DataColumn In dtTbl.Columns
                dcCol.ColumnMapping = mtCol
            Next
        Next
        Return dsOut.GetXml()
    End Function

    ''' <summary>
    ''' Every element named strTable anywhere in strXML, as the rows of one table of that name; the
    ''' row's child elements are its columns. The DAL classes read the MAINTAG request with it.
    ''' </summary>
    Public Function FnXMLTableToDS(ByVal strXML As String, ByVal strTable As String) As DataSet
        Dim xdDoc As New XmlDocument
        xdDoc.LoadXml(strXML)
        Dim dsOut As New DataSet
        Dim dtTbl As DataTable = dsOut.Tables.Add(strTable)
        For Each xnRow As XmlNode In xdDoc.GetElementsByTagName(strTable)
            Dim drRow As DataRow = dtTbl.NewRow()
            For Each xnCol As XmlNode In xnRow.ChildNodes
                If xnCol.NodeType <> XmlNodeType.Element Then Continue For
                If Not dtTbl.Columns.Contains(xnCol.Name) Then dtTbl.Columns.Add(xnCol.Name, GetType(String))
                drRow(xnCol.Name) = If(xnCol.HasChildNodes AndAlso xnCol.FirstChild.NodeType <> XmlNodeType.Text, xnCol.InnerXml, xnCol.InnerText)
            Next
            dtTbl.Rows.Add(drRow)
        Next
        Return dsOut
    End Function

    ''' <summary>
    ''' The text of message strCode in strLang (en-US where that language has none) from
    ''' Messages.xml beside the program; an unknown code gives the code itself.
    ''' </summary>
    Public Function FNReadResource(ByVal strCode As String, ByVal strLang As String, Optional ByVal strType As String = "MSG") As String
        If xdMessages Is Nothing Then
            Dim xdDoc As New XmlDocument
            xdDoc.Load(Path.Combine(AppContext.BaseDirectory, "Messages.xml"))
            xdMessages = xdDoc
        End If
        Dim xnMsg As XmlNode = Nothing
        For Each strTry As String In {strLang, "en-US"}
            For Each xnItem As XmlNode In xdMessages.DocumentElement.SelectNodes(strType)
                If xnItem.Attributes("ID").Value = strCode AndAlso String.Equals(xnItem.Attributes("LANG").Value, strTry, StringComparison.OrdinalIgnoreCase) Then xnMsg = xnItem
            Next
            If xnMsg IsNot Nothing Then Return xnMsg.InnerText
        Next
        Return strCode
    End Function
End Class
End Namespace
