' Sends an address to the Google Geocoding web service and reads the XML reply. GetGeoCodeXML
' fetches and parses the reply; callers pass that document to XMLGetStatus to map its status text
' onto enXMLStatus, and to XMLGetLatitude and XMLGetLongitude to read the first result's
' coordinates as text. The three readers trap every exception and return INVALID_XML or "0"
' instead.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Public Class GoogleMap
    Public Enum enXMLStatus
        OK
        ZERO_RESULTS
        OVER_QUERY_LIMIT
        REQUEST_DENIED
        INVALID_REQUEST
        ''' <summary>
        ''' Not a service status; returned for unrecognized status text or a document lacking a
        ''' status node.
        ''' </summary>
        INVALID_XML
    End Enum

    Public Shared Function GetGeoCodeXML(ByVal pAdresse As String) As System.Xml.XmlDocument

        Dim vRetour As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim vXMLString As String
        Dim vRequete As System.Net.HttpWebRequest
        Dim vResponse As System.Net.HttpWebResponse
        Dim vStreamReader As System.IO.StreamReader

        ' URL-encoding lets spaces and accented characters pass in the query string.
        vRequete = System.Net.WebRequest.Create("http://maps.googleapis.com/maps/api/geocode/xml?address=" & System.Web.HttpUtility.UrlEncode(pAdresse) & "&sensor=false")
        ' Milliseconds, so 3 seconds; a timeout or HTTP error reaches the caller as a WebException
        ' because nothing here catches it.
        vRequete.Timeout = 3000
        vResponse = vRequete.GetResponse
        vStreamReader = New System.IO.StreamReader(vResponse.GetResponseStream, System.Text.Encoding.GetEncoding("iso-8859-1"))
        vXMLString = vStreamReader.ReadToEnd.Trim
        vStreamReader.Close()
        vResponse.Close()
        ' Assigning InnerXml parses the text, so a malformed body throws XmlException here.
        vRetour.InnerXml = vXMLString

        Return vRetour

    End Function

    Public Shared Function XMLGetStatus(ByVal pXML As System.Xml.XmlDocument) As enXMLStatus

        Try

            Dim vStatus As String
            ' With no status node, SelectSingleNode returns Nothing and FirstChild throws, landing
            ' in the Catch.
            vStatus = pXML.SelectSingleNode("/GeocodeResponse/status").FirstChild.Value
            If vStatus = "OK" Then
                Return enXMLStatus.OK
            ElseIf vStatus = "ZERO_RESULTS" Then
                Return enXMLStatus.ZERO_RESULTS
            ElseIf vStatus = "OVER_QUERY_LIMIT" Then
                Return enXMLStatus.OVER_QUERY_LIMIT
            ElseIf vStatus = "REQUEST_DENIED" Then
                Return enXMLStatus.REQUEST_DENIED
            ElseIf vStatus = "INVALID_REQUEST" Then
                Return enXMLStatus.INVALID_REQUEST
            Else
                ' Any other status, such as UNKNOWN_ERROR, is no success.
                Return enXMLStatus.INVALID_XML
            End If

        Catch ex As Exception
            Return enXMLStatus.INVALID_XML
        End Try

    End Function

    Public Shared Function XMLGetLatitude(ByVal pXML As System.Xml.XmlDocument) As String

        Try
            Return pXML.SelectSingleNode("/GeocodeResponse/result/geometry/location/lat").FirstChild.Value
        Catch ex As Exception
            ' A missing lat node makes a failed lookup read as latitude "0".
            Return "0"
        End Try

    End Function

    Public Shared Function XMLGetLongitude(ByVal pXML As System.Xml.XmlDocument) As String

        Try
            Return pXML.SelectSingleNode("/GeocodeResponse/result/geometry/location/lng").FirstChild.Value
        Catch ex As Exception
            Return "0"
        End Try

    End Function

End Class
