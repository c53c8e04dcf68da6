using System;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;

namespace BeldaTo
{
    /// <summary>
    /// Converts the object arrays of the legacy calls to bytes and back (BinaryFormatter).
    /// Null in gives null out, and a failed conversion gives null.
    /// </summary>
    internal class ClassByteConvert
    {
        //Convert a object array to byte array
        internal static byte[] ToByte(object[] ValuesArray)
        {
            if (ValuesArray == null)
            {
                return null;
            }

            try
            {
                BinaryFormatter binaryFormatter = new BinaryFormatter();
                MemoryStream memoryStream = new MemoryStream();
                binaryFormatter.Serialize(memoryStream, ValuesArray);
                return memoryStream.ToArray();
            }
            catch
            {
                return null;
            }
        }

        // Convert a byte array to the object array; a binder, where given, limits the types read.
        internal static object[] FromByte(byte[] data, SerializationBinder binder = null)
        {
            if (data == null)
            {
                return null;
            }

            try
            {
                BinaryFormatter binaryFormatter = new BinaryFormatter();
                binaryFormatter.Binder = binder;
                MemoryStream memoryStream = new MemoryStream(data);

                memoryStream.Position = 0;
                return binaryFormatter.Deserialize(memoryStream) as object[];
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
