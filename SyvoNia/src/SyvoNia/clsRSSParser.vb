Imports System.Xml

Namespace SyvoNia
''' <summary>
''' Reads a feed that DataSet.ReadXml cannot take: each element holding plain-text children
''' becomes a row of the table named after it (channel, item, entry, ...), one column per child.
''' </summary>
Public Class clsRSSParser

    Public Function ProcessData(ByVal data As String) As DataSet
        If String.IsNullOrEmpty(data) Then Return Nothing
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        doc.LoadXml(data)
        Dim ds As New DataSet("rss")
        AddRows(ds, doc.DocumentElement)
        Return ds
    End Function

    Private Sub AddRows(ByVal ds As DataSet, ByVal el As XmlElement)
        Dim leaves As New List(Of XmlElement)
        For Each n As XmlNode In el.ChildNodes
            Dim c As XmlElement = TryCast(n, XmlElement)
            If c Is Nothing Then Continue For
            If c.SelectNodes("*").Count = 0 Then leaves.Add(c) Else AddRows(ds, c)
        Next
        If leaves.Count = 0 Then Return
        Dim tbl As DataTable = ds.Tables(el.LocalName)
        If tbl Is Nothing Then tbl = ds.Tables.Add(el.LocalName)
        Dim row As DataRow = tbl.NewRow()
        For Each c As XmlElement In leaves
            If Not tbl.Columns.Contains(c.LocalName) Then tbl.Columns.Add(c.LocalName, GetType(String))
            Dim v As String = c.InnerText
            If v = "" AndAlso c.HasAttribute("href") Then v = c.GetAttribute("href")
            ' A repeated child (several categories) is joined into one value.
            If row.IsNull(c.LocalName) Then row(c.LocalName) = v Else row(c.LocalName) = row(c.LocalName).ToString & ", " & v
        Next
        tbl.Rows.Add(row)
    End Sub

End Class
End Namespace
