/*
 * Protobuf request for tags and their properties in a reference group, with credentials in UEP.
 * The GetAllTagNames flag and an int VersionForCall travel alongside the short Version. UserName
 * and EncryptedPassword are unserialized views onto UEP that create it on first write.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Get_Web_Tags_And_Properties
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string ReferenceGroup { get; set; }
        [ProtoMember(4)]
        internal bool GetAllTagNames { get; set; }
        [ProtoMember(5)]
        internal int VersionForCall { get; set; }
        /// <summary>
        /// Reads give "" while UEP is null; the first write creates U_EP(value, ""), and later
        /// writes change only the name.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (this.UEP == null)
                {
                    return "";
                }
                return this.UEP.UserName;
            }
            set
            {
                if (this.UEP == null)
                {
                    this.UEP = new U_EP(value, "");
                }
                else
                {
                    this.UEP.UserName = value;
                }
            }
        }
        /// <summary>
        /// Writing first creates U_EP("", value), so setting UserName afterwards keeps this
        /// password.
        /// </summary>
        internal string EncryptedPassword
        {
            get
            {
                if (this.UEP == null)
                {
                    return "";
                }
                return this.UEP.EncryptedPassword;
            }
            set
            {
                if (this.UEP == null)
                {
                    this.UEP = new U_EP("", value);
                }
                else
                {
                    this.UEP.EncryptedPassword = value;
                }
            }
        }
    }
}
