Option Explicit On
Option Strict On

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text

''' <summary>
''' Behadlung von XML-Serialisierung
''' </summary>
''' <typeparam name="MyType"></typeparam>
''' <remarks></remarks>
Friend Class XmlSerilizationHandler(Of MyType)

    ''' <summary>
    ''' Lädt die XML-Datei und serialisiert diese in das übergebene Klassen-Objekt
    ''' </summary>
    ''' <param name="psFilename">XML-Datei, die geladen werden soll</param>
    ''' <returns>MyType - Klassenobjekt das die Nutzdaten enthält</returns>
    ''' <remarks></remarks>
    Public Function LoadFromFile(ByVal psFilename As String) As MyType
        ' Set before the Try so there is a defined result. In practice every failure throws.
        LoadFromFile = CType(Nothing, MyType)

        Dim objStreamReader As FileStream = Nothing
        Try
            Dim x As New XmlSerializer(GetType(MyType))
            objStreamReader = New FileStream(psFilename, FileMode.Open, FileAccess.Read)
            Dim reader As XmlReader = XmlReader.Create(objStreamReader)
            LoadFromFile = CType(x.Deserialize(reader), MyType)
        Catch ex As Exception
            ' Every cause (missing file, bad XML, type mismatch) ends up as this one message, and
            ' the original exception is discarded.
            Throw New Exception("Fehler beim laden der Datei!")
        Finally
            If Not (objStreamReader Is Nothing) Then
                objStreamReader.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Serialisiert den String und liefert ein Klassenobjekt zurück.
    ''' </summary>
    ''' <param name="psXml">XML-String, der geladen werden soll</param>
    ''' <returns>MyType - Klassenobjekt</returns>
    ''' <remarks></remarks>
    Public Function LoadFromString(ByVal psXml As String) As MyType
        Dim stringReader As New StringReader(psXml)
        Dim reader As New XmlTextReader(stringReader)
        ' With no resolver the reader does not fetch external entities or DTDs referenced by the
        ' XML.
        reader.XmlResolver = Nothing
        Dim serializer As New XmlSerializer(GetType(MyType))

        ' Unlike the file variant, parse errors reach the caller as the serializer's own
        ' exception, and then the readers are not closed.
        LoadFromString = CType(serializer.Deserialize(reader), MyType)

        stringReader.Close()
        reader.Close()
    End Function

    ''' <summary>
    ''' Schreibt das Klassenobjekt als XML-Datei
    ''' </summary>
    ''' <param name="psFilename">Zieldatei. Kann nicht überschrieben werden</param>
    ''' <param name="poClass">Klasse, die serialisiert werden soll</param>
    ''' <remarks></remarks>
    Public Sub SerializeToFile(ByVal psFilename As String, ByVal poClass As MyType)
        Dim objStreamWriter As StreamWriter = Nothing
        Try
            Dim x As New XmlSerializer(GetType(MyType))
            ' False replaces any existing file. The output is UTF-8 with a byte order mark.
            objStreamWriter = New StreamWriter(psFilename, False, Encoding.UTF8)
            x.Serialize(objStreamWriter, poClass)
        Catch ex As Exception
            Throw New Exception("Fehler beim serialisieren der Datei!")
        Finally
            If Not (objStreamWriter Is Nothing) Then
                objStreamWriter.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Wandelt ein Klassenobjekt in einen XML-String um
    ''' </summary>
    ''' <param name="poClass">Das zu serialisierende Klassenobjekt</param>
    ''' <returns>XML-String</returns>
    ''' <remarks></remarks>
    Public Function SerializeToString(ByVal poClass As MyType) As String
        Dim objXmlTextWriter As XmlTextWriter = Nothing
        Dim objStreamWriter As MemoryStream = Nothing
        Try
            Dim oXmlSer As New XmlSerializer(GetType(MyType))

            objStreamWriter = New MemoryStream

            ' With Encoding.UTF8 the writer puts a byte order mark in the stream. Once decoded, it
            ' becomes a leading U+FEFF character.
            objXmlTextWriter = New XmlTextWriter(objStreamWriter, Encoding.UTF8)
            oXmlSer.Serialize(objXmlTextWriter, poClass)
            ' ToArray works after writing without rewinding the stream.
            Dim sRet As String = Encoding.UTF8.GetString(objStreamWriter.ToArray)

            'Ab XML-Start kürzen
            sRet = sRet.Substring(sRet.IndexOf(Convert.ToChar(60)))

            'Ende auf > kürzen
            sRet = sRet.Substring(0, sRet.LastIndexOf(Convert.ToChar(62)) + 1)

            Return sRet
        Catch ex As Exception
            Throw New Exception("Fehler beim Serialisieren der Datei!")
        Finally
            If Not (objXmlTextWriter Is Nothing) Then
                objXmlTextWriter.Close()
            End If

            If Not (objStreamWriter Is Nothing) Then
                objStreamWriter.Close()
            End If
        End Try
    End Function
End Class
