/*
 * Sends an AuthCode with month, day and year as three separate strings, plus the credentials in
 * UEP. Nothing here parses or checks the date parts, so any text passes through as given.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Maintenance_Update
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
            // Setting UserName on a fresh message yields U_EP(value, ""), leaving the password
            // slot empty until EncryptedPassword is set.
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
    internal string AuthCode { get; set; }

    [ProtoMember(4)]
    internal string Month { get; set; }

    [ProtoMember(5)]
    internal string Day { get; set; }

    [ProtoMember(6)]
    internal string Year { get; set; }
}
}
