/*
 * Converts objects to and from XML text with XmlSerializer, optionally replacing the root element
 * through an XmlRootAttribute. The shorter SerializeToXml overloads fill in the runtime type or a
 * null root and funnel into the four-argument one. The string DeserializeFromXml overloads wrap
 * the text in an XmlTextReader and hand it to the XmlReader overload, which does the reading.
 * Errors inside the worker methods are logged, not thrown, leaving an empty string or null as the
 * result.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using Fendelor.Logging;

namespace Fendelor.Reflection
{
    public class XmlSerialization
    {
        /// <summary>
        /// GetType runs outside any try block, so a null object passed to this or the next overload
        /// throws NullReferenceException to the caller instead of being logged.
        /// </summary>
        public static string SerializeToXml(object deserializedObject)
        {
            return SerializeToXml(deserializedObject, deserializedObject.GetType());
        }

        public static string SerializeToXml(object deserializedObject, XmlRootAttribute root)
        {
            return SerializeToXml(deserializedObject, deserializedObject.GetType(), root);
        }

        public static string SerializeToXml(object deserializedObject, Type type)
        {
            return SerializeToXml(deserializedObject, type, null);
        }

        public static string SerializeToXml(object deserializedObject, Type type, XmlRootAttribute root)
        {
            string xmlData = string.Empty;

            try
            {
                using (StringWriter textWriter = new StringWriter())
                {
                    XmlSerializerFactory factory = new XmlSerializerFactory();
                    XmlSerializer serializer = null;

                    // A non-null root replaces the element name and namespace that the type's own
                    // mapping would put at the top.
                    if (root != null)
                    {
                        serializer = factory.CreateSerializer(type, root);
                    }
                    else
                    {
                        serializer = factory.CreateSerializer(type);
                    }

                    if (serializer != null)
                    {
                        serializer.Serialize(textWriter, deserializedObject);
                        // StringWriter reports UTF-16 as its encoding, so the XML declaration
                        // written here says utf-16 whatever encoding the text is later saved in.
                        xmlData = textWriter.ToString();
                    }

                    textWriter.Close();
                }
            }
            catch (Exception e)
            {
                Logger.Log(LogLevel.Error, e);
            }

            return xmlData;
        }

        public static object DeserializeFromXml(string xmlData, Type type)
        {
            return DeserializeFromXml(xmlData, type, null);
        }

        public static object DeserializeFromXml(string xmlData, Type type, XmlRootAttribute root)
        {
            object deserializedObject = null;
            XmlTextReader reader = null;

            try
            {
                // Empty text returns null without parsing; null text throws on Length, is caught
                // and logged, and also returns null.
                if (xmlData.Length > 0)
                {
                    using (StringReader textReader = new StringReader(xmlData))
                    {
                        reader = new XmlTextReader(textReader);
                        // A null resolver stops the reader from fetching external DTDs or entities
                        // the document refers to.
                        reader.XmlResolver = null;

                        deserializedObject = DeserializeFromXml(reader, type, root);

                        textReader.Close();
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Log(LogLevel.Error, e);
            }
            finally
            {
                // Closing in finally releases the reader even when deserializing throws.
                if (reader != null)
                {
                    reader.Close();
                    reader = null;
                }
            }

            return deserializedObject;
        }

        public static object DeserializeFromXml(XmlReader xmlReader, Type type)
        {
            return DeserializeFromXml(xmlReader, type, null);
        }

        public static object DeserializeFromXml(XmlReader xmlReader, Type type, XmlRootAttribute rootAttribute)
        {
            object deserializedObject = null;

            try
            {
                // A null reader gives null with nothing logged.
                if (xmlReader != null)
                {
                    XmlSerializerFactory factory = new XmlSerializerFactory();
                    XmlSerializer serializer = null;

                    if (rootAttribute != null)
                    {
                        serializer = factory.CreateSerializer(type, rootAttribute);
                    }
                    else
                    {
                        serializer = factory.CreateSerializer(type);
                    }

                    if (serializer != null)
                    {
                        // XML whose root does not match the type's mapping makes Deserialize
                        // throw; that is logged and null comes back.
                        deserializedObject = serializer.Deserialize(xmlReader);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Log(LogLevel.Error, e);
            }

            return deserializedObject;
        }
    }
}
