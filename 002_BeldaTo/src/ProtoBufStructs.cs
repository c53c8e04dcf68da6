/**********************************************************
* ProtoBuf Structures for BeldaTo
**********************************************************/

// Standard
using System;
using System.IO;
using System.Security.Cryptography;

using ProtoBuf;
using Newtonsoft.Json;

namespace BeldaTo
{

[ProtoContract]
[System.Serializable]
class Sync_History_Chart_Data_ReturnAllData
{
    /// <summary>
    /// Tag 1 is the message's Version field, and most request types in this namespace open the same
    /// way. The ProtoMember numbers, not the property names, identify each value on the wire, so
    /// renumbering or reusing a tag breaks compatibility with peers that were built against the old
    /// numbers.
    /// </summary>
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    /// <summary>
    /// Tag 2 holds the U_EP object itself; the UserName and EncryptedPassword wrappers further down
    /// read and write through it rather than through fields of their own.
    /// </summary>
    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal String InstanceGUID { get; set; }

    /// <summary>
    /// HistoryTags, FullTagPaths and StatProcessing are separate arrays, and nothing in this class
    /// checks that their lengths agree.
    /// </summary>
    [ProtoMember(4)]
    internal String[] HistoryTags { get; set; }

    [ProtoMember(5)]
    internal String[] FullTagPaths { get; set; }

    [ProtoMember(6)]
    internal int[] StatProcessing { get; set; }

    /// <summary>
    /// The start and end of the range travel as text rather than as DateTime, so whatever parses
    /// them must agree with the sender on the format.
    /// </summary>
    [ProtoMember(7)]
    internal String StartDateAsString { get; set; }

    [ProtoMember(8)]
    internal String EndDateAsString { get; set; }

    [ProtoMember(9)]
    internal double TimeFrame { get; set; }

    [ProtoMember(10)]
    internal double SampleRate { get; set; }

    [ProtoMember(11)]
    internal int HistoryMatchingIndex { get; set; }

    [ProtoMember(12)]
    internal bool XAxis_DateAndTimeAsLocal { get; set; }

    #region U_EP Converter
    /// <summary>
    /// UserName has no ProtoMember attribute, so it is never serialized on its own; its value
    /// reaches the wire only inside UEP at tag 2.
    /// </summary>
    internal String UserName
    {
        get
        {
            // When UEP is missing, the getter returns an empty string instead of throwing.
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            // The first setter called creates UEP with an empty string in the other slot, and any
            // later call only updates one member. Setting UserName and then EncryptedPassword, or
            // the reverse, therefore leaves one object holding both values.
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    /// <summary>
    /// EncryptedPassword mirrors UserName: it creates U_EP with the value as the second constructor
    /// argument, or it updates the existing object.
    /// </summary>
    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};

/// <summary>
/// Refresh_Chart_Data has the same layout as the history request: Version, then UEP, then the chart
/// instance identifier, followed by its own fields.
/// </summary>
[ProtoContract]
[System.Serializable]
class Refresh_Chart_Data
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal string InstanceGUID { get; set; }

    [ProtoMember(4)]
    internal double UpdateRate { get; set; }

    [ProtoMember(5)]
    internal double TimeFrame { get; set; }

    [ProtoMember(6)]
    internal String[] TrendTags { get; set; }

    /// <summary>
    /// VersionForData is a separate int at tag 7 and is independent of the Int16 Version at tag 1.
    /// </summary>
    [ProtoMember(7)]
    internal int VersionForData { get; set; }


    #region U_EP Converter
    /// <summary>
    /// The same credential wrapper as above; it writes through UEP and creates UEP on first use.
    /// </summary>
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Remove_Trend_Broadcasts carries no UEP and has no credential wrappers, unlike most messages
/// here.
/// </summary>
[ProtoContract]
[System.Serializable]
class Remove_Trend_Broadcasts
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal string NetworkNodeGUIDToRemove { get; set; }

    [ProtoMember(3)]
    internal string ChartInstanceGUIDToRemove { get; set; }

    [ProtoMember(4)]
    internal bool RefreshConnections { get; set; }
};


/// <summary>
/// Ver_User_Pass_Strings is a general-purpose request: a version, credentials and a string array
/// whose meaning depends on the operation that receives it.
/// </summary>
[ProtoContract]
[System.Serializable]
class Ver_User_Pass_Strings
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal String[] StringValues { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};

/// <summary>
/// This variant adds a single StringValue at tag 3 and moves the array to tag 4, so it cannot be
/// read as Ver_User_Pass_Strings even though the member names overlap.
/// </summary>
[ProtoContract]
[System.Serializable]
class Ver_User_Pass_String_Strings
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal String StringValue { get; set; }

