/*
 * Requests creating a directory from ExistingDirectory and NewDirectory, with the credentials held
 * in UEP. UserName and EncryptedPassword are views over UEP and are not serialized on their own.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Create_Directory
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
            // A set on a null UEP builds a new U_EP, so the credentials are written at tag 2 from
            // then on.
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
    internal string ExistingDirectory { get; set; }

    [ProtoMember(4)]
    internal string NewDirectory { get; set; }
}
}
