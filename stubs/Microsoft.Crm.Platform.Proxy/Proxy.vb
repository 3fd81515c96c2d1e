' Stand-in for Microsoft CRM's client proxy (Microsoft.Crm.Platform.Proxy). The CRM server can't be
' had here, so BizUser and CRMQuery answer from a plain XML data file of account, lead and contact
' records, named by the CRM_DATA environment variable. Only the members plgMSCRM calls are here.
Imports System.Xml
Imports System.Text.RegularExpressions

''' <summary>
''' The authenticated user that WhoAmI hands back and every query carries.
''' </summary>
Public Class CUserAuth
End Class

Public Class BizUser
    Public Credentials As System.Net.ICredentials
    Public Url As String

    ''' <summary>
    ''' Raises an error when the data file can't be read, as an unreachable server would.
    ''' </summary>
    Public Function WhoAmI() As CUserAuth
        CrmData()
        Return New CUserAuth
    End Function
End Class

Public Class CRMQuery
    Public Credentials As System.Net.ICredentials
    Public Url As String

    ''' <summary>
    ''' Answers a FetchXML query: the fetch's entity, its requested attributes, count, and one
    ''' filter of 'and' or 'or' with eq and like conditions. Each matching record comes back as a
    ''' result holding the requested elements as stored, attributes kept.
    ''' </summary>
    Public Function ExecuteQuery(ByVal auth As CUserAuth, ByVal fetchXml As String) As String
        If auth Is Nothing Then Throw New UnauthorizedAccessException("Not authenticated")
        Dim fetch As New XmlDocument
        fetch.LoadXml(fetchXml)
        Dim entity As XmlElement = fetch.SelectSingleNode("/fetch/entity")
        Dim count As Integer = Val(fetch.DocumentElement.GetAttribute("count"))
        Dim filter As XmlElement = entity.SelectSingleNode("filter")
        Dim found As Integer
        Dim answer As New System.Text.StringBuilder("<resultset>")
        For Each record As XmlElement In CrmData().DocumentElement.SelectNodes(entity.GetAttribute("name"))
            If count > 0 And found >= count Then Exit For
            If filter Is Nothing OrElse Matches(filter, record) Then
                found += 1
                answer.Append("<result>")
                For Each attribute As XmlElement In entity.SelectNodes("attribute")
                    Dim field As XmlElement = record(attribute.GetAttribute("name"))
                    If field IsNot Nothing Then answer.Append(field.OuterXml)
                Next
                answer.Append("</result>")
            End If
        Next
        Return answer.Append("</resultset>").ToString()
    End Function

    Private Function Matches(ByVal filter As XmlElement, ByVal record As XmlElement) As Boolean
        Dim anyOf As Boolean = (filter.GetAttribute("type") = "or")
        For Each condition As XmlElement In filter.SelectNodes("condition")
            Dim field As XmlElement = record(condition.GetAttribute("attribute"))
            Dim wanted As String = condition.GetAttribute("value")
            Dim hit As Boolean
            If field Is Nothing Then
                hit = False
            ElseIf condition.GetAttribute("operator") = "like" Then
                hit = Regex.IsMatch(field.InnerText, "^" & Regex.Escape(wanted).Replace("%", ".*").Replace("_", ".") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Else
                hit = String.Equals(field.InnerText, wanted, StringComparison.OrdinalIgnoreCase)
            End If
            If hit = anyOf Then Return hit
        Next
        Return Not anyOf
    End Function
End Class

Module CrmStore
    ''' <summary>
    ''' Reads the data file anew on each call, so edits to it are seen at once.
    ''' </summary>
    Function CrmData() As XmlDocument
        Dim path As String = Environment.GetEnvironmentVariable("CRM_DATA")
        If String.IsNullOrEmpty(path) Then Throw New System.IO.FileNotFoundException("No CRM data file: set CRM_DATA")
        CrmData = New XmlDocument
        CrmData.Load(path)
    End Function
End Module
