/*
 * Defines the protobuf-net message contracts for the program's network messages, plus two types
 * with logic: U_EP, which keeps a username and password record encrypted under a key derived from
 * a random seed, and FENREVEL_Value, which packs an arbitrary object into typed fields and
 * rebuilds it. FENREVEL_Value's constructor classifies a value first by TypeCode and then by
 * runtime type name. It stores primitives and primitive arrays in dedicated fields, object arrays
 * and other types as UTF-8 JSON, and anything that fails those paths through BinaryFormatter.
 * GetValue reverses this by switching on the stored type code. Request classes that carry a U_EP
 * expose UserName and EncryptedPassword properties that forward to it, creating one on first set;
 * only ProtoMember-tagged members go on the wire.
 */
using System;
using System.Runtime.Serialization.Formatters.Binary;
using System.IO;
using System.Text;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using ProtoBuf;
//protobuf-net

namespace BeldaTo
{
    /// <summary>
    /// The ProtoMember numbers on every contract in this file are the wire tags, so renumbering or
    /// reusing one changes how already-encoded messages are read by the other side; [Serializable]
    /// additionally lets these types pass through BinaryFormatter.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Client_Send
    {
        [ProtoMember(1)]
        internal short Version { get; set; }

        [ProtoMember(2)]
        internal int ClientHandshake { get; set; }
        [ProtoMember(3)]
        internal int Handshake { get; set; }

        [ProtoMember(4)]
        internal int Length { get; set; }


    }

