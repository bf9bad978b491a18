// Stand-in for the HelpersObnorelPublic library, which can't be had: the members the project
// calls, doing their work with the framework (HTTP, XML, files) and MySqlConnector (SQL on MariaDB).
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.Serialization;
using MySqlConnector;

namespace HelpersObnorelPublic
{
    public static class HTTP
    {
        public enum ResponseType { APPLICATION_Stream }

        public static string RemoveQueryParam(string query, string name)
        {
            var kept = query.TrimStart('?').Split('&').Where(p => p != "" && !string.Equals(p.Split('=')[0], name, StringComparison.OrdinalIgnoreCase));
            var result = string.Join("&", kept);
            return result == "" ? "" : "?" + result;
        }

        public static string ReadFromURL(ref HttpStatusCode status, string url, int timeoutSeconds)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Timeout = timeoutSeconds * 1000;
            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    status = response.StatusCode;
                    return reader.ReadToEnd();
                }
            }
            catch (WebException ex)
            {
                var response = ex.Response as HttpWebResponse;
                status = response == null ? HttpStatusCode.ServiceUnavailable : response.StatusCode;
                return "";
            }
        }

        public static void ResponseBYTE(byte[] data, string fileName, ResponseType type, HttpResponse response)
        {
            response = response ?? HttpContext.Current.Response;
            response.Clear();
            response.ContentType = "application/octet-stream";
            response.AddHeader("Content-Disposition", "attachment; filename=" + fileName);
            response.AddHeader("Content-Length", data.Length.ToString());
            response.BinaryWrite(data);
            response.Flush();
            response.End();
        }
    }

    public static class SQL2
    {
        // The connection strings, in the order of their dbConnectionIndex.
        public static List<string> ConnectionStrings = new List<string>();

        private static MySqlConnection Open(int dbConnectionIndex)
        {
            var connection = new MySqlConnection(ConnectionStrings[dbConnectionIndex]);
            connection.Open();
            return connection;
        }

        private static MySqlCommand Command(MySqlConnection connection, string sql, object[] values)
        {
            var command = new MySqlCommand(sql, connection);
            for (int i = 0; i < values.Length; i++)
                command.Parameters.AddWithValue("@p" + i, values[i]);
            return command;
        }

        public static bool DbIsAccessible()
        {
            try
            {
                using (Open(0)) return true;
            }
            catch
            {
                return false;
            }
        }

        public static object GetScalar(StringBuilder sql)
        {
            using (var connection = Open(0))
                return Command(connection, sql.ToString(), new object[0]).ExecuteScalar();
        }

        // Runs a statement whose values are the parameters @p0, @p1, ...; returns the rows affected.
        public static int Execute(int dbConnectionIndex, string sql, params object[] values)
        {
            using (var connection = Open(dbConnectionIndex))
                return Command(connection, sql, values).ExecuteNonQuery();
        }

        // Reads the rows of a query whose values are the parameters @p0, @p1, ...
        public static List<T> Query<T>(string sql, Func<IDataRecord, T> map, params object[] values)
        {
            var rows = new List<T>();
            using (var connection = Open(0))
            using (var reader = Command(connection, sql, values).ExecuteReader())
                while (reader.Read())
                    rows.Add(map(reader));
            return rows;
        }
    }

    namespace XML
    {
        public static class Converts
        {
            public static string IndentXML(XmlDocument doc)
            {
                var text = new StringWriter();
                using (var writer = XmlWriter.Create(text, new XmlWriterSettings { Indent = true }))
                    doc.Save(writer);
                return text.ToString();
            }
        }

        public static class XmlBuilder
        {
            public class XmlNodeAttribute
            {
                public string Name;
                public string Value;

                public XmlNodeAttribute(string name, string value)
                {
                    Name = name;
                    Value = value;
                }
            }

            public static XmlDocument XmlInitXmlDoc(string root)
            {
                var doc = new XmlDocument();
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", null));
                doc.AppendChild(doc.CreateElement(root));
                return doc;
            }

            public static XmlNode XmlAppendNode(XmlDocument doc, XmlNode parent, string name, List<XmlNodeAttribute> attributes, string innerText)
            {
                var node = doc.CreateElement(name);
                foreach (var attribute in attributes)
                    node.SetAttribute(attribute.Name, attribute.Value);
                if (!string.IsNullOrEmpty(innerText))
                    node.InnerText = innerText;
                return parent.AppendChild(node);
            }

            public static void XmlResponseToDownload(XmlDocument doc, string fileName)
            {
                HTTP.ResponseBYTE(Encoding.UTF8.GetBytes(doc.OuterXml), fileName + ".xml", HTTP.ResponseType.APPLICATION_Stream, null);
            }
        }
    }

    public static class Data
    {
        public static XmlDocument GenericToXML<T>(T obj, string rootName)
        {
            var text = new StringWriter();
            new XmlSerializer(typeof(T), new XmlRootAttribute(rootName)).Serialize(text, obj);
            var doc = new XmlDocument();
            doc.LoadXml(text.ToString());
            return doc;
        }

        // The AES key is the SHA-256 of the salt key; a random IV leads the encrypted bytes.
        private static Aes Cipher(string key)
        {
            var aes = Aes.Create();
            using (var sha = SHA256.Create())
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key));
            return aes;
        }

        public static byte[] SerializeObject(object obj, bool encrypt, string key)
        {
            var stream = new MemoryStream();
            new XmlSerializer(obj.GetType()).Serialize(stream, obj);
            var data = stream.ToArray();
            if (!encrypt)
                return data;
            using (var aes = Cipher(key))
            using (var encryptor = aes.CreateEncryptor())
                return aes.IV.Concat(encryptor.TransformFinalBlock(data, 0, data.Length)).ToArray();
        }

        public static T DeserializeObject<T>(byte[] data, bool encrypted, string key)
        {
            try
            {
                if (encrypted)
                    using (var aes = Cipher(key))
                    {
                        aes.IV = data.Take(16).ToArray();
                        using (var decryptor = aes.CreateDecryptor())
                            data = decryptor.TransformFinalBlock(data, 16, data.Length - 16);
                    }
                return (T)new XmlSerializer(typeof(T)).Deserialize(new MemoryStream(data));
            }
            catch
            {
                return default(T);
            }
        }
    }

    public static class InOut
    {
        public static void WriteTextData(string path, string text, ref Exception ex)
        {
            try
            {
                File.WriteAllText(path, text);
            }
            catch (Exception e)
            {
                ex = e;
            }
        }

        public static byte[] StreamToByteArray(Stream stream, long length)
        {
            var data = new byte[length];
            int read = 0, n;
            while (read < length && (n = stream.Read(data, read, (int)(length - read))) > 0)
                read += n;
            return data.Take(read).ToArray();
        }

        public static string FileToString(string path, ref Exception ex)
        {
            try
            {
                return File.ReadAllText(path);
            }
            catch (Exception e)
            {
                ex = e;
                return "";
            }
        }

        public static byte[] FileToByteArray(ref Exception ex, string path)
        {
            try
            {
                return File.ReadAllBytes(path);
            }
            catch (Exception e)
            {
                ex = e;
                return null;
            }
        }
    }

    public static class Common
    {
        public static class StringExtensions
        {
        }

        public static string NewGUID_Registry
        {
            get { return "{" + Guid.NewGuid().ToString().ToUpper() + "}"; }
        }

        public static bool StringsContains(string text, string word)
        {
            return text != null && text.IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0;
        }
    }
}
