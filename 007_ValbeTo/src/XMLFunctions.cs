using System;
using System.IO;
using NLog;
using System.Xml.Serialization;
using System.Xml;
using System.Collections.Generic;
using System.Linq;

namespace ValbeTo
{
    /// <summary>
    /// Hilfsklasse für die XML-Serialisierung von Objekten.
    /// </summary>
    public class XMLFunctions
    {

        /// <summary>
        /// Ermittelt über den Schlüssel einen bereits vorhandenen oder erstellt einen neuen XML-Serializer.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="key"></param>
        /// <returns></returns>
        private static XmlSerializer XMLCacheCreate(Type type, string key)
        {
            // Building an XmlSerializer generates code and is costly, so one instance per key is
            // reused. The key is the full type name, so same-named types from different assemblies
            // share one entry.
            lock (XMLCache)
            {
                if (!XMLCache.ContainsKey(key))
                {
                    XMLCache.Add(key, new XmlSerializer(type));
                }
                return XMLCache[key];
            }
        }

        /// <summary>
        /// Static field initializers run before the first call, so the cache exists even though it
        /// is declared below its first use.
        /// </summary>
        private static Dictionary<string, XmlSerializer> XMLCache = new Dictionary<string, XmlSerializer>();

        /// <summary>
        /// Schreibt ein serialisierbares Objekt als XML-Datei.
        /// </summary>
        /// <param name="psFilename"></param>
        /// <param name="poObjectToSerialize"></param>
        public static void ObjectToFile(string psFilename, object poObjectToSerialize)
        {
            // The serializer is chosen by the runtime type, so a derived object is written as
            // itself. A null object throws.
            XmlSerializer serializer = XMLCacheCreate(poObjectToSerialize.GetType(), poObjectToSerialize.GetType().ToString());

            // An existing file is overwritten.
            StreamWriter myWriter = new StreamWriter(psFilename);
            // Entitize writes carriage returns, and line breaks in attributes, as character
            // references, so they survive line-end normalization when the file is read back.
            serializer.Serialize(
                      XmlWriter.Create(myWriter,
                          new XmlWriterSettings()
                          {
                              Indent = true,
                              NewLineHandling = NewLineHandling.Entitize
                          }),
                      poObjectToSerialize
                     );

            myWriter.Close();
        }

        /// <summary>
        /// Deserialisiere ein Objekt aus einer XML-Datei aus dem Dateisystem
        /// </summary>
        /// <param name="psFilename"></param>
        /// <param name="TargetType"></param>
        /// <returns></returns>
        public static object FileToObject(string psFilename, Type TargetType)
        {
            // Create an XmlSerializer for the target type.
            XmlSerializer serializer = XMLCacheCreate(TargetType, TargetType.ToString());

            // To read the file, create a FileStream.
            StreamReader myStream = new StreamReader(psFilename);
            XmlReaderSettings xs = new XmlReaderSettings();
            // Whitespace-only nodes are handed to the serializer instead of being dropped by the
            // reader.
            xs.IgnoreWhitespace = false;
            XmlReader reader = XmlReader.Create(myStream, xs);

            // Call the Deserialize method and cast to the object type.
            object retval = serializer.Deserialize(reader);

            myStream.Close();

            return retval;
        }

        /// <summary>
        /// Deserialisiert ein Objekt aus einem Stream
        /// </summary>
        /// <param name="poStream"></param>
        /// <param name="TargetType"></param>
        /// <returns></returns>
        public static object StreamToObject(StreamReader poStream, Type TargetType)
        {
            XmlSerializer serializer = XMLCacheCreate(TargetType, TargetType.ToString());

            XmlReaderSettings xs = new XmlReaderSettings();
            xs.IgnoreWhitespace = false;
            XmlReader reader = XmlReader.Create(poStream, xs);

            object retval = serializer.Deserialize(reader);

            // Closes the caller's reader, so the stream cannot be used after this call.
            poStream.Close();

            return retval;
        }