    /// <summary>
    /// Pairs a version number with an opaque byte payload; Recipe_Values carries an array of these,
    /// and the payload bytes are not interpreted here.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Classic_Wrapped
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal byte[] DataBytes { get; set; }
    }


    /// <summary>
    /// Carries version, handshake, offset and length values; nothing in this file reads or writes
    /// them, so their meaning is set by the code that builds and consumes the message.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Server_Send
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal short FENREVELVersion { get; set; }
        [ProtoMember(3)]
        internal int Handshake { get; set; }
        [ProtoMember(4)]
        internal short Offset { get; set; }

        [ProtoMember(5)]
        internal int Length { get; set; }
    }
    [Serializable]
    [ProtoContract]
    internal partial class FENREVELPacket
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal short LDCMode { get; set; }
        [ProtoMember(3)]
        internal short CommandNumber { get; set; }
        [ProtoMember(4)]
        internal string LDCHost { get; set; }
        [ProtoMember(5)]
        internal string SendingGUID { get; set; }
        /// <summary>
        /// Holds the command-specific payload as raw bytes; which contract those bytes decode into
        /// is not decided here.
        /// </summary>
        [ProtoMember(6)]
        internal byte[] DataAsBytes { get; set; }
    }

    /// <summary>
    /// Plain pair that U_EP serializes with protobuf-net and then encrypts; it is never sent
    /// unencrypted by the code shown.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class User_EncryptedPassword
    {
        [ProtoMember(1)]
        internal string Username { get; set; }
        [ProtoMember(2)]
        internal string EncyprtedPassword { get; set; }
    }

    /// <summary>
    /// Keeps the username and password record only in encrypted form on the wire: Seed and
    /// DataAsBytes are serialized, while the decrypted record and derived key stay in private
    /// fields that are empty after deserialization and get rebuilt on first access.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class U_EP
    {
        /// <summary>
        /// Decrypted cache; null after protobuf deserialization, since it has no ProtoMember tag,
        /// and filled lazily by the getters through GetUAndEP.
        /// </summary>
        private User_EncryptedPassword m_UserEP;
        /// <summary>
        /// Last derived key; it is not serialized, and GetUAndEP derives its own key from Seed
        /// instead of reading this field.
        /// </summary>
        private byte[] m_bytesKey;
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal int Seed { get; set; }
        /// <summary>
        /// AES output from AesOperation; only meaningful together with the Seed it was encrypted
        /// under.
        /// </summary>
        [ProtoMember(3)]
        internal byte[] DataAsBytes { get; set; }

        /// <summary>
        /// Padding source for the derived key; it must stay at least 32 characters long, or
        /// Substring throws when a short seed string needs padding.
        /// </summary>
        string basekey = "BASE_KEY_PLACEHOLDER_32_CHARS___";

        /// <summary>
        /// Needed by protobuf-net to create instances while deserializing; Seed and DataAsBytes are
        /// then filled from the wire.
        /// </summary>
        public U_EP()
        {

        }
        /// <summary>
        /// Builds an encrypted record in one go: picks a seed, derives a 32-character key from it,
        /// serializes the username and password pair with protobuf-net, and stores the encrypted
        /// bytes.
        /// </summary>
        public U_EP(string Username, string EncyprtedPassword)
        {
            Version = 1;
            var r = new Random();
            // Seed falls in 0 to 1073736820, so after the subtraction below the key number ranges
            // from -3274 upward, and negative numbers keep their minus sign in the string.
            Seed = r.Next(1073736821);
            // The same offset is used in GetUAndEP and both setters; changing it in one place only
            // would make decryption derive a different key from the transmitted Seed.
            int nKey = Seed - 3274;
            string skeypt32 = nKey.ToString();
            // Pads the number string to exactly 32 characters; for example Seed 5000 gives 1726,
            // whose four characters get the first 28 characters of basekey appended.
            if (skeypt32.Length < 32) skeypt32 += basekey.Substring(0, 32 - skeypt32.Length);
            // Key bytes come from the padded string's UTF-8 encoding, so the key length in bytes
            // equals 32 only while the padding characters are single-byte in UTF-8.
            m_bytesKey = Encoding.UTF8.GetBytes(skeypt32);
            // Always null here in a fresh instance, so a new record is created before the two
            // values are copied in.
            if (m_UserEP == null) m_UserEP = new User_EncryptedPassword();
            m_UserEP.Username = Username;
            m_UserEP.EncyprtedPassword = EncyprtedPassword;
            var ms = new MemoryStream();
            // Protobuf-net serializes the record into the memory stream, and ToArray copies out
            // exactly the written bytes for encryption.
            Serializer.Serialize(ms, m_UserEP);
            byte[] bytes = ms.ToArray();

            DataAsBytes = AesOperation.EncryptBytes(m_bytesKey, bytes);

        }
        /// <summary>
        /// Re-derives the key from the current Seed with the same steps as the constructor and
        /// setters, decrypts DataAsBytes, and deserializes the plaintext back into a record.
        /// </summary>
        private User_EncryptedPassword GetUAndEP()
        {
            int nKey = Seed - 3274;
            string skeypt32 = nKey.ToString();
            if (skeypt32.Length < 32) skeypt32 += basekey.Substring(0, 32 - skeypt32.Length);
            byte[] key = Encoding.UTF8.GetBytes(skeypt32);

            byte[] bytesout = AesOperation.DecryptBytes(key, DataAsBytes);

            // The plaintext must be a protobuf-encoded User_EncryptedPassword, which holds only if
            // the bytes were produced by this class with a matching key.
            return Serializer.Deserialize<User_EncryptedPassword>(new MemoryStream(bytesout));
        }
        /// <summary>
        /// The getter decrypts lazily and caches the result; the setter decrypts first so the
        /// password already stored is kept, then re-encrypts the whole record.
        /// </summary>
        internal string UserName
        {
            get
            {
                // After deserialization the cache is empty, so the first read decrypts DataAsBytes
                // and later reads reuse the cached record.
                if (m_UserEP == null) m_UserEP = GetUAndEP();
                return m_UserEP.Username;
            }
            set
            {
                // Decrypts only when there is ciphertext to read, so setting a name on an empty
                // instance does not try to decrypt null.
                if (m_UserEP == null && DataAsBytes != null) m_UserEP = GetUAndEP();
                // Still null when neither a cache nor ciphertext exists, for example on an
                // instance made by the parameterless constructor.
                if (m_UserEP == null) m_UserEP = new User_EncryptedPassword();
                m_UserEP.Username = value;
                var ms = new MemoryStream();
                Serializer.Serialize(ms, m_UserEP);
                byte[] bytes = ms.ToArray();
                var r = new Random();
                // Every set draws a fresh seed and re-encrypts, so Seed and DataAsBytes change
                // together; a copy that keeps the old Seed with the new bytes would no longer
                // decrypt.
                Seed = r.Next(1073736821);
                int nKey = Seed - 3274;
                string skeypt32 = nKey.ToString();
                if (skeypt32.Length < 32) skeypt32 += basekey.Substring(0, 32 - skeypt32.Length);
                m_bytesKey = Encoding.UTF8.GetBytes(skeypt32);
                DataAsBytes = AesOperation.EncryptBytes(m_bytesKey, bytes);
            }
        }

        /// <summary>
        /// Works like UserName: decrypts first so the stored username survives, then re-seeds and
        /// re-encrypts the whole record on each set.
        /// </summary>
        internal string EncryptedPassword
        {
            get
            {
                if (m_UserEP == null) m_UserEP = GetUAndEP();
                return m_UserEP.EncyprtedPassword;
            }
            set
            {
                // Loading the existing record first is what keeps the username intact when only
                // the password is replaced.
                if (m_UserEP == null && DataAsBytes != null) m_UserEP = GetUAndEP();
                if (m_UserEP == null) m_UserEP = new User_EncryptedPassword();
                m_UserEP.EncyprtedPassword = value;
                var ms = new MemoryStream();
                Serializer.Serialize(ms, m_UserEP);
                byte[] bytes = ms.ToArray();
                var r = new Random();
                Seed = r.Next(1073736821);
                int nKey = Seed - 3274;
                string skeypt32 = nKey.ToString();
                if (skeypt32.Length < 32) skeypt32 += basekey.Substring(0, 32 - skeypt32.Length);
                m_bytesKey = Encoding.UTF8.GetBytes(skeypt32);
                DataAsBytes = AesOperation.EncryptBytes(m_bytesKey, bytes);
            }
        }
    }

    /// <summary>
    /// Tagged union for one value: DataTypeAsInt says which field holds the payload, AnArray marks
    /// nested object arrays, and Value_IsNull covers both null input and values that could not be
    /// stored at all.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class FENREVEL_Value
    {
        /// <summary>
        /// True both for a null input and when the BinaryFormatter fallback throws, so GetValue
        /// returns null in either case.
        /// </summary>
        [ProtoMember(1)]
        internal bool Value_IsNull { get; set; }
        /// <summary>
        /// The constructor sets this and GetValue switches on it; codes 0 and 100 leave the payload
        /// as JSON text in Value_Bytes, and 101 marks BinaryFormatter bytes in the same field.
        /// </summary>
        [ProtoMember(2)]
        internal short DataTypeAsInt { get; set; }
        //0 = nothing
        //1 = double
        //2 = single
        //3 = bool
        //4 = sbyte
        //5 = byte
        //6 = int16
        //7 = uint16
        //8 = int32
        //9 = uint32
        //10 = int64
        //11 = uint64
        //12 = string
        //13 = double[]
        //14 = single[]
        //15 = bool[]
        //16 = sbyte[]
        //17 = byte[]
        //18 = int16[]
        //19 = uint16[]
        //20 = int32[]
        //21 = uint32[]
        //22 = int64[]
        //23 = uint64[]
        //24 = string[]
        //25 = DateTime
        //100 = object[]
        //101 = binary formatter serialized
        [ProtoMember(3)]
        internal short AnArray { get; set; }
        //0 = Not
        //1 = object[]
        //2 = object[] holding object[]
        [ProtoMember(4)]
        internal double Value_Double { get; set; }
        [ProtoMember(5)]
        internal float Value_Single { get; set; }
        [ProtoMember(6)]
        internal bool Value_Bool { get; set; }
        [ProtoMember(7)]
        internal sbyte Value_SByte { get; set; }
        [ProtoMember(8)]
        internal byte Value_Byte { get; set; }
        [ProtoMember(9)]
        internal short Value_Int16 { get; set; }
        [ProtoMember(10)]
        internal ushort Value_UInt16 { get; set; }
        [ProtoMember(11)]
        internal int Value_Int32 { get; set; }
        [ProtoMember(12)]
        internal uint Value_UInt32 { get; set; }
        [ProtoMember(13)]
        internal long Value_Int64 { get; set; }
        [ProtoMember(14)]
        internal ulong Value_UInt64 { get; set; }
        [ProtoMember(15)]
        internal string Value_String { get; set; }
        /// <summary>
        /// Shared payload field for the JSON text and the BinaryFormatter output; it is separate
        /// from Value_ByteArray, which holds a real byte[] value under code 17.
        /// </summary>
        [ProtoMember(16)]
        internal byte[] Value_Bytes { get; set; }
        [ProtoMember(17)]
        internal double[] Value_DoubleArray { get; set; }
        [ProtoMember(18)]
        internal float[] Value_SingleArray { get; set; }
        [ProtoMember(19)]
        internal bool[] Value_BoolArray { get; set; }
        [ProtoMember(20)]
        internal sbyte[] Value_SByteArray { get; set; }
        [ProtoMember(21)]
        internal byte[] Value_ByteArray { get; set; }
        [ProtoMember(22)]
        internal short[] Value_Int16Array { get; set; }
        [ProtoMember(23)]
        internal ushort[] Value_UInt16Array { get; set; }
        [ProtoMember(24)]
        internal int[] Value_Int32Array { get; set; }
        [ProtoMember(25)]
        internal uint[] Value_UInt32Array { get; set; }
        [ProtoMember(26)]
        internal long[] Value_Int64Array { get; set; }
        [ProtoMember(27)]
        internal ulong[] Value_UInt64Array { get; set; }
        [ProtoMember(28)]
        internal string[] Value_StringArray { get; set; }
        [ProtoMember(29)]
        internal DateTime Value_Date { get; set; }

        /// <summary>
        /// Used by protobuf-net during deserialization; all fields then come from the wire, and
        /// DataTypeAsInt defaults to 0 if it was absent.
        /// </summary>
        public FENREVEL_Value()
        {

        }

        /// <summary>
        /// Picks the storage form in three tiers: a dedicated field for primitives, DateTime and
        /// primitive arrays; JSON for object arrays at most two levels deep and for any other type;
        /// and BinaryFormatter when an earlier step fails or throws.
        /// </summary>
        public FENREVEL_Value(object value)
        {
            // Returns early with every other field left at its default value.
            if (value == null)
            {
                Value_IsNull = true;
                return;
            }
            // Fail sends the value to the BinaryFormatter fallback; Bintest chooses JSON for
            // values that have no dedicated field.
            bool Fail = false;
            bool Bintest = false;
            try
            {
                // For example, an int 42 gives TypeCode.Int32, so code 8 is stored with
                // Value_Int32 = 42; arrays, decimal, char and other types miss every case and
                // reach the default branch.
                var tc = Type.GetTypeCode(value.GetType());
                switch (tc)
                {
                    case TypeCode.Double:
                        DataTypeAsInt = 1;
                        Value_Double = Convert.ToDouble(value);
                        break;
                    case TypeCode.Single:
                        DataTypeAsInt = 2;
                        Value_Single = Convert.ToSingle(value);
                        break;
                    case TypeCode.Boolean:
                        DataTypeAsInt = 3;
                        Value_Bool = Convert.ToBoolean(value);
                        break;
                    case TypeCode.SByte:
                        DataTypeAsInt = 4;
                        Value_SByte = Convert.ToSByte(value);
                        break;
                    case TypeCode.Byte:
                        DataTypeAsInt = 5;
                        Value_Byte = Convert.ToByte(value);
                        break;
                    case TypeCode.Int16:
                        DataTypeAsInt = 6;
                        Value_Int16 = Convert.ToInt16(value);
                        break;
                    case TypeCode.UInt16:
                        DataTypeAsInt = 7;
                        Value_UInt16 = Convert.ToUInt16(value);
                        break;
                    case TypeCode.Int32:
                        DataTypeAsInt = 8;
                        Value_Int32 = Convert.ToInt32(value);
                        break;
                    case TypeCode.UInt32:
                        DataTypeAsInt = 9;
                        Value_UInt32 = Convert.ToUInt32(value);
                        break;
                    case TypeCode.Int64:
                        DataTypeAsInt = 10;
                        Value_Int64 = Convert.ToInt64(value);
                        break;
                    case TypeCode.UInt64:
                        DataTypeAsInt = 11;
                        Value_UInt64 = Convert.ToUInt64(value);
                        break;
                    case TypeCode.String:
                        DataTypeAsInt = 12;
                        Value_String = Convert.ToString(value);
                        break;
                    case TypeCode.DateTime:
                        DataTypeAsInt = 25;
                        Value_Date = Convert.ToDateTime(value);
                        break;
                    // Arrays report TypeCode.Object, so the runtime type name is matched instead;
                    // a decimal 1.5 also arrives here and, matching no name, is stored as the JSON
                    // text 1.5 with code 0.
                    default:
                        string s = value.GetType().ToString();
                        switch (s)
                        {
                            case "System.Double[]":
                                DataTypeAsInt = 13;
                                Value_DoubleArray = (double[])value;
                                break;
                            case "System.Single[]":
                                DataTypeAsInt = 14;
                                Value_SingleArray = (float[])value;
                                break;
                            case "System.Boolean[]":
                                DataTypeAsInt = 15;
                                Value_BoolArray = (bool[])value;
                                break;
                            case "System.SByte[]":
                                DataTypeAsInt = 16;
                                Value_SByteArray = (sbyte[])value;
                                break;
                            case "System.Byte[]":
                                DataTypeAsInt = 17;
                                Value_ByteArray = (byte[])value;
                                break;
                            case "System.Int16[]":
                                DataTypeAsInt = 18;
                                Value_Int16Array = (short[])value;
                                break;
                            case "System.UInt16[]":
                                DataTypeAsInt = 19;
                                Value_UInt16Array = (ushort[])value;
                                break;
                            case "System.Int32[]":
                                DataTypeAsInt = 20;
                                Value_Int32Array = (int[])value;
                                break;
                            case "System.UInt32[]":
                                DataTypeAsInt = 21;
                                Value_UInt32Array = (uint[])value;
                                break;
                            case "System.Int64[]":
                                DataTypeAsInt = 22;
                                Value_Int64Array = (long[])value;
                                break;
                            case "System.UInt64[]":
                                DataTypeAsInt = 23;
                                Value_UInt64Array = (ulong[])value;
                                break;
                            // The cast does not copy, so nulls in the caller's own array are
                            // replaced with empty strings; after this every stored element is
                            // non-null.
                            case "System.String[]":
                                DataTypeAsInt = 24;
                                Value_StringArray = (string[])value;
                                for (int i = 0; i < Value_StringArray.Length; i++)
                                {
                                    if (Value_StringArray[i] == null) Value_StringArray[i] = "";
                                }
                                break;
                            // Accepts an object array whose elements are scalars or object arrays
                            // of scalars; any deeper array, or any non-object array element, sets
                            // Fail.
                            case "System.Object[]":
                                AnArray = 1;
                                DataTypeAsInt = 100;
                                var objval = (object[])value;
                                // A null element throws on GetType, and the outer catch then sends
                                // the whole array to the BinaryFormatter fallback.
                                for (int f = 0; f < objval.Length; f++)
                                {
                                    if (objval[f].GetType().IsArray)
                                    {
                                        // Only object[] is allowed as an inner array; for example
                                        // { 1, new object[] { 2, 3 } } sets AnArray to 2 and
                                        // passes, while { new int[] { 1 } } sets Fail.
                                        if (objval[f].GetType().ToString() == "System.Object[]")
                                        {
                                            AnArray = 2;
                                            var objvalObj = (object[])objval[f];
                                            for (int i = 0; i < objvalObj.Length; i++)
                                            {
                                                // This break leaves only the inner loop; the Fail
                                                // check below is what stops the outer loop.
                                                if (objvalObj[i].GetType().IsArray)
                                                {
                                                    Fail = true;
                                                    break;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            Fail = true;
                                        }

                                        // Stops at the first rejected element, since one failure
                                        // is enough to send the value to BinaryFormatter.
                                        if (Fail) break;
                                    }
                                }
                                // Object arrays that passed every check go to JSON with
                                // DataTypeAsInt still 100.
                                if (!Fail) Bintest = true;
                                break;
                            default:
                                // Any unmatched type goes to JSON with DataTypeAsInt left at 0,
                                // and GetValue then returns whatever Json.NET parses from that
                                // text rather than an instance of the original type.
                                if (!Fail) Bintest = true;
                                break;
                        }
                        if (Bintest)
                        {
                            // A serializer exception here is caught below and sends the value to
                            // the BinaryFormatter fallback.
                            Value_Bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value));
                        }
                        break;
                }
            }
            catch
            {
                // Any exception in classification, conversion or JSON serialization lands here and
                // triggers the fallback.
                Fail = true;
            }
            if (Fail)
            {
                try
                {
                    // Fallback: the value's BinaryFormatter bytes go into Value_Bytes; AnArray may
                    // still be 1 or 2, but GetValue checks code 101 before it looks at AnArray.
                    var bformatter = new BinaryFormatter();
                    var ms = new MemoryStream();
                    bformatter.Serialize(ms, value);
                    Value_Bytes = ms.ToArray();
                    DataTypeAsInt = 101;
                }
                catch
                {
                    // Values that BinaryFormatter cannot serialize are recorded as null, so the
                    // original value is lost rather than raising an exception.
                    Value_IsNull = true;
                }
            }
        }

        /// <summary>
        /// Rebuilds the value from the field DataTypeAsInt selects; codes 1 to 25 return the stored
        /// field, 101 deserializes through a restricted binder, and every other code parses the
        /// JSON in Value_Bytes.
        /// </summary>
        public object GetValue()
        {
            // Checked before the type code, since a null value keeps DataTypeAsInt at 0, which
            // would otherwise be read as JSON.
            if (Value_IsNull) return null;
            switch (DataTypeAsInt)
            {
                case 1:
                    return Value_Double;
                case 2:
                    return Value_Single;
                case 3:
                    return Value_Bool;
                case 4:
                    return Value_SByte;
                case 5:
                    return Value_Byte;
                case 6:
                    return Value_Int16;
                case 7:
                    return Value_UInt16;
                case 8:
                    return Value_Int32;
                case 9:
                    return Value_UInt32;
                case 10:
                    return Value_Int64;
                case 11:
                    return Value_UInt64;
                case 12:
                    return Value_String;
                case 13:
                    return Value_DoubleArray;
                case 14:
                    return Value_SingleArray;
                case 15:
                    return Value_BoolArray;
                case 16:
                    return Value_SByteArray;
                case 17:
                    return Value_ByteArray;
                case 18:
                    return Value_Int16Array;
                case 19:
                    return Value_UInt16Array;
                case 20:
                    return Value_Int32Array;
                case 21:
                    return Value_UInt32Array;
                case 22:
                    return Value_Int64Array;
                case 23:
                    return Value_UInt64Array;
                case 24:
                    return Value_StringArray;
                case 25:
                    return Value_Date;
                case 101:
                    try
                    {
                        var bformatter = new BinaryFormatter();
                        // The binder limits which types deserialization can produce; a rejected
                        // type throws, and the catch below turns that into null.
                        bformatter.Binder = new PrimitiveOnlyBinder();

                        var ms = new MemoryStream(Value_Bytes);
                        // A new MemoryStream already starts at position 0, so this reset only
                        // makes the read position explicit.
                        ms.Position = 0;

                        return bformatter.Deserialize(ms);
                    }
                    catch
                    {
                        return null;
                    }
                // Handles codes 0 and 100 and any code not listed above, all of which keep JSON
                // text in Value_Bytes.
                default:
                    if (AnArray > 0)
                    {
                        // The cast to JArray expects the stored JSON text to be an array, which
                        // holds for code 100 values written by the constructor.
                        JArray ja = (JArray)JsonConvert.DeserializeObject(Encoding.UTF8.GetString(Value_Bytes));
                        // For AnArray 1 the whole array converts in one step below; for 2 each
                        // element that is itself a JArray is converted separately, because one
                        // conversion leaves inner arrays as JArray.
                        if (AnArray > 1)
                        {
                            // Elements come back as JSON.NET objects, with nested arrays still as
                            // JArray instances to be converted next.
                            var arry = (object[])((JToken)ja).ToObject(typeof(object[]));

                            JArray obj;
                            object[] nextlayer = new object[arry.Length];
                            // Builds a parallel array: inner JArray elements become object[],
                            // other elements are copied as they are, and null slots stay null.
                            for (int f = 0; f < arry.Length; f++)
                            {
                                try
                                {
                                    if (arry[f] != null)
                                    {
                                        // Matches by type name, so only JArray elements are
                                        // converted; for { 1, [2, 3] } slot 1 becomes an object[]
                                        // of two elements.
                                        if (arry[f].GetType().ToString() == "Newtonsoft.Json.Linq.JArray")
                                        {

                                            if (AnArray > 2)
                                            {
                                                var arry1 = (object[])((JToken)(JArray)arry[f]).ToObject(typeof(object[]));

                                                JArray obj1;
                                                object[] nextlayer1 = new object[arry1.Length];
                                                for (int i = 0; i < arry1.Length; i++)
                                                {
                                                    try
                                                    {
                                                        if (arry1[i] != null)
                                                        {
                                                            if (arry1[i].GetType().ToString() == "Newtonsoft.Json.Linq.JArray")
                                                            {

                                                                obj1 = (JArray)arry1[i];
                                                                nextlayer1[i] = ((JToken)obj1).ToObject(typeof(object[]));
                                                            }
                                                            else
                                                            {
                                                                nextlayer1[i] = arry1[i];
                                                            }
                                                        }
                                                    }
                                                    catch (Exception)
                                                    {

                                                        nextlayer1[i] = arry1[i];
                                                    }
                                                }
                                                nextlayer[f] = nextlayer1;
                                            }
                                            else
                                            {
                                                obj = (JArray)arry[f];
                                                nextlayer[f] = ((JToken)obj).ToObject(typeof(object[]));
                                            }
                                        }
                                        else
                                        {
                                            nextlayer[f] = arry[f];
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    // If converting one element throws, the raw element is kept so
                                    // the rest of the array is still returned.
                                    nextlayer[f] = arry[f];
                                }
                            }

                            return nextlayer;
                        }
                        // AnArray 1: every element is a scalar, so one conversion to object[] is
                        // enough.
                        return ((JToken)ja).ToObject(typeof(object[]));
                    }
                    else
                    {
                        try
                        {
                            // Returns whatever Json.NET builds from the text, for example a
                            // primitive or a JToken, and null if the bytes are not valid JSON.
                            return JsonConvert.DeserializeObject(Encoding.UTF8.GetString(Value_Bytes));
                        }
                        catch (Exception)
                        {
                            return null;
                        }
                    }
            }

        }

        /// <summary>
        /// Restricts BinaryFormatter to primitives, string, DateTime, decimal, object and arrays of
        /// these, at any rank or nesting depth.
        /// </summary>
        private class PrimitiveOnlyBinder : System.Runtime.Serialization.SerializationBinder
        {
            public override Type BindToType(string assemblyName, string typeName)
            {
                // Passing false makes an unresolvable name return null instead of throwing, and
                // the null check below then rejects it.
                Type t = Type.GetType(typeName + ", " + assemblyName, false);
                Type e = t;
                while (e != null && e.IsArray) e = e.GetElementType();
                // Returns the full type, array included; the loop only changed which type gets
                // checked.
                if (e != null && (e.IsPrimitive || e == typeof(string) || e == typeof(DateTime) || e == typeof(decimal) || e == typeof(object))) return t;
                throw new System.Runtime.Serialization.SerializationException("Type not allowed: " + typeName);
            }
        }
    }

    /// <summary>
    /// Carries a tag name and value together with a timestamp and two quality fields; the value
    /// goes through FENREVEL_Value's typed encoding.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class FENREVEL_Tag_Value
    {
        [ProtoMember(1)]
        internal string TagName { get; set; }
        [ProtoMember(2)]
        internal FENREVEL_Value FENREVELValue { get; set; }
        [ProtoMember(3)]
        internal DateTime Timestamp { get; set; }
        [ProtoMember(4)]
        internal bool Quality { get; set; }
        [ProtoMember(5)]
        internal int OPCQuality { get; set; }

    }

    /// <summary>
    /// Same name and value pair as FENREVEL_Tag_Value but without timestamp or quality.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Tag_Value
    {
        [ProtoMember(1)]
        internal string TagName { get; set; }
        [ProtoMember(2)]
        internal FENREVEL_Value FENREVELValue { get; set; }
    }

    /// <summary>
    /// Groups the wrapped values under an instance GUID; each wrapped payload is opaque at this
    /// level.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Recipe_Values
    {
        [ProtoMember(1)]
        internal string InstanceGUID { get; set; }
        [ProtoMember(2)]
        internal Classic_Wrapped[] WrappedValues { get; set; }
    }
    /// <summary>
    /// Labels a Recipe_Values set with a name.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Recipe_Data_To_Return
    {
        [ProtoMember(1)]
        internal string Name { get; set; }
        [ProtoMember(2)]
        internal Recipe_Values RecipeValues { get; set; }
    }


    /// <summary>
    /// Reply contract that reports a version number, runtime and OS flags, version strings,
    /// processor type and directory settings.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Response_GetVersion_6
    {
        [ProtoMember(1)]
        internal short FENREVELVersion { get; set; }
        [ProtoMember(2)]
        internal bool IsNetCore { get; set; }
        [ProtoMember(3)]
        internal bool WinOS { get; set; }
        [ProtoMember(4)]
        internal bool LinuxOS { get; set; }
        [ProtoMember(5)]
        internal string AssemblyVersion { get; set; }
        [ProtoMember(6)]
        internal string ProductVersion { get; set; }
        [ProtoMember(7)]
        internal string ProcessorType { get; set; }

        [ProtoMember(8)]
        internal bool EnableActiveDirectory { get; set; }
        [ProtoMember(9)]
        internal string ActiveDirectoryEntry { get; set; }
        [ProtoMember(10)]
        internal string ActiveDirectoryFilter { get; set; }
    }

    /// <summary>
    /// Request contract carrying a version number and a client GUID string.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Get_Version_And_Client_Packet_Rate
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal string ClientIDGUID { get; set; }
    }

    /// <summary>
    /// Reply contract with a version, a packet rate, a numeric client ID and the same directory
    /// settings as Response_GetVersion_6.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Response_GetVersionAndClientPacketRate
    {
        [ProtoMember(1)]
        internal short FENREVELVersion { get; set; }
        [ProtoMember(2)]
        internal int ClientPacketRate { get; set; }
        [ProtoMember(3)]
        internal int ClientID { get; set; }

        [ProtoMember(4)]
        internal bool EnableActiveDirectory { get; set; }
        [ProtoMember(5)]
        internal string ActiveDirectoryEntry { get; set; }
        [ProtoMember(6)]
        internal string ActiveDirectoryFilter { get; set; }
    }
    /// <summary>
    /// Request contract for an automation action; credentials travel only inside UEP, and the
    /// UserName and EncryptedPassword properties below are not tagged, so they are not serialized
    /// on their own.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class One_Click_Automation
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        /// <summary>
        /// Encrypted credentials; read and write them through the UserName and EncryptedPassword
        /// properties so that U_EP re-encrypts correctly.
        /// </summary>
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        //------------------------------------
        [ProtoMember(3)]
        internal string AutomationType { get; set; }

        [ProtoMember(4)]
        internal string GroupToAddTo { get; set; }
        //------------------------------------
        [ProtoMember(5)]
        internal string NodeName { get; set; }
        //------------------------------------
        [ProtoMember(6)]
        internal string ServeName { get; set; }
        //------------------------------------
        [ProtoMember(7)]
        internal string ReferencePath { get; set; }
        //------------------------------------
        [ProtoMember(8)]
        internal string DataType { get; set; }
        [ProtoMember(9)]
        internal bool GetDataType { get; set; }
        //------------------------------------
        [ProtoMember(10)]
        internal double UpdateRate { get; set; }
        [ProtoMember(11)]
        internal bool GetUpdateRate { get; set; }
        //------------------------------------
        [ProtoMember(12)]
        internal string Description { get; set; }
        [ProtoMember(13)]
        internal bool GetDescription { get; set; }

        //------------------------------------
        [ProtoMember(14)]
        internal string Units { get; set; }
        [ProtoMember(15)]
        internal bool GetUnits { get; set; }
        //------------------------------------
        [ProtoMember(16)]
        internal bool TrendPoint { get; set; }
        //------------------------------------
        [ProtoMember(17)]
        internal double HighRange { get; set; }
        //------------------------------------
        [ProtoMember(18)]
        internal double LowRange { get; set; }
        //------------------------------------
        [ProtoMember(19)]
        internal bool IsReadOnly { get; set; }
        //------------------------------------
        [ProtoMember(20)]
        internal double Gain { get; set; }
        //------------------------------------
        [ProtoMember(21)]
        internal double Offset { get; set; }
        //------------------------------------

        [ProtoMember(22)]
        internal string OPCUAServerName { get; set; }

        [ProtoMember(23)]
        internal bool UseOPCUASecurity { get; set; }

        [ProtoMember(24)]
        internal string DomainNameSecurityOverride { get; set; }
        //------------------------------------

        [ProtoMember(25)]
        internal string BaseNodeID { get; set; }

        [ProtoMember(26)]
        internal bool UseUsername { get; set; }

        [ProtoMember(27)]
        internal string OPCUAUsername { get; set; }
        //------------------------------------
        [ProtoMember(28)]
        internal string OPCUAPassword { get; set; }
        [ProtoMember(29)]
        internal string DriverInterface { get; set; }
        [ProtoMember(30)]
        internal string EndPoint { get; set; }
        [ProtoMember(31)]
        internal bool AllowInvalidCertificate { get; set; }

        /// <summary>
        /// Forwards to UEP; reading with no UEP gives an empty string instead of null.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null) return "";
                return UEP.UserName;
            }
            set
            {
                // The first set creates a U_EP with an empty password; later sets change only the
                // username and re-encrypt inside U_EP.
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        /// <summary>
        /// Mirror of UserName: the first set creates a U_EP with an empty username, and later sets
        /// replace only the password.
        /// </summary>
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null) return "";
                return UEP.EncryptedPassword;
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }

    /// <summary>
    /// Request contract with a tag list and refresh settings; its credential properties work like
    /// those in One_Click_Automation.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Refresh_Client_Tag_Data
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }

        [ProtoMember(3)]
        internal string InstanceGUID { get; set; }
        [ProtoMember(4)]
        internal string[] Tags { get; set; }
        [ProtoMember(5)]
        internal int WatchDogRate { get; set; }
        [ProtoMember(6)]
        internal bool RefreshAll { get; set; }
        [ProtoMember(7)]
        internal short ClientVersion { get; set; }


        /// <summary>
        /// Same forwarding as One_Click_Automation.UserName: empty string when UEP is null, and a
        /// new U_EP on the first set.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null) return "";
                return UEP.UserName;
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null) return "";
                return UEP.EncryptedPassword;
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;
                }
            }
        }

    }

    /// <summary>
    /// Request contract naming a logging group; the credential handling matches the other request
    /// classes.
    /// </summary>
    [Serializable]
    [ProtoContract]
    internal class Refresh_Alarm_Log_With_User
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string InstanceGUID { get; set; }
        [ProtoMember(4)]
        internal string LoggingGroup { get; set; }



        /// <summary>
        /// Same forwarding as the other request classes; a new U_EP is created on the first set.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null) return "";
                return UEP.UserName;
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null) return "";
                return UEP.EncryptedPassword;
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }
}
