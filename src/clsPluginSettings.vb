''' <summary>The plug-in's settings, kept by the host as XML text and edited in its property grid.</summary>
Public Class clsPluginSettings
    Public Property APIID As Integer
    Public Property UserName As String
    Public Property Password As String
    Public Property From As String
    Public Property LocalCountryCode As Integer
    Public Property LocalMobileNumberLength As Integer
    Public Property SplitIntoSubGroupSize As Integer
    Public Property SortOrder As Byte
    Public Property Enabled As Boolean
    ''' <summary>
    ''' XmlSerializer keeps this initial value whenever the stored XML has no ServiceAddress
    ''' element, so older or partial settings still get an address.
    ''' </summary>
    Public Property ServiceAddress As String = "https://api.clickatell.com/soap/webservice.php?WSDL"

    ''' <summary>
    ''' A single shared serializer is built once, because each new XmlSerializer has to generate
    ''' serialization code for the type.
    ''' </summary>
    Private Shared ReadOnly Serializer As New Xml.Serialization.XmlSerializer(GetType(clsPluginSettings))

    Public Shared Function DeserializeFromXML(strXML As String) As clsPluginSettings
        Using sr As New IO.StringReader(strXML)
            ' Malformed XML throws an InvalidOperationException, and a Nothing argument makes
            ' StringReader throw; the Object result is converted implicitly to the return type.
            Return Serializer.Deserialize(sr)
        End Using
    End Function

    Public Function SerializeToXML() As String
        Using sw As New IO.StringWriter
            Serializer.Serialize(sw, Me)
            Return sw.ToString
        End Using
    End Function
End Class
