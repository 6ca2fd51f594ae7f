/*
 * Turns an object graph into a Base64 string through BinaryFormatter and back again. Decoding
 * checks every type name in the stream through a binder before the formatter resolves it. Encoding
 * uses no binder, so anything serializable can be written, but only admitted types can be read
 * back.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using HomeSeerAPI.VSVGPairs;

namespace ZenmeTo.Util
{
    public static class DataEncoding
    {
        public static string ToBase64String(this object data)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            byte[] dataArray;
            BinaryFormatter bf = new BinaryFormatter();

            using (MemoryStream ms = new MemoryStream())
            {
                bf.Serialize(ms, data);
                dataArray = ms.ToArray();
            }

            return Convert.ToBase64String(dataArray);
        }

        public static TDataType FromBase64String<TDataType>(string encodedData) where TDataType : class
        {
            // Whitespace-only input counts as missing; other non-Base64 text makes
            // Convert.FromBase64String throw a FormatException.
            if (string.IsNullOrWhiteSpace(encodedData))
            {
                throw new ArgumentNullException("encodedData");
            }
            TDataType retVal;

            byte[] b = Convert.FromBase64String(encodedData);

            BinaryFormatter bf = new BinaryFormatter { Binder = new PairDataBinder(typeof(TDataType)) };
            using (MemoryStream ms = new MemoryStream())
            {
                ms.Write(b, 0, b.Length);
                // Writing leaves the position at the end, so without this rewind Deserialize would
                // find no bytes.
                ms.Seek(0, SeekOrigin.Begin);
                // A decoded object of another type becomes null here instead of throwing.
                retVal = bf.Deserialize(ms) as TDataType;
            }

            return retVal;
        }

        /// <summary>
        /// Lets through only what a legacy pairs blob holds: the requested type, the pair types of the
        /// legacy API and the collections that hold them. Any other type stops the decode.
        /// </summary>
        private sealed class PairDataBinder : SerializationBinder
        {
            private readonly Type[] _types;

            public PairDataBinder(Type dataType)
            {
                _types = new[] { dataType, typeof(OrderedDictionary), typeof(Hashtable), typeof(DictionaryEntry) };
            }

            public override Type BindToType(string assemblyName, string typeName)
            {
                string assembly = new AssemblyName(assemblyName).Name;
                // Returning null hands the lookup back to the formatter. Any type from the VSPair
                // assembly passes, and others must match a listed type by full name and assembly
                // simple name, so versions are ignored.
                if (assembly == typeof(VSPair).Assembly.GetName().Name
                    || _types.Any(t => t.FullName == typeName && t.Assembly.GetName().Name == assembly))
                    return null;
                throw new SerializationException("Type not allowed in encoded data: " + typeName);
            }
        }
    }
}
