Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Web

Public Class YahooMap

#Region "Enumerations"

    ''' <summary>
    ''' Constantes status XML de retour YahooMap
    ''' </summary>
    ''' <remarks>http://where.yahooapis.com/gsv/V1/geocode?</remarks>
    Enum enXMLStatus
        ''' <summary>Adresse géolocalisée avec succès.</summary>
        OK = 0
        ''' <summary>Aucune adresse ne correspond.</summary>
        ZERO_RESULTS = 1
        ''' <summary>L'API dépasse le mode d'utilisation gratuite fixé par google.</summary>
        ''' <remarks>Stopper le script pendant suffisamment de temps et recommencer à la fin</remarks>
        OVER_QUERY_LIMIT = 2
        ''' <summary>Refus de geocoder l'adresse (peut être cela concerne l'utilisation de la 2ème api...)</summary>
        REQUEST_DENIED = 3
        ''' <summary>missing query</summary>
        INVALID_REQUEST
        ''' <summary>XML incoherent ou incomplète</summary>
        INVALID_XML
    End Enum

#End Region

    ''' <summary>
    ''' Retourne l'XML génère par Yahoo
    ''' </summary>
    ''' <param name="pAdresse">Adresse à géolocaliser</param>
    ''' <returns>XML</returns>
    Public Shared Function GetGeoCodeXML(ByVal pAdresse As String) As XmlDocument
        Dim MyXML As XmlDocument = New XmlDocument
        ' With no resolver, parsing never fetches external DTDs or entities.
        MyXML.XmlResolver = Nothing

        Dim myXMLString As String
        ' The address is URL-encoded so that spaces and & do not break the query; "1 rue X"
        ' becomes "1+rue+X".
        Dim myHttpWebRequest As HttpWebRequest = Net.WebRequest.Create("http://where.yahooapis.com/geocode?q=" & HttpUtility.UrlEncode(pAdresse))
        ' After 5000 ms a WebException reaches the caller.
        myHttpWebRequest.Timeout = 5000

        'Get the response  stream into a reader.
        Dim LHttpWebResponse As HttpWebResponse = myHttpWebRequest.GetResponse()
        ' The body is always decoded as ISO-8859-1, whatever the response header says.
        Dim LStreamReader As StreamReader = New StreamReader(LHttpWebResponse.GetResponseStream(), System.Text.Encoding.GetEncoding("iso-8859-1"))

        myXMLString = LStreamReader.ReadToEnd().Trim()
        LStreamReader.Close()
        LHttpWebResponse.Close()

        ' Text that is not well-formed XML throws an XmlException here.
        MyXML.InnerXml = myXMLString

        Return MyXML

    End Function

    ''' <summary>
    ''' Retourne le STATUS de la requête Yahoo Map
    ''' </summary>
    ''' <param name="pXML">XmlDocument</param>
    ''' <returns>enXMLStatus</returns>
    ''' <remarks></remarks>
    Public Shared Function XMLGetStatus(ByVal pXML As XmlDocument) As enXMLStatus
        Dim LTmp As Integer
        Dim LTmpFound As Boolean

        'Get the error value.
        Try
            ' Found must be exactly "1" for OK. A reply with several matches therefore maps to
            ' ZERO_RESULTS.
            LTmp = CInt(pXML.SelectSingleNode("/ResultSet/Error").FirstChild.Value)
            LTmpFound = pXML.SelectSingleNode("/ResultSet/Found").FirstChild.Value = "1"

            If LTmp = 0 And LTmpFound = True Then
                Return enXMLStatus.OK
            Else
                ' Error codes of 1000 and above count as a bad request. Any other non-zero code
                ' counts as no result.
                If LTmp >= 1000 Then
                    Return enXMLStatus.INVALID_REQUEST
                Else
                    Return enXMLStatus.ZERO_RESULTS
                End If
            End If

        Catch ex As Exception
            ' A missing node or a non-numeric Error value ends up here.
            Return enXMLStatus.INVALID_XML
        End Try

    End Function


    ''' <summary>
    ''' Retourne la LATITUDE dans le XML Yahoo Map
    ''' </summary>
    ''' <param name="pXML">XmlDocument</param>
    ''' <returns>String</returns>
    Public Shared Function XMLGetLatitude(ByVal pXML As XmlDocument) As String

        Try
            ' Only the first Result is read, and the value is returned as text, unparsed. A
            ' missing value gives "0", which looks the same as a real zero coordinate.
            Return pXML.SelectSingleNode("/ResultSet/Result/latitude").FirstChild.Value
        Catch ex As Exception
            Return "0"
        End Try

    End Function


    ''' <summary>
    ''' Retourne la LOGITUDE dans le XML Yahoo Map
    ''' </summary>
    ''' <param name="pXML">XmlDocument</param>
    ''' <returns>String</returns>
    Public Shared Function XMLGetLongitude(ByVal pXML As XmlDocument) As String

        Try
            Return pXML.SelectSingleNode("/ResultSet/Result/longitude").FirstChild.Value
        Catch ex As Exception
            Return "0"
        End Try

    End Function

End Class
