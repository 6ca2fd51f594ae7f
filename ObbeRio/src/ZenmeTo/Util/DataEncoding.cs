using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;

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
            if (string.IsNullOrWhiteSpace(encodedData))
            {
                throw new ArgumentNullException("encodedData");
            }
            TDataType retVal;

            byte[] b = Convert.FromBase64String(encodedData);

            BinaryFormatter bf = new BinaryFormatter();
            using (MemoryStream ms = new MemoryStream())
            {
                ms.Write(b, 0, b.Length);
                ms.Seek(0, SeekOrigin.Begin);
                retVal = bf.Deserialize(ms) as TDataType;
            }

            return retVal;
        }
    }
}
