' Stand-in for AOQBClient2011.CAOQBBridge, the bridge to QuickBooks, which can't be had here.
' The company file is XML: a root with one element per record, named by its list,
' whose child elements are the record's fields and its ListID.
Imports System.Xml

Namespace AOQBClient2011

    Public Class CAOQBBridge
        Private m_strCompanyFile As String
        Private m_objCompany As XmlDocument

        ' True opens the company file (a new, empty company when there is no such file yet); False saves and closes it
        Public Function ConnectToQB(ByVal bConnect As Boolean, Optional ByVal strCompanyFile As String = "") As Boolean
            If Not bConnect Then
                If m_objCompany IsNot Nothing Then m_objCompany.Save(m_strCompanyFile)
                m_objCompany = Nothing
                Return True
            End If
            If strCompanyFile = "" Then Return False
            m_strCompanyFile = strCompanyFile
            m_objCompany = New XmlDocument
            If IO.File.Exists(strCompanyFile) Then
                m_objCompany.Load(strCompanyFile)
            Else
                m_objCompany.AppendChild(m_objCompany.CreateElement("Company"))
            End If
            Return True
        End Function

        ' The records of a list, each as field name to value
        Public Function GetList(ByVal strList As String) As List(Of Dictionary(Of String, String))
            Dim colRecords As New List(Of Dictionary(Of String, String))
            For Each objRecord As XmlElement In m_objCompany.DocumentElement.SelectNodes(strList)
                Dim colFields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each objField As XmlElement In objRecord.ChildNodes.OfType(Of XmlElement)()
                    colFields(objField.Name) = objField.InnerText
                Next
                colRecords.Add(colFields)
            Next
            Return colRecords
        End Function

        ' Adds a record to a list and returns its new ListID
        Public Function AddRecord(ByVal strList As String, ByVal colFields As Dictionary(Of String, String)) As String
            Dim strListID As String = Guid.NewGuid().ToString("N")
            Dim objRecord As XmlElement = m_objCompany.CreateElement(strList)
            For Each objField In colFields.Concat({New KeyValuePair(Of String, String)("ListID", strListID)})
                objRecord.AppendChild(m_objCompany.CreateElement(objField.Key)).InnerText = objField.Value
            Next
            m_objCompany.DocumentElement.AppendChild(objRecord)
            m_objCompany.Save(m_strCompanyFile)
            Return strListID
        End Function
    End Class

End Namespace
