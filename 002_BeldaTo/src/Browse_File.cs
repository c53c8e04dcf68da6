/*
 * Asks for a listing of drives, directories or files under DirectoryPath, filtered by
 * FileExtension, with the credentials in UEP. The three flags are independent booleans, so one
 * request can ask for any mix of them.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Browse_File
{
    /// <summary>
    /// The ProtoMember numbers are the wire identity of each member. Renumbering a member breaks
    /// reading of messages written under the old numbers.
    /// </summary>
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

    [ProtoMember(3)]
    internal bool GetDrives { get; set; }

    [ProtoMember(4)]
    internal bool GetDirectories { get; set; }

    [ProtoMember(5)]
    internal bool GetFiles { get; set; }

    [ProtoMember(6)]
    internal string DirectoryPath { get; set; }

    [ProtoMember(7)]
    internal string FileExtension { get; set; }
}
}
