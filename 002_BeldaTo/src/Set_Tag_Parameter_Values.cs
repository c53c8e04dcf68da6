/*
 * Batch form of Set_Tag_Parameter_Value for one tag and reference group. The single parameter,
 * property and value become arrays at the same tags 3, 4 and 7, while TagName and ReferenceGroup
 * stay single at tags 5 and 6.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Set_Tag_Parameter_Values
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    internal string UserName
    {
        get
        {
            // An unset UEP reads as empty strings for both credentials.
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

    /// <summary>
    /// Read by index with PropertyNames and FENREVELValues; entry i of each refers to the same
    /// write.
    /// </summary>
    [ProtoMember(3)]
    internal string[] ParameterNames { get; set; }

    [ProtoMember(4)]
    internal string[] PropertyNames { get; set; }

    /// <summary>
    /// A single TagName and ReferenceGroup serve the whole batch.
    /// </summary>
    [ProtoMember(5)]
    internal string TagName { get; set; }

    [ProtoMember(6)]
    internal string ReferenceGroup { get; set; }

    [ProtoMember(7)]
    internal FENREVEL_Value[] FENREVELValues { get; set; }

}
}
