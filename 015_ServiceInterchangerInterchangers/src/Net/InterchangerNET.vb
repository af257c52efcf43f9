' Base class for interchangers that move .NET objects as XML text. ObjectToString and
' StringToObject both get their XmlSerializer from XMLCacheCreate, keyed by the type's name, so
' each type's serializer is built once and then shared by all instances and threads. An object of
' Nothing becomes "", and "" becomes Nothing again, so a round trip keeps an empty value empty.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports ASCommon

Namespace Net
    Public MustInherit Class InterchangerNET
        Inherits Interchanger

        ''' <summary>
        ''' Shared across all subclasses; keys are type names as returned by Type.ToString.
        ''' </summary>
        Private Shared XMLCache As New Dictionary(Of String, XmlSerializer)

        Private Shared Function XMLCacheCreate(ByVal type As Type, ByVal key As String) As XmlSerializer
            ' The lock makes check-then-add a single step; without it two threads could both miss
            ' the key and the second Add would throw on the duplicate.
            SyncLock XMLCache
                If XMLCache.ContainsKey(key) = False Then
                    XMLCache.Add(key, New XmlSerializer(type, New Type() {}))
                End If
                Return XMLCache.Item(key)
            End SyncLock
        End Function

        Protected Enum DeSerializationType
            XML
            JSON
        End Enum

        ''' <summary>
        ''' Nothing yields ""; otherwise the object is written as indented XML, with newlines inside
        ''' values written as character entities.
        ''' </summary>
        Protected Function ObjectToString(poObjectToSerialize As Object, peType As DeSerializationType) As String
            Logging.TraceEnterMethods(Me)
            Dim sRet As String = ""
            Dim miSerializer As XmlSerializer
            If poObjectToSerialize IsNot Nothing Then
                miSerializer = XMLCacheCreate(poObjectToSerialize.GetType, poObjectToSerialize.GetType.ToString)

                Using sw As New StringWriter()
                    miSerializer.Serialize(XmlWriter.Create(sw, New XmlWriterSettings With {.Indent = True, .NewLineHandling = NewLineHandling.Entitize}), poObjectToSerialize)
                    sRet = sw.ToString
                End Using

            End If
            Logging.TraceLeaveMethods(Me)
            Return sRet

        End Function

        Protected Function StringToObject(psSerializedObject As String, poObjectType As Type, peType As DeSerializationType) As Object
            Logging.TraceEnterMethods(Me)
            Dim miRet As Object = Nothing
            'Wenn nur im CLient ein Namespace angegeben ist, kommt sonst ein Fehler. Der Namespace hat somit kein Einfluss auf das Serializing
            Dim miSerializer As XmlSerializer

            ' An empty input gives Nothing, the counterpart of ObjectToString returning "" for
            ' Nothing.
            If psSerializedObject = "" Then
                miRet = Nothing
            Else
                miSerializer = XMLCacheCreate(poObjectType, poObjectType.ToString)
                Using sr As New StringReader(psSerializedObject)
                    miRet = miSerializer.Deserialize(XmlReader.Create(sr, New XmlReaderSettings() With {.IgnoreWhitespace = False}))
                End Using
            End If
            Logging.TraceLeaveMethods(Me)

            Return miRet

        End Function

    End Class


End Namespace
