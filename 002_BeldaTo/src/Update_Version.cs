/*
 * Two subdirectory names, EngineZipSubDirectory and UpdateZipSubDirectory, travel with the two
 * byte arrays. The class only holds these values and does no unpacking or path checks.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{
/// <summary>
/// Update request carrying binary data in FENREVELBytes and UpdateBytes. Credentials are in UEP.
/// </summary>
[ProtoContract]
[Serializable]
class Update_Version
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    internal string UserName
    {
        get
        {
            if (UEP == null) return "";
            return UEP.UserName;
        }

        set
        {
            // UEP is created on demand, so setting UserName alone still sends a U_EP with an empty
            // password slot.
            if (UEP == null)
                UEP = new U_EP(value, "");
            else
                UEP.UserName = value;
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
                UEP = new U_EP("", value);
            else
                UEP.EncryptedPassword = value;
        }
    }

    /// <summary>
    /// Each byte array is written as one length-prefixed protobuf field, so the whole payload is
    /// held in memory on both ends.
    /// </summary>
    [ProtoMember(3)]
    internal byte[] FENREVELBytes { get; set; }

    [ProtoMember(4)]
    internal byte[] UpdateBytes { get; set; }

    [ProtoMember(5)]
    internal string EngineZipSubDirectory { get; set; }

    [ProtoMember(6)]
    internal string UpdateZipSubDirectory { get; set; }


}
}