    [ProtoMember(4)]
    internal String[] StringValues { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// The layout matches Ver_User_Pass_String_Strings up to tag 4 and adds BoolValue at tag 5.
/// </summary>
[ProtoContract]
[System.Serializable]
class Ver_User_Pass_String_Strings_Bool
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal String StringValue { get; set; }

    [ProtoMember(4)]
    internal String[] StringValues { get; set; }

    [ProtoMember(5)]
    internal bool BoolValue { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Import_AB_Tags is an import request; FilePath is sent as text, and this class does not check
/// that the path exists.
/// </summary>
[ProtoContract]
[System.Serializable]
class Import_AB_Tags
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal string FilePath { get; set; }

    [ProtoMember(4)]
    internal string TagGroup { get; set; }

    [ProtoMember(5)]
    internal double PollRate { get; set; }

    /// <summary>
    /// RSLogixType is carried as a plain int code, and no enum or range check is applied to it
    /// here.
    /// </summary>
    [ProtoMember(6)]
    internal int RSLogixType { get; set; }

    [ProtoMember(7)]
    internal string DriverInterface { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Add_IPAddress_And_Port sends the address as text and the port as an int, with no format or range
/// validation at this level.
/// </summary>
[ProtoContract]
[System.Serializable]
class Add_IPAddress_And_Port
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal string IPAddress { get; set; }

    [ProtoMember(4)]
    internal int Port { get; set; }


    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Get_Tag_Properties carries three string arrays plus the GetAsValues flag.
/// </summary>
[ProtoContract]
[System.Serializable]
class Get_Tag_Properties
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal String[] ReferenceGroups { get; set; }

    [ProtoMember(4)]
    internal String[] DesiredColumns { get; set; }

    [ProtoMember(5)]
    internal String[] TagNames { get; set; }

    [ProtoMember(6)]
    internal bool GetAsValues { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Ver_User_Pass is the smallest credentialed message, holding only Version and UEP.
/// </summary>
[ProtoContract]
[System.Serializable]
class Ver_User_Pass
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Get_Options carries ConvertPropertiesVersion as an Int16 that is separate from the message
/// Version at tag 1.
/// </summary>
[ProtoContract]
[System.Serializable]
class Get_Options
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal Int16 ConvertPropertiesVersion { get; set; }

    [ProtoMember(4)]
    internal bool ReturnCSVColumnNames { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Get_Options_Result is a response and has no Version or UEP. Success and ErrorString report the
/// outcome, and Names and FENREVELValues are separate arrays, so any pairing of the two is kept by
/// the code that fills them.
/// </summary>
[ProtoContract]
[System.Serializable]
class Get_Options_Result
{
    [ProtoMember(1)]
    internal bool Success { get; set; }

    [ProtoMember(2)]
    internal String ErrorString { get; set; }

    [ProtoMember(3)]
    internal String[] Names { get; set; }

    [ProtoMember(4)]
    internal FENREVEL_Value[] FENREVELValues { get; set; }
};


/// <summary>
/// Get_Option is the single-item form of Get_Options and selects one entry by Name at tag 4.
/// </summary>
[ProtoContract]
[System.Serializable]
class Get_Option
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal Int16 ConvertPropertiesVersion { get; set; }

    [ProtoMember(4)]
    internal String Name { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Get_Option_Result holds a single FENREVEL_Value instead of the arrays in Get_Options_Result.
/// </summary>
[ProtoContract]
[System.Serializable]
class Get_Option_Result
{
    [ProtoMember(1)]
    internal bool Success { get; set; }

    [ProtoMember(2)]
    internal String ErrorString { get; set; }

    [ProtoMember(3)]
    internal FENREVEL_Value FENREVELValue { get; set; }
};


/// <summary>
/// CSV_Import carries its rows or fields as a flat string array at tag 3.
/// </summary>
[ProtoContract]
[System.Serializable]
class CSV_Import
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal String[] Strings { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Config_Values sends its payload at tag 6 as plain bytes. Config_Values_with_Encryption uses the
/// same tags 1 to 6 but stores an encrypted payload and adds Seed at tag 7.
/// </summary>
[ProtoContract]
[System.Serializable]
class Config_Values
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal Int16 ConvertPropertiesVersion { get; set; }

    [ProtoMember(4)]
    internal bool FromConfigApp { get; set; }

    [ProtoMember(5)]
    internal String ConfigType { get; set; }

    /// <summary>
    /// The byte array is opaque at this level; ConfigType and the caller decide how it is decoded.
    /// </summary>
    [ProtoMember(6)]
    internal byte[] PackedValueFromRequest { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Config_Values_with_Encryption keeps the request payload encrypted. SetPackedValueFromRequest
/// picks a random Seed, builds a 32-character key string from that Seed and basekey, and encrypts
/// the bytes with AesOperation. Only the ciphertext and Seed are serialized, so
/// GetPackedValueFromRequest on the receiving side rebuilds the same key from the transmitted Seed
/// and its own basekey.
/// </summary>
[ProtoContract]
[System.Serializable]
class Config_Values_with_Encryption
{
    /// <summary>
    /// basekey has no ProtoMember attribute and never travels. Sender and receiver must hold
    /// identical text here, or decryption on the receiving side will use a different key.
    /// </summary>
    String basekey = "REPLACE_WITH_32_CHAR_BASE_KEY_01";
    /// <summary>
    /// m_bytesKey caches the key bytes built during SetPackedValueFromRequest; it is not
    /// serialized.
    /// </summary>
    byte[] m_bytesKey;

    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal Int16 ConvertPropertiesVersion { get; set; }

    [ProtoMember(4)]
    internal bool FromConfigApp { get; set; }

    [ProtoMember(5)]
    internal String ConfigType { get; set; }

    /// <summary>
    /// The payload property is private, but it is still serialized because it carries ProtoMember.
    /// Callers reach it only through the Set and Get methods, so the plain bytes are never stored
    /// here.
    /// </summary>
    [ProtoMember(6)]
    byte[] PackedValueFromRequest { get; set; }

    /// <summary>
    /// Seed travels with the message because the key cannot be rebuilt without it.
    /// </summary>
    [ProtoMember(7)]
    int Seed { get; set; }

    internal void SetPackedValueFromRequest(byte[] tempBytes)
    {
        // A null input returns at once, leaving Seed and the payload untouched.
        // GetPackedValueFromRequest then returns null, because the payload is still null.
        if (tempBytes == null)
            return;

        // Four bytes come from the cryptographic RNG and are read as an unsigned 32-bit value.
        byte[] seedBytes = new byte[4];
        using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            rng.GetBytes(seedBytes);
        // The modulo keeps the result between 0 and 1073736820, which fits in an int, so the cast
        // can never produce a negative Seed.
        this.Seed = (int)(BitConverter.ToUInt32(seedBytes, 0) % 1073736821);

        // tempKey ranges from -3274 to 1073733546. For example, a Seed of 0 gives -3274, and a
        // Seed of 5000 gives 1726.
        int tempKey = (this.Seed - 3274);
        String keyString = tempKey.ToString();
        // The number's text is at most 10 characters long, so this padding always runs. With
        // tempKey 1726, "1726" has 4 characters and the first 28 characters of basekey are
        // appended, giving 32 characters. With -3274, the 5-character "-3274" takes 27 characters
        // of basekey.
        if (keyString.Length < 32)
            keyString = keyString + this.basekey.Substring(0, (32 - keyString.Length));

        // The key is the UTF-8 encoding of the 32-character string; Get must produce exactly the
        // same bytes.
        this.m_bytesKey = System.Text.Encoding.UTF8.GetBytes(keyString);

        // Only the encrypted bytes are stored, and they are what gets serialized at tag 6.
        this.PackedValueFromRequest = AesOperation.EncryptBytes(this.m_bytesKey, tempBytes);
    }

    /// <summary>
    /// GetPackedValueFromRequest repeats the key derivation step for step from the deserialized
    /// Seed, so any change to the offset, the padding or the encoding must be made in Set and Get
    /// together.
    /// </summary>
    internal byte[] GetPackedValueFromRequest()
    {
        // A message whose payload was never set, or was set with null, yields null instead of a
        // decryption attempt.
        if (this.PackedValueFromRequest == null)
            return null;

        int tempKey = (this.Seed - 3274);
        String keyString = tempKey.ToString();
        if (keyString.Length < 32)
            keyString = keyString + this.basekey.Substring(0, (32 - keyString.Length));

        // The key bytes are rebuilt here instead of being read from m_bytesKey, because m_bytesKey
        // is not transmitted and is unset on the receiving side.
        return AesOperation.DecryptBytes(System.Text.Encoding.UTF8.GetBytes(keyString), this.PackedValueFromRequest);
    }


    #region U_EP Converter
    /// <summary>
    /// The credential wrapper works as in the other classes; UEP is created on first use.
    /// </summary>
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Strings_with_Encryption applies the same Seed-and-basekey scheme to a string array. The array is
/// first serialized with protobuf, then encrypted, and GetStrings reverses both steps.
/// </summary>
[ProtoContract]
[System.Serializable]
class Strings_with_Encryption
{
    /// <summary>
    /// This basekey is separate from the other classes' keys and must match on both ends for
    /// GetStrings to recover the array.
    /// </summary>
    String basekey = "REPLACE_WITH_32_CHAR_BASE_KEY_02";
    byte[] m_bytesKey;

    [ProtoMember(1)]
    byte[] PackedValueFromRequest { get; set; }

    /// <summary>
    /// Unlike the other encrypted classes, Seed here is internal, so other code in the assembly can
    /// read or set it directly.
    /// </summary>
    [ProtoMember(2)]
    internal int Seed { get; set; }

    internal void SetStrings(String[] tempStrings)
    {
        // A null array returns early, and GetStrings then returns null.
        if (tempStrings == null)
            return;

        // The strings are packed into protobuf bytes before encryption, so the ciphertext covers
        // the whole array as one block.
        MemoryStream tempStream = new MemoryStream();
        ProtoBuf.Serializer.Serialize(tempStream, tempStrings);
        byte[] tempBytes = tempStream.ToArray();

        byte[] seedBytes = new byte[4];
        using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            rng.GetBytes(seedBytes);
        // The result is bounded by the same modulo as in Config_Values_with_Encryption, so Seed
        // stays non-negative.
        this.Seed = (int)(BitConverter.ToUInt32(seedBytes, 0) % 1073736821);

        int tempKey = (this.Seed - 3274);
        String keyString = tempKey.ToString();
        // The padding always applies here as well, because the number's text never reaches 32
        // characters.
        if (keyString.Length < 32)
            keyString = keyString + this.basekey.Substring(0, (32 - keyString.Length));

        this.m_bytesKey = System.Text.Encoding.UTF8.GetBytes(keyString);

        this.PackedValueFromRequest = AesOperation.EncryptBytes(this.m_bytesKey, tempBytes);
    }

    /// <summary>
    /// GetStrings rebuilds the key from Seed and basekey, decrypts, and then deserializes the bytes
    /// back into a string array.
    /// </summary>
    internal String[] GetStrings()
    {
        if (this.PackedValueFromRequest == null)
            return null;

        int tempKey = (this.Seed - 3274);
        String keyString = tempKey.ToString();
        if (keyString.Length < 32)
            keyString = keyString + this.basekey.Substring(0, (32 - keyString.Length));

        // Decryption and deserialization are chained, so a key mismatch surfaces as an exception
        // or bad output from either AesOperation or the protobuf reader.
        return ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(AesOperation.DecryptBytes(System.Text.Encoding.UTF8.GetBytes(keyString), this.PackedValueFromRequest)));
    }
};


/// <summary>
/// Config_Sub_Values carries no credentials; MethodName travels beside an opaque payload for the
/// receiver to interpret.
/// </summary>
[ProtoContract]
[System.Serializable]
class Config_Sub_Values
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal String MethodName { get; set; }

    [ProtoMember(3)]
    internal byte[] PackedValueFromRequest { get; set; }
};


/// <summary>
/// Config_Values_System_Errors holds the SystemType, Group and Category filter values without a
/// Version or credentials. Get_System_Errors carries the same three fields at tags 3 to 5.
/// </summary>
[ProtoContract]
[System.Serializable]
class Config_Values_System_Errors
{
    [ProtoMember(1)]
    internal String SystemType { get; set; }

    [ProtoMember(2)]
    internal String Group { get; set; }

    [ProtoMember(3)]
    internal String Category { get; set; }
};


[ProtoContract]
[System.Serializable]
class Get_System_Errors
{
    [ProtoMember(1)]
    internal Int16 Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    [ProtoMember(3)]
    internal String SystemType { get; set; }

    [ProtoMember(4)]
    internal String Group { get; set; }

    [ProtoMember(5)]
    internal String Category { get; set; }

    #region U_EP Converter
    internal String UserName
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.UserName);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP(value, "");
            else
                this.UEP.UserName = value;
        }
    }

    internal String EncryptedPassword
    {
        get
        {
            return ((this.UEP == null) ? "" : this.UEP.EncryptedPassword);
        }
        set
        {
            if (this.UEP == null)
                this.UEP = new U_EP("", value);
            else
                this.UEP.EncryptedPassword = value;
        }
    }
    #endregion
};


/// <summary>
/// Config_Values_Result is the plain response counterpart to Config_Values; its payload bytes are
/// not encrypted.
/// </summary>
[ProtoContract]
[System.Serializable]
class Config_Values_Result
{
    [ProtoMember(1)]
    internal bool Success { get; set; }

    [ProtoMember(2)]
    internal String ErrorString { get; set; }

    [ProtoMember(3)]
    internal byte[] PackedValueFromResponse { get; set; }
};


/// <summary>
/// Config_Values_Result_with_Encryption applies the encryption scheme to a response. The byte[]
/// constructor encrypts a new payload under a fresh random Seed, and GetPackedValueFromResponse
/// decrypts it after deserialization.
/// </summary>
[ProtoContract]
[System.Serializable]
class Config_Values_Result_with_Encryption
{
    /// <summary>
    /// This basekey differs from those in the request classes, so each message type has its own key
    /// material.
    /// </summary>
    String basekey = "REPLACE_WITH_32_CHAR_BASE_KEY_03";
    byte[] m_bytesKey;

    [ProtoMember(1)]
    internal bool Success { get; set; }

    [ProtoMember(2)]
    internal String ErrorString { get; set; }

    [ProtoMember(3)]
    byte[] PackedValueFromResponse { get; set; }

    [ProtoMember(4)]
    int Seed { get; set; }

    /// <summary>
    /// The explicit parameterless constructor keeps an empty instance constructible, which
    /// declaring the byte[] constructor would otherwise prevent.
    /// </summary>
    public Config_Values_Result_with_Encryption() { }

    /// <summary>
    /// The payload is encrypted at construction time; a null input leaves Success, ErrorString,
    /// Seed and the payload at their defaults.
    /// </summary>
    public Config_Values_Result_with_Encryption(byte[] tempBytes)
    {
        if (tempBytes == null)
            return;

        byte[] seedBytes = new byte[4];
        using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            rng.GetBytes(seedBytes);
        // The result ranges from 0 to 1073736820, so the derived key number ranges from -3274
        // upward, as in the request classes.
        this.Seed = (int)(BitConverter.ToUInt32(seedBytes, 0) % 1073736821);

        int tempKey = (this.Seed - 3274);
        String keyString = tempKey.ToString();
        if (keyString.Length < 32)
            keyString = keyString + this.basekey.Substring(0, (32 - keyString.Length));

        this.m_bytesKey = System.Text.Encoding.UTF8.GetBytes(keyString);

        // As in the request path, only the ciphertext is kept in the serialized property.
        this.PackedValueFromResponse = AesOperation.EncryptBytes(this.m_bytesKey, tempBytes);
    }

    /// <summary>
    /// GetPackedValueFromResponse rebuilds the key from the received Seed and returns null when no
    /// payload was set.
    /// </summary>
    internal byte[] GetPackedValueFromResponse()
    {
        if (this.PackedValueFromResponse == null)
            return null;

        int tempKey = (this.Seed - 3274);
        String keyString = tempKey.ToString();
        if (keyString.Length < 32)
            keyString = keyString + this.basekey.Substring(0, (32 - keyString.Length));

        return AesOperation.DecryptBytes(System.Text.Encoding.UTF8.GetBytes(keyString), this.PackedValueFromResponse);
    }
};


/// <summary>
/// Config_GetTreeViewNames_Tags_Result holds GroupNames and TagNames as independent arrays.
/// </summary>
[ProtoContract]
[System.Serializable]
class Config_GetTreeViewNames_Tags_Result
{
    [ProtoMember(1)]
    internal String[] GroupNames { get; set; }

    [ProtoMember(2)]
    internal String[] TagNames { get; set; }
};


/// <summary>
/// System_Errors_Result pairs the usual Success and ErrorString fields with a list of error
/// entries.
/// </summary>
[ProtoContract]
[System.Serializable]
class System_Errors_Result
{
    [ProtoMember(1)]
    internal bool Success { get; set; }

    [ProtoMember(2)]
    internal String ErrorString { get; set; }

    /// <summary>
    /// The list starts as an empty array, so a result built with no entries still has a non-null
    /// SystemErrors.
    /// </summary>
    [ProtoMember(3)]
    internal System_Error_Data[] SystemErrors { get; set; } = new System_Error_Data[0];
};


/// <summary>
/// Each System_Error_Data entry is a flag, a DateTime and a message; IsError separates entries that
/// are errors from those that are not.
/// </summary>
[ProtoContract]
[System.Serializable]
class System_Error_Data
{
    [ProtoMember(1)]
    internal bool IsError { get; set; }

    [ProtoMember(2)]
    internal DateTime ErrorTime { get; set; }

    [ProtoMember(3)]
    internal string Message { get; set; }
};


/// <summary>
/// UDI_System_Error carries MessageID as an int alongside the message text and its category.
/// </summary>
[ProtoContract]
[System.Serializable]
class UDI_System_Error
{
    [ProtoMember(1)]
    internal bool Active { get; set; }

    [ProtoMember(2)]
    internal string Name { get; set; }

    [ProtoMember(3)]
    internal string Category { get; set; }

    [ProtoMember(4)]
    internal int MessageID { get; set; }

    [ProtoMember(5)]
    internal string Message { get; set; }
};


/// <summary>
/// Config_GetListViewNames_Drivers_Result holds DriverNames and DriverTypes as separate arrays;
/// nothing here enforces that their lengths match.
/// </summary>
[ProtoContract]
[System.Serializable]
class Config_GetListViewNames_Drivers_Result
{
    [ProtoMember(1)]
    internal String[] DriverNames { get; set; }

    [ProtoMember(2)]
    internal String[] DriverTypes { get; set; }
};


/// <summary>
/// Config_GetListViewNames_SecEnableNames_Result keeps enabled and disabled names in two separate
/// lists.
/// </summary>
[ProtoContract]
[System.Serializable]
class Config_GetListViewNames_SecEnableNames_Result
{
    [ProtoMember(1)]
    internal String[] EnableNames { get; set; }

    [ProtoMember(2)]
    internal String[] DisableNames { get; set; }
};



#region Conversions Between OPC Specific Structures
/// <summary>
/// FENREVEL_Property describes one property: name, description, help text, type, units and binding,
/// with its current value nested as a FENREVEL_Value at tag 5.
/// </summary>
[ProtoContract]
[System.Serializable]
class FENREVEL_Property
{
	[ProtoMember(1)]
	internal String Name { get; set; }

    [ProtoMember(2)]
    internal String Description { get; set; }

    [ProtoMember(3)]
    internal String Help { get; set; }

    [ProtoMember(4)]
    internal string PropertyType { get; set; }

    [ProtoMember(5)]
    internal FENREVEL_Value FENREVELValue { get; set; }

    /// <summary>
    /// InputType is a plain int code with no enum attached at this level.
    /// </summary>
    [ProtoMember(6)]
    internal int InputType { get; set; }

    [ProtoMember(7)]
    internal string Binding { get; set; }

    [ProtoMember(8)]
    internal string Units { get; set; }
};
#endregion
}
