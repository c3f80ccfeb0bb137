' Holds label-printer, layout and printing options as public fields that XmlSerializer writes to
' and reads from an XML file in a fixed directory. SaveSettings writes the file and then copies it
' over a backup, so the backup matches the last completed save. LoadSettings reads the main file
' and falls back to the backup if reading or deserializing fails; a failure there propagates to
' the caller. Fields missing from the XML keep their initializer values, so DeviceID gets a new
' GUID on any load that lacks one.
Imports System
Imports System.IO
Imports System.Xml.Serialization
Imports System.Net
Imports System.Xml

<XmlRoot("Settings")>
Public Class clsSettings

  Private Const SETTINGS_PATH As String = "\Documents and Settings\Valtatia\VelvoTix Label Printing"
  Private Const SETTINGS_FILE As String = "settings.xml"
  Private Const SETTINGS_FILE_BACKUP As String = "settings_backup.xml"

  Public LabelPrinterDpiX As Integer = 200
  Public LabelPrinterDpiY As Integer = 200
  Public LabelWidthDots As Integer = 380
  Public LabelHeightDots As Integer = 190
  Public LabelTearOffDistance As Integer = 30
  Public LabelPrinterMac As String = "AC:3F:A4:42:40:71"
  Public DeviceID As Guid = Guid.NewGuid()
  Public DeviceName As String = Dns.GetHostName()
  Public ProductDataTimestamp As DateTime = DateTime.MinValue
  Public LabelBarcodeSize As Integer = 20
  Public LabelBarcodeMargin As Integer = 5
  Public LabelPriceFontSize As Single = 40
  Public LabelPriceDollarDigits As Integer = 2
  Public LabelDescriptionFontSize As Single = 10
  Public LabelCodeFontSize As Single = 6
  Public LabelPrinterTone As Integer = 100
  Public LabelPrinterSpeed As Integer = 0
  Public LabelDescriptionWidth As Integer = 296
  Public PrintingDisablePrintButton As Boolean = False
  Public PrintingPrintBarcode As Boolean = True
  Public PrintingPrintDetails As Boolean = True
  Public PrintingPrintDate As Boolean = False

  Public Sub SaveSettings()
    If Not Directory.Exists(SETTINGS_PATH) Then Directory.CreateDirectory(SETTINGS_PATH)

    Using oStreamWriter As StreamWriter = File.CreateText(Path.Combine(SETTINGS_PATH, SETTINGS_FILE))
      oStreamWriter.Write(SaveSettingsString())
      oStreamWriter.Flush()
      oStreamWriter.Close()
    End Using

    ' The copy runs only after the writer is closed, so the backup receives the complete file;
    ' True overwrites an existing backup.
    File.Copy(Path.Combine(SETTINGS_PATH, SETTINGS_FILE), Path.Combine(SETTINGS_PATH, SETTINGS_FILE_BACKUP), True)
  End Sub

  Public Function SaveSettingsString() As String
    Dim oXmlSerializer As New XmlSerializer(GetType(clsSettings))
    Dim oXmlSerializerNamespaces As New XmlSerializerNamespaces()
    ' Mapping the empty prefix to the empty namespace stops the serializer adding the default
    ' xmlns:xsi and xmlns:xsd attributes to the root element.
    oXmlSerializerNamespaces.Add("", "")

    Using oStringWriter As New StringWriter()
      Using oXmlWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(oStringWriter,
        New Xml.XmlWriterSettings() With {.OmitXmlDeclaration = True, .Indent = True})
        oXmlSerializer.Serialize(oXmlWriter, Me, oXmlSerializerNamespaces)
      End Using

      Return oStringWriter.GetStringBuilder.ToString()
    End Using
  End Function

  Public Shared Function LoadSettings() As clsSettings
    If Not Directory.Exists(SETTINGS_PATH) Then Directory.CreateDirectory(SETTINGS_PATH)

    Dim strSettings As String = String.Empty

    Try
      Using oStreamReader As StreamReader = File.OpenText(Path.Combine(SETTINGS_PATH, SETTINGS_FILE))
        strSettings = oStreamReader.ReadToEnd()
      End Using

      Return LoadSettingsString(strSettings)
    Catch ex As Exception
      Using oStreamReader As StreamReader = File.OpenText(Path.Combine(SETTINGS_PATH, SETTINGS_FILE_BACKUP))
        strSettings = oStreamReader.ReadToEnd()
      End Using

      Return LoadSettingsString(strSettings)
    End Try
  End Function

  Public Shared Function LoadSettingsString(strSettings As String) As clsSettings
    Dim oXmlSerializer As New XmlSerializer(GetType(clsSettings))

    Using oStringReader As New StringReader(strSettings)
      ' Deserialize returns Object, which is implicitly converted to clsSettings; the serializer
      ' creates the object through its default constructor first, so field initializers run before
      ' XML values are applied.
      Return oXmlSerializer.Deserialize(oStringReader)
    End Using
  End Function


End Class
