Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The plug-in's settings, edited in a PropertyGrid and stored by the host as XML text.
''' </summary>
Public Class clsPluginSettings
    ''' <summary>
    ''' Every string property defaults to "", so default settings carry no Nothing values.
    ''' </summary>
    Public Property UNCFilePath As String = ""
    Public Property SourceCurrency As String = ""
    Public Property CategoryCode As String = ""
    Public Property CategoryDescription As String = ""
    Public Property BrandName As String = ""
    Public Property SupplierIdentifier As String = ""
    Public Property DefaultProtectedMargin As Decimal
    Public Property NominalCOGSDefault As String = ""
    Public Property NominalIncomeDefault As String = ""
    Public Property NominalAssetDefault As String = ""
    Public Property NominalWIPDefault As String = ""
    Public Property Calculations As New List(Of SellingPriceCalculation)

    ''' <summary>
    ''' An empty text gives the default settings.
    ''' </summary>
    Public Shared Function DeserializeFromXML(ByVal XML As String) As clsPluginSettings
        ' Null or empty text returns defaults instead of letting XmlSerializer fail on input with
        ' no root element.
        If String.IsNullOrEmpty(XML) Then Return New clsPluginSettings()
        Using sr As New StringReader(XML)
            ' Malformed XML or XML with the wrong root makes XmlSerializer throw
            ' InvalidOperationException.
            Return DirectCast(New XmlSerializer(GetType(clsPluginSettings)).Deserialize(sr), clsPluginSettings)
        End Using
    End Function

    Public Function SerializeToXML() As String
        Using sw As New StringWriter()
            ' All public read/write properties are written, including the Calculations list. The
            ' tests rely on this text round-tripping through DeserializeFromXML.
            Call New XmlSerializer(GetType(clsPluginSettings)).Serialize(sw, Me)
            Return sw.ToString()
        End Using
    End Function
End Class