        /// <summary>
        /// Deserialisieren eines Objekts aus einem Byte-Arry.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="poBuffer"></param>
        /// <returns></returns>
        public static T BytesToObject<T>(byte[] poBuffer)
        {
            // den Objektdatenstring wandeln...
            StreamReader memoryStream = new StreamReader(new System.IO.MemoryStream(poBuffer) { Position = 0 }, false);
            XmlReader objectGraphDocumentDataReader = XmlReader.Create(memoryStream);
            return (T)XMLCacheCreate(typeof(T), typeof(T).ToString()).Deserialize(objectGraphDocumentDataReader);
        }



        /// <summary>
        /// Deserialisiert ein Objekt aus einem String heraus.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="psXMLString"></param>
        /// <returns></returns>
        public static T StringToObject<T>(string psXMLString)
        {
            // Unlike the Type overload, there is no empty check here: null or empty input ends in
            // an exception instead of null.
            XmlReader objectGraphDocumentDataReader = XmlReader.Create(new System.IO.StringReader(psXMLString));
            return (T)XMLCacheCreate(typeof(T), typeof(T).ToString()).Deserialize(objectGraphDocumentDataReader);
        }

        /// <summary>
        /// Gibt die XML-Repräsentation eines Objekts als String zurück.
        /// </summary>
        /// <param name="poObjectToSerialize"></param>
        /// <returns></returns>
        public static string ObjectToString(object poObjectToSerialize)
        {
            XmlSerializer serializer = XMLCacheCreate(poObjectToSerialize.GetType(), poObjectToSerialize.GetType().ToString());

            StringWriter myWriter = new StringWriter();
            serializer.Serialize(
                      XmlWriter.Create(myWriter,
                          new XmlWriterSettings()
                          {
                              Indent = true,
                              NewLineHandling = NewLineHandling.Entitize
                          }),
                      poObjectToSerialize
                     );

            // StringWriter is UTF-16, so the XML declaration in this string names utf-16.
            string retval = myWriter.ToString();
            return retval;
        }

        /// <summary>
        /// Deserialisiert einen XML-String wieder in ein Objekt.
        /// </summary>
        /// <param name="psSerializedObject"></param>
        /// <param name="poObjectType"></param>
        /// <returns></returns>
        public static object StringToObject(string psSerializedObject, Type poObjectType)
        {
            // Null or empty input returns null without an exception.
            if (String.IsNullOrEmpty(psSerializedObject)) return null;
            XmlSerializer xmlSerializer = XMLCacheCreate(poObjectType, poObjectType.ToString());
            StringReader stringReader = new StringReader(psSerializedObject);
            XmlReaderSettings xs = new XmlReaderSettings();
            xs.IgnoreWhitespace = false;
            XmlReader xmlReader = XmlReader.Create(stringReader, xs);

            object retval = xmlSerializer.Deserialize(xmlReader);
            return retval;
        }

        /// <summary>
        /// Entfernt invalide XML-Zeichen aus dem Text heraus
        /// </summary>
        /// <param name="psString"></param>
        /// <returns></returns>
        public static string RemoveInvalidXmlChars(string psString)
        {
            // Filters single UTF-16 chars. Each half of a surrogate pair fails IsXmlChar, so
            // characters outside the Basic Multilingual Plane are removed as well.
            return new string( psString.Where( ch => System.Xml.XmlConvert.IsXmlChar( ch ) ).ToArray( )); 
        }

        /// <summary>
        /// Prüft, ob der Text gültige XML-Zeichen enthält
        /// </summary>
        /// <param name="psString"></param>
        /// <returns></returns>
        public static bool IsValidXmlString(string psString)
        {
            try
            {
                // Throws XmlException at the first invalid character. A null string raises
                // ArgumentNullException, which is not caught here.
                System.Xml.XmlConvert.VerifyXmlChars(psString);
                return true;
            }
            catch (System.Xml.XmlException)
            {
                return false;
            }
        }


    }
}
